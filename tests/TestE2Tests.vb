''' <summary>
''' The TestE2 plans, run from the window against the EEPROM boards of the default hardware file: the two-board
''' multi-SPI on USB SPI 8, the board alone on a multi-SPI on 9, the Gemini-wired board on 10, the SPI-locked
''' board on 11; all BlueCore with 128 kbit EEPROMs.
''' </summary>
Public Class TestE2Tests

    Private Const Key As String = "0123456789abcdef"

    Public Sub New()
        UseHardware(File.ReadAllText(Path.Combine(RepoRoot, "stubs/hardware.txt")))
    End Sub

    Private Shared Function Run(ByVal plan As String, Optional ByVal port As Integer = 8, Optional ByVal size As String = "128", _
            Optional ByVal unlockKey As String = Nothing) As String
        Return RunPlan("TestE2", plan, "SPI", "USB SPI " & port, option1:="BlueCore", eeSize:=size, unlockKey:=unlockKey)
    End Function

    Private Shared Sub Passes(ByVal plan As String, Optional ByVal port As Integer = 8, Optional ByVal size As String = "128", _
            Optional ByVal unlockKey As String = Nothing)
        Assert.Contains("* PLAN " & plan & " PASSED", Run(plan, port, size, unlockKey))
    End Sub

    <Fact>
    Public Sub TestVersion()
        Dim log As String = RunPlan("TestE2", "TestVersion")
        Assert.Contains("Version = TestE2 stand-in", log)
        Assert.Contains("* PLAN TestVersion PASSED", log)
    End Sub

    <Fact>
    Public Sub TestHeader()
        Passes("TestHeader")
    End Sub

    <Fact>
    Public Sub TestHeaderAllFs()
        Passes("TestHeaderAllFs")
    End Sub

    ''' <summary>
    ''' The dumps are whole EEPROMs: the fill, then the fill under the programmed words.
    ''' </summary>
    <Fact>
    Public Sub TestNonBlocking()
        Passes("TestNonBlocking")
        Dim dump As String = File.ReadAllText(Path.Combine(TestFilesFolder, "te2_128kbit_dump_prog.xpv"))
        Assert.Equal(8192, dump.Split(ChrW(10)).Length - 1)
        Assert.Contains("000F 01A3" & vbLf & "0010 " & File.ReadAllLines(Path.Combine(TestFilesFolder, "te2_128kbit_prog.xpv"))(1).Substring(5), dump)
    End Sub

    <Fact>
    Public Sub TestBlocking()
        Dim log As String = Run("TestBlocking")
        Assert.Contains("Byte Addressing = 2 byte(s)", log)
        Assert.Contains("Expected error, detail = Verify failed at 0x0020", log)
        Assert.Contains("* PLAN TestBlocking PASSED", log)
    End Sub

    <Fact>
    Public Sub TestMSpiBlocking()
        Passes("TestMSpiBlocking")
    End Sub

    <Fact>
    Public Sub TestGangBlocking()
        Passes("TestGangBlocking")
    End Sub

    <Fact>
    Public Sub TestGangBlockingAuto()
        Dim log As String = Run("TestGangBlockingAuto")
        Assert.Contains("Detected devices = 0x0003", log)
        Assert.Contains("* PLAN TestGangBlockingAuto PASSED", log)
    End Sub

    <Fact>
    Public Sub TestGangBlockingPartialFailure()
        Dim log As String = Run("TestGangBlockingPartialFailure", 9)
        Assert.Contains("Failed devices = 0x0002", log)
        Assert.Contains("* PLAN TestGangBlockingPartialFailure PASSED", log)
    End Sub

    <Fact>
    Public Sub TestSpiTransSelect()
        Passes("TestSpiTransSelect", 10)
    End Sub

    <Fact>
    Public Sub TestE2ApiFileCompatibility()
        Passes("TestE2ApiFileCompatibility", 9, "8")
    End Sub

    <Fact>
    Public Sub TestE2NotOpened()
        Dim log As String = Run("TestE2NotOpened")
        Assert.Contains("Expected error, detail = TestE2 is not open", log)
        Assert.Contains("* PLAN TestE2NotOpened PASSED", log)
    End Sub

    <Fact>
    Public Sub TestE2AlternatePiosStandard()
        Passes("TestE2AlternatePIOs(standard)")
    End Sub

    <Fact>
    Public Sub TestE2AlternatePiosGemini()
        Passes("TestE2AlternatePIOs(Gemini: SCL=3 and SDA=4)", 10)
    End Sub

    <Fact>
    Public Sub TestE2SpiUnlock()
        Passes("TestE2SpiUnlock", 11, unlockKey:=Key)
    End Sub

    ''' <summary>
    ''' The user forgot the unlock key for the locked board: the open is refused and the plan stops there.
    ''' </summary>
    <Fact>
    Public Sub LockedBoardWithoutItsKeyFails()
        Dim log As String = Run("TestBlocking", 11)
        Assert.Contains("Error = The device is SPI locked", log)
        Assert.Contains("* PLAN TestBlocking FAILED", log)
    End Sub

End Class
