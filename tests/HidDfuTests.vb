''' <summary>
''' The HidDfu plans, run from the window against the USB HID board of the default hardware file, which starts
''' in DFU mode as the plans ask.
''' </summary>
Public Class HidDfuTests

    Public Sub New()
        UseHardware(File.ReadAllText(Path.Combine(RepoRoot, "stubs/hardware.txt")))
    End Sub

    <Fact>
    Public Sub Versions()
        Dim log As String = RunPlan("HidDfu", "Versions")
        Assert.Contains("Major = 1", log)
        Assert.Contains("* PLAN Versions PASSED", log)
    End Sub

    <Fact>
    Public Sub ConnectDisconnect()
        Assert.Contains("* PLAN ConnectDisconnect PASSED", RunPlan("HidDfu", "ConnectDisconnect"))
    End Sub

    ''' <summary>
    ''' The board's image goes out to backup.dfu and back in; the reset leaves it running its application.
    ''' </summary>
    <Fact>
    Public Sub BackupUpgrade()
        Dim log As String = RunPlan("HidDfu", "BackupUpgrade")
        Assert.Contains("Expected error, detail = File " & TestFilesFolder & "/HidDfu/readonly.dfu is read-only", log)
        Assert.Contains("* PLAN BackupUpgrade PASSED", log)
        Assert.Equal("Simulated HID board firmware, application 1.0", File.ReadAllText(Path.Combine(TestFilesFolder, "HidDfu/backup_post_upgrade.dfu")))
        Assert.Contains("hid_mode = app", File.ReadAllText(HardwareFile))
    End Sub

    <Fact>
    Public Sub SendCommand()
        EditHardware("hid_mode = dfu", "hid_mode = app")
        Assert.Contains("* PLAN SendCommand PASSED", RunPlan("HidDfu", "SendCommand"))
        Assert.Contains("led0 = off", File.ReadAllText(HardwareFile))
    End Sub

    ''' <summary>
    ''' The user forgot to leave DFU mode: the application's IDs are not found, and the library says why.
    ''' </summary>
    <Fact>
    Public Sub SendCommandInDfuModeFails()
        Dim log As String = RunPlan("HidDfu", "SendCommand")
        Assert.Contains("Error = No device with VID 0x0A12 PID 0x1001", log)
        Assert.Contains("* PLAN SendCommand FAILED", log)
    End Sub

End Class
