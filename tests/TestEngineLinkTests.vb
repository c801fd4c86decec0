''' <summary>
''' The TestEngine plans that link two boards through the air, run over SPI or lock the SPI port, run from the window
''' as a user runs them: master and slave on the two serial ports of a USB-serial pair, or on SPI ports.
''' </summary>
Public Class TestEngineLinkTests

    Private Const Key As String = "0123456789abcdef"

    Public Sub New()
        UseHardware(String.Join(vbLf, _
            "[master]", "host = /dev/ttyUSB0", "spi = 0", "chip = BC7MM", "bdaddr = 00025b0a0001", "spilock = permanent", _
            "[slave]", "host = /dev/ttyUSB1", "spi = 1", "chip = BC5MM", "bdaddr = 00025b0b0002", _
            "[LEO]", "spi = 2", "chip = LEO", "[GEMINI]", "spi = 4", "chip = GEMINI", _
            "[locked]", "spi = 3", "chip = BC7VUL", "spilock = temporary", "spilocked = 1", "spikey = " & Key))
    End Sub

    Private Function RunLinked(ByVal plan As String, ByVal master As String, ByVal slave As String) As String
        Dim log As String = RunPlan("TestEngine", plan, master, "/dev/ttyUSB0", slave, "/dev/ttyUSB1")
        Assert.Contains("* PLAN " & plan & " PASSED", log)
        Return log
    End Function

    Private Function RunSpi(ByVal plan As String, ByVal port As Integer, Optional ByVal unlockKey As String = Nothing) As String
        Dim log As String = RunPlan("TestEngine", plan, "SPI", "USB SPI " & port, unlockKey:=unlockKey)
        Assert.Contains("* PLAN " & plan & " PASSED", log)
        Return log
    End Function

    <Fact>
    Public Sub HciSetAfhClass()
        Dim log As String = RunLinked("TestPlanHciSetAfhClass", "BCSP", "H4")
        Assert.Contains("Map(0) = 0x0", log)
        Assert.Contains("Map(8) = 0xFF", log)
    End Sub

    ''' <summary>
    ''' Link key refused, the same PIN on both boards, encryption on both, then SmallFile.txt arrives whole.
    ''' </summary>
    <Fact>
    Public Sub Authentication()
        Dim log As String = RunLinked("TestPlanAuthentication", "H5", "H4DS")
        Assert.Contains("SmallFile.txt", log)
        Assert.Contains("FilesMatch: PASSED", log)
    End Sub

    <Fact>
    Public Sub Soak()
        Assert.Contains("Found Device : 2-5B-B0002", RunLinked("TestPlanSoak", "USB", "USB"))
    End Sub

    ''' <summary>
    ''' DM and HCI inquiries, connections with and without inquiry, SCO and eSCO, and three files over ACL.
    ''' </summary>
    <Fact>
    Public Sub Hci()
        Dim log As String = RunLinked("TestPlanHCI", "BCSP", "BCSP")
        Assert.Contains("TestHciEdrConnection: PASSED", log)
        Assert.Contains("hciSendAclFile: PASSED", log)
        Assert.Contains("largefile.txt", log)
    End Sub

    <Fact>
    Public Sub AclData()
        RunLinked("TestPlanAclData", "H4", "H5")
    End Sub

    <Fact>
    Public Sub Multiple()
        Assert.Contains("----Connection 9----", RunLinked("TestPlanMultiple", "BCSP", "H4"))
    End Sub

    ''' <summary>
    ''' The master's transmissions reach the slave, whose HQ reports count them.
    ''' </summary>
    <Fact>
    Public Sub Radiotest()
        Dim log As String = RunPlan("TestEngine", "TestPlanRadiotest", "SPI", "USB SPI 0", "BCSP", "/dev/ttyUSB1")
        Assert.Contains("* PLAN TestPlanRadiotest PASSED", log)
        Assert.Contains("Bit errors = 0", log)
        Assert.DoesNotContain("Received packets = 0", log)
    End Sub

    <Fact>
    Public Sub Ble()
        Assert.Contains("* PLAN TestPlanBLE PASSED", RunPlan("TestEngine", "TestPlanBLE", "SPI", "USB SPI 2", "SPI", "USB SPI 4"))
    End Sub

    ''' <summary>
    ''' Radio tests, PS and BCCMD work over SPI; the host-only commands answer "unsupported" (2).
    ''' </summary>
    <Fact>
    Public Sub Spi()
        Dim log As String = RunPlan("TestEngine", "TestPlanSpi", "SPI", "USB SPI 0", "H4", "/dev/ttyUSB1")
        Assert.Contains("* PLAN TestPlanSpi PASSED", log)
        Assert.DoesNotContain("FAILED (", log)
    End Sub

    ''' <summary>
    ''' The user pulls the SPI cable when the plan asks; the next command fails as the plan expects.
    ''' </summary>
    <Fact>
    Public Sub BccmdFail()
        Dim user As New Thread(Sub()
                                   WaitForLog("Please remove the SPI connection now")
                                   EditHardware("[master]", "[master]" & vbLf & "spicable = 0")
                               End Sub)
        user.Start()
        RunSpi("TestPlanBccmdFail", 0)
        user.Join()
    End Sub

    ''' <summary>
    ''' Key set, lock taking effect at the reset over SPI, spiunlock.exe unlocking the board with the key file; the
    ''' program's current folder is not its own.
    ''' </summary>
    <Fact>
    Public Sub SpiLock()
        Environment.CurrentDirectory = Path.GetTempPath()
        Try
            Assert.Contains("Spi lock status is locked and customer key is set", RunSpi("TestPlanSpiLock", 0))
        Finally
            Environment.CurrentDirectory = BinFolder
        End Try
        Dim board As String = File.ReadAllText(HardwareFile)
        Assert.Contains("spikey = 123456789abcdef00fedcba987654321", board)
        Assert.Contains("spilocked = 0", board)
    End Sub

    <Fact>
    Public Sub SpiUnlock()
        Assert.Contains("initTestEngineSpiUnlock (unlocked chip): PASSED", RunSpi("TestPlanSpiUnlock", 3, Key))
        Assert.Contains("spilocked = 0", File.ReadAllText(HardwareFile))
    End Sub

    <Fact>
    Public Sub SpiUnlockNonLockableChip()
        RunSpi("TestPlanSpiUnlockNonLockableChip", 1)
    End Sub

    ''' <summary>
    ''' The slave is out of radio range: the plan fails, though both boards close cleanly.
    ''' </summary>
    <Theory>
    <InlineData("TestPlanMultiple")>
    <InlineData("TestPlanHCI")>
    <InlineData("TestPlanAclData")>
    Public Sub APlanFailsWhenTheSlaveIsOutOfRange(ByVal plan As String)
        EditHardware("[slave]", "[slave]" & vbLf & "range = 0")
        Dim log As String = RunPlan("TestEngine", plan, "BCSP", "/dev/ttyUSB0", "H4", "/dev/ttyUSB1")
        Assert.DoesNotContain("closeTestEngine: FAILED", log)
        Assert.Contains("* PLAN " & plan & " FAILED", log)
    End Sub

    <Fact>
    Public Sub SamePortForMasterAndSlaveIsRefused()
        Dim log As String = RunPlan("TestEngine", "TestPlanAclData", "BCSP", "/dev/ttyUSB0", "H4", "/dev/ttyUSB0")
        Assert.Contains("ERROR: Can't use the same ports for Master and Slave", log)
    End Sub

End Class
