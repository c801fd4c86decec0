''' <summary>
''' The one-board TestEngine plans, run from the window against the TestEngine boards of the default hardware
''' file: BC7MM on USB SPI 20, BC5MM with an I2C co-processor and the licence check application on 21, BC3 on 22,
''' BC7FM on 23, a reference endpoint on 24, BC6ROM on 25, and the VM board cabled to /dev/ttyS0, with a
''' discoverable headset in radio range.
''' </summary>
Public Class TestEngineTests

    Public Sub New()
        UseHardware(File.ReadAllText(Path.Combine(RepoRoot, "stubs/hardware.txt")))
    End Sub

    Private Shared Function Run(ByVal plan As String, ByVal port As String, Optional ByVal conn As String = "SPI") As String
        If conn = "SPI" Then port = "USB SPI " & port
        Return RunPlan("TestEngine", plan, conn, port)
    End Function

    ''' <summary>
    ''' The plan passes with no failure counted.
    ''' </summary>
    Private Shared Sub Passes(ByVal plan As String, ByVal port As String, Optional ByVal conn As String = "SPI")
        Dim log As String = Run(plan, port, conn)
        Assert.Contains("* PLAN " & plan & " PASSED", log)
        Assert.Contains("WITH A TOTAL OF 0 FAILURE(S)", log)
    End Sub

    <Fact>
    Public Sub TestPlanEnableDutMode()
        Passes("TestPlanEnableDutMode", "20")
    End Sub

    <Fact>
    Public Sub TestPlanBccmdMemory()
        Passes("TestPlanBccmdMemory", "20")
    End Sub

    <Fact>
    Public Sub TestPlanBccmdRouteClock()
        Passes("TestPlanBccmdRouteClock", "21")
    End Sub

    <Fact>
    Public Sub TestPlanIterations()
        Passes("TestPlanIterations", "25")
    End Sub

    <Fact>
    Public Sub TestPlanBccmd()
        Passes("TestPlanBccmd", "20")
    End Sub

    <Fact>
    Public Sub TestPlanPSKeys()
        Passes("TestPlanPSKeys", "25")
    End Sub

    <Fact>
    Public Sub TestPlanPsSpiReliability()
        Passes("TestPlanPsSpiReliability", "22")
    End Sub

    <Fact>
    Public Sub TestPlanAudio()
        Passes("TestPlanAudio", "23")
    End Sub

    <Fact>
    Public Sub TestPlanPcmLb()
        Passes("TestPlanPcmLb", "20")
    End Sub

    <Fact>
    Public Sub TestPlanPcmExtLb()
        Passes("TestPlanPcmExtLb", "23")
    End Sub

    <Fact>
    Public Sub TestPlanPcmTimingIn()
        Passes("TestPlanPcmTimingIn", "21")
    End Sub

    <Fact>
    Public Sub TestPlanFmRx()
        Passes("TestPlanFmRx", "23")
    End Sub

    <Fact>
    Public Sub TestPlanFmTx()
        Passes("TestPlanFmTx", "23")
    End Sub

    <Fact>
    Public Sub TestPlanVMLoop()
        Passes("TestPlanVMLoop", "/dev/ttyS0", "BCSP")
    End Sub

    ''' <summary>
    ''' The user loads the print application on the VM board first.
    ''' </summary>
    <Fact>
    Public Sub TestPlanVMPrint()
        EditHardware("vmapp = loopback", "vmapp = print")
        Dim log As String = Run("TestPlanVMPrint", "/dev/ttyS0", "H4")
        Assert.Contains("var2 = 2", log)
        Assert.Contains("* PLAN TestPlanVMPrint PASSED", log)
    End Sub

    <Fact>
    Public Sub TestPlanLedsLegacy()
        Passes("TestPlanLedsLegacy", "21")
    End Sub

    <Fact>
    Public Sub TestPlanLeds()
        Passes("TestPlanLeds", "20")
    End Sub

    <Fact>
    Public Sub TestPlanAuxDac()
        Passes("TestPlanAuxDac", "22")
    End Sub

    <Fact>
    Public Sub TestPlanMicBias()
        Passes("TestPlanMicBias", "21")
    End Sub

    <Fact>
    Public Sub TestPlanDirectChargerPsuTrim()
        Passes("TestPlanDirectChargerPsuTrim", "21")
    End Sub

    <Fact>
    Public Sub TestPlanBC5MMReadBattVolts()
        Passes("TestPlanBC5MMReadBattVolts", "21")
    End Sub

    <Fact>
    Public Sub TestPlanWarmReset()
        Passes("TestPlanWarmReset", "20")
    End Sub

    <Fact>
    Public Sub TestPlanRefEpHelpers()
        Passes("TestPlanRefEpHelpers", "24")
    End Sub

    <Fact>
    Public Sub TestPlanVmStatus()
        Passes("TestPlanVmStatus", "21")
    End Sub

    <Fact>
    Public Sub TestPlanBc3Psu()
        Passes("TestPlanBc3Psu", "22")
    End Sub

    <Fact>
    Public Sub TestPlanBccmdI2CTransfer()
        Passes("TestPlanBccmdI2CTransfer", "21")
    End Sub

    <Fact>
    Public Sub TestPlanReadChargerTrims()
        Passes("TestPlanReadChargerTrims", "20")
    End Sub

    <Fact>
    Public Sub TestPlanBccmdPio32()
        Passes("TestPlanBccmdPio32", "20")
    End Sub

    <Fact>
    Public Sub TestPlanXtal()
        Passes("TestPlanXtal", "25")
    End Sub

    <Fact>
    Public Sub TestPlanCapSenseCalibrate()
        Passes("TestPlanCapSenseCalibrate", "20")
    End Sub

    <Fact>
    Public Sub TestPlanCapSenseRead()
        Passes("TestPlanCapSenseRead", "20")
    End Sub

    <Fact>
    Public Sub TestPlanHciReadRemoteNameRequest()
        Dim log As String = Run("TestPlanHciReadRemoteNameRequest", "/dev/ttyS0", "H5")
        Assert.Contains("Name = Simulated headset", log)
        Assert.Contains("* PLAN TestPlanHciReadRemoteNameRequest PASSED", log)
    End Sub

    ''' <summary>
    ''' The battery plan on a BC7MM board: the plan refuses the chip and counts the failure.
    ''' </summary>
    <Fact>
    Public Sub BatteryPlanOnAChipWithoutBatteryIsRefused()
        Dim log As String = Run("TestPlanBC5MMReadBattVolts", "20")
        Assert.Contains("ERROR: Chip type not supported for this test plan", log)
        Assert.Contains("TestPlanBC5MMReadBattVolts: FAILED", log)
        Assert.Contains("WITH A TOTAL OF 2 FAILURE(S)", log)
        Assert.Contains("* PLAN TestPlanBC5MMReadBattVolts FAILED", log)
    End Sub

    ''' <summary>
    ''' A plan that fails on its board is reported failed, though the connection then closes cleanly: the I2C
    ''' transfer on a board with nothing on its I2C bus, the cap-sense calibration on one without pads, the clock
    ''' routing on a BC7MM.
    ''' </summary>
    <Theory>
    <InlineData("TestPlanBccmdI2CTransfer", "20")>
    <InlineData("TestPlanCapSenseCalibrate", "21")>
    <InlineData("TestPlanBccmdRouteClock", "20")>
    Public Sub APlanThatFailsIsReportedFailed(ByVal plan As String, ByVal port As String)
        Dim log As String = Run(plan, port)
        Assert.Contains("closeTestEngine: PASSED", log)
        Assert.Contains("* PLAN " & plan & " FAILED", log)
    End Sub

    ''' <summary>
    ''' The VM loop plan on a board whose VM runs the licence check application, which sends nothing back.
    ''' </summary>
    <Fact>
    Public Sub VMLoopOnAnotherApplicationFails()
        EditHardware("vmapp = loopback", "vmapp = cvc")
        Dim log As String = Run("TestPlanVMLoop", "/dev/ttyS0", "BCSP")
        Assert.Contains("closeTestEngine: PASSED", log)
        Assert.Contains("* PLAN TestPlanVMLoop FAILED", log)
    End Sub

End Class
