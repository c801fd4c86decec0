''' <summary>
''' The TestFlash plans, run from the window on a bench of flash boards: master on USB SPI 0, slave on 1, one board
''' on each of 2 to 15, and positions 1 to 15 of a gang programmer on 0 beside the master.
''' </summary>
Public Class TestFlashTests

    Private Const Key As String = "1122334455667788"

    ''' <summary>
    ''' The bench; board unpowered (0 master, 1 slave) has its power unplugged.
    ''' </summary>
    Private Shared Function Bench(ByVal family As String, Optional ByVal unpowered As Integer = -1) As String
        Dim text As String = ""
        For n As Integer = 0 To 30
            text &= String.Format("[flash board {0}]{1}spi = {2}{1}position = {3}{1}family = {4}{1}flash = {5}{1}" & _
                "powered = {6}{1}bdaddr = 00025b00a5{0:x2}{1}pskeys = 0x1 0x28a{1}", n, vbLf, If(n < 16, n, 0), _
                Math.Max(n - 15, 0), family, If(family = "uEnergy", "spi", "paged spi sqif"), If(n = unpowered, 0, 1))
        Next
        Return text
    End Function

    ''' <summary>
    ''' Sets the boards up, picks the library afresh (so it lists the bench's SPI ports) and runs the plan with
    ''' ports SPI ports on master (and slave).
    ''' </summary>
    Private Shared Function Run(ByVal plan As String, ByVal hardware As String, ByVal family As String, _
            ByVal ports As Integer, Optional ByVal unlockKey As String = Nothing, Optional ByVal runs As Integer = 1, _
            Optional ByVal answer As Func(Of String, Boolean) = Nothing, Optional ByVal timeout As Integer = 120) As String
        UseHardware(hardware)
        SelectDll("Select a DLL...")
        Return RunPlan("TestFlash", plan, If(ports > 0, "SPI", "NONE"), If(ports > 0, "USB SPI 0", Nothing), _
            If(ports > 1, "SPI", "NONE"), If(ports > 1, "USB SPI 1", Nothing), family, unlockKey:=unlockKey, _
            runs:=runs, answer:=answer, timeoutSeconds:=timeout)
    End Function

    <Theory>
    <InlineData("TestFlashVersion", "BlueCore", 0)>
    <InlineData("TestFlashEraseStandard", "BlueCore", 1)>
    <InlineData("TestFlashEraseSpiFlash", "uEnergy", 1)>
    <InlineData("TestFlashEraseSqifFlash", "BlueCore", 1)>
    <InlineData("TestFlashBlocking", "uEnergy", 1)>
    <InlineData("TestFlashNonBlockingStandard", "BlueCore", 1)>
    <InlineData("TestFlashNonBlockingSpiFlash", "uEnergy", 1)>
    <InlineData("TestFlashNonBlockingSqifFlash", "BlueCore", 1)>
    <InlineData("TestPS", "BlueCore", 1)>
    <InlineData("TestXapStop", "BlueCore", 1)>
    <InlineData("TestXapStart", "uEnergy", 1)>
    <InlineData("TestFlashSpiDetect", "BlueCore", 1)>
    <InlineData("TestFlashFirmwareIds", "BlueCore", 1)>
    <InlineData("TestFlashVerifyStandard", "BlueCore", 1)>
    <InlineData("TestFlashVerifySpiFlash", "uEnergy", 1)>
    <InlineData("TestFlashVerifySqifFlash", "BlueCore", 1)>
    <InlineData("TestFlashInfoStandard", "BlueCore", 1)>
    <InlineData("TestFlashInfoSpiFlash", "uEnergy", 1)>
    <InlineData("TestFlashInfoSqifFlash", "BlueCore", 1)>
    <InlineData("TestFlashGangErase", "BlueCore", 1)>
    <InlineData("TestFlashGangBlock", "BlueCore", 1)>
    <InlineData("TestFlashGangSpawn", "uEnergy", 1)>
    <InlineData("TestFlashGangBlockAuto", "BlueCore", 1)>
    <InlineData("TestFlashGangSpawnAutoStandard", "BlueCore", 1)>
    <InlineData("TestFlashGangSpawnAutoSpiFlash", "uEnergy", 1)>
    <InlineData("TestFlashGangSpawnAutoSqiFlash", "BlueCore", 1)>
    <InlineData("TestFlashDualDevice", "uEnergy", 2)>
    <InlineData("Flash16Devices", "BlueCore", 0)>
    <InlineData("GangProgram16Devices", "BlueCore", 1)>
    <InlineData("Flash1Device", "BlueCore", 1)>
    <InlineData("GangProgram1Device", "uEnergy", 1)>
    <InlineData("Flash4Devices", "uEnergy", 0)>
    <InlineData("GangProgram2DevicesSqif", "BlueCore", 1)>
    Public Sub PlanPasses(ByVal plan As String, ByVal family As String, ByVal ports As Integer)
        Assert.Contains("* PLAN " & plan & " PASSED", Run(plan, Bench(family), family, ports))
    End Sub

    ''' <summary>
    ''' Run twice: the gang programmer is closed after each run, so the second opens it again.
    ''' </summary>
    <Fact>
    Public Sub GangProgram4Devices()
        Dim log As String = Run("GangProgram4Devices", Bench("BlueCore"), "BlueCore", 1, runs:=2)
        Assert.Equal(2, log.Split(New String() {"* PLAN GangProgram4Devices PASSED"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub TestFlashSpiUnlockSqifUnitTest()
        Dim log As String = Run("TestFlashSpiUnlockSqifUnitTest", "[lockable board]" & vbLf & "spi = 0" & vbLf & "flash = sqif" & _
            vbLf & "spikey = " & Key & vbLf & "spilocked = 1" & vbLf, "BlueCore", 1, Key)
        Assert.Contains("* PLAN TestFlashSpiUnlockSqifUnitTest PASSED", log)
    End Sub

    ''' <summary>
    ''' The power of the slave, then of the master, is unplugged and plugged back as the plan asks.
    ''' </summary>
    <Fact>
    Public Sub TestFlashUnitTest()
        Dim log As String = Run("TestFlashUnitTest", Bench("BlueCore"), "BlueCore", 2, answer:=
            Function(text As String)
                UseHardware(Bench("BlueCore", If(text.StartsWith("Unplug"), If(text.Contains("Slave"), 1, 0), -1)))
                Return True
            End Function, timeout:=300)
        Assert.Contains("* PLAN TestFlashUnitTest PASSED", log)
    End Sub

    ''' <summary>
    ''' One USB-SPI device, which a babel map makes answer as SPI ports 0 to 31.
    ''' </summary>
    <Fact>
    Public Sub TestFlashUnitTest_T1_10_BCDE()
        Dim log As String = Run("TestFlashUnitTest_T1_10_BCDE", "[USB-SPI board]" & vbLf & "spi = 0" & vbLf & "babel = 0-31" & _
            vbLf & "flash = paged spi sqif" & vbLf, "BlueCore", 0)
        Assert.Contains("* PLAN TestFlashUnitTest_T1_10_BCDE PASSED", log)
    End Sub

    <Fact>
    Public Sub BlueCorePlanOnUEnergyFails()
        Dim log As String = Run("TestFlashEraseStandard", Bench("uEnergy"), "uEnergy", 1)
        Assert.Contains("ERROR: Chip type not supported for this test plan", log)
        Assert.Contains("* PLAN TestFlashEraseStandard FAILED", log)
    End Sub

End Class
