' Connects the test harness to the TestEngine library and holds the constants the test plans use:
' result codes, PS keys, PS store masks and HCI packet type masks. The constructor registers each
' named test plan with its wrapper delegate and builds the firmware revision list from the
' FWRevisions enum. A plan opens a device through NewConnection, which picks an open routine from
' the transport configured for that role. It then checks the chip version, build ID, chip type and
' HQ support, and closes the handle if any later step fails. Close tears down the master and slave
' targets between tests, and RunTestBccmd turns a BCCMD return value into a logged pass or a
' counted failure.
Imports System.Text

Partial Friend Class Test_TestEngine
    Inherits Test

    ' This section contains functions needing access to the underlying DLL software
    ' interface (i.e. the routines exported by the TestEngine)


    ' Local variables
    ' ===============

    ' Connection handles mapped to PSx devices
    Private aclConn0 As UInt16 = &H0
    Private scoConn0 As UInt16 = &H0

    Private Const GIAC As Long = &H9E8B33
    Private Const PSKEY_BDADDR As UInt32 = &H1

    ' Results: the library returns 1 for success and 0 for failure
    Private Const TestPassed As Integer = 1
    ''' <summary>
    ''' TestFailed is also the starting return value of most Integer helpers below, so an early Exit
    ''' Function reports failure without any further assignment.
    ''' </summary>
    Private Const TestFailed As Integer = 0
    ''' <summary>
    ''' TestPass, PASSED and their failure counterparts hold the same 1/0 values as
    ''' TestPassed/TestFailed, so a result compares equal under any of these names.
    ''' </summary>
    Private Const TestPass As Integer = 1
    Private Const TestFail As Integer = 0
    Private Const TestContinueIfFail As Integer = 1
    Private Const PASSED As Integer = 1
    Private Const FAILED As Integer = 0
    Private Const SUPPRESS_OK As Integer = 1
    Private Const TEST_WARM_RESET_TIMEOUT As Integer = 5000

    ' SPI lock states read by bccmdGetSpiLockStatus
    Private Const SPI_UNLOCKED_KEY_UNSET As UInt16 = 0
    Private Const SPI_UNLOCKED_KEY_SET As UInt16 = 1
    Private Const SPI_LOCKED_KEY_SET As UInt16 = 2

    ' PS Keys
    ' =======
    Private Const PSKEY_ONCHIP_HCI_CLIENT As UInt32 = &H3CC
    Private Const PSKEY_XTAL_FREQ As UInt32 = &H1FE
    Private Const PSKEY_ANA_FTRIM_OFFSET As UInt32 = &H2593
    Private Const PSKEY_CAP_SENSE_CALIBRATE As UInt32 = &H25B1
    Private Const PSKEY_CAP_SENSE_PRELOAD As UInt32 = &H25B3

    ' PS store bit flags
    ' ==================
    Private Const PS_STORES_I As UInt16 = &H1
    Private Const PS_STORES_IFR As UInt16 = &H7
    Private Const PS_STORES_T As UInt16 = &H8
    Private Const PS_STORES_TIF As UInt16 = &HB
    Private Const PS_STORES_TIFR As UInt16 = &HF

    ' Allow an array of length 25 for multiple results in an HCI inquiry
    Private Const MAX_INQUIRY_RESULTS As Integer = 25

    Private Const RSSI_MAX_SAMPLE_SIZE As Integer = 100
    Private Const RSSI_SAMPLE_SIZE As UInt16 = 10
    Private Const RSSI_TIMEOUT As Integer = 500
    ' An ACL transfer that has not ended after this many polls (two minutes) has stalled
    Private Const ACL_POLL_LIMIT As Integer = 240

    Private Const RESET_USB_TIMEOUT As Integer = 5000

    ' Packet types
    ' ============

    ' ACL packets
    Private Const HCI_PKT_DM1 As UInt16 = &H8
    Private Const HCI_PKT_DH1 As UInt16 = &H10
    Private Const HCI_PKT_DM3 As UInt16 = &H400
    Private Const HCI_PKT_DH3 As UInt16 = &H800
    Private Const HCI_PKT_DM5 As UInt16 = &H4000
    Private Const HCI_PKT_DH5 As UInt16 = &H8000
    ''' <summary>
    ''' The combined mask is &amp;H8 + &amp;H10 + &amp;H400 + &amp;H800 + &amp;H4000 + &amp;H8000 =
    ''' &amp;HCC18, covering all six ACL types.
    ''' </summary>
    Private Const HCI_ALL_ACL_PKTS As UInt16 = HCI_PKT_DM1 Or HCI_PKT_DH1 Or _
    HCI_PKT_DH3 Or HCI_PKT_DM3 Or HCI_PKT_DH5 Or HCI_PKT_DM5

    ' SCO packets
    Private Const HCI_ADD_SCO_PKT_HV1 As UInt16 = &H20
    Private Const HCI_ADD_SCO_PKT_HV2 As UInt16 = &H40
    Private Const HCI_ADD_SCO_PKT_HV3 As UInt16 = &H80
    ''' <summary>
    ''' HV1 to HV3 here use bits &amp;H20, &amp;H40 and &amp;H80, giving &amp;HE0; these differ from
    ''' the setup-SCO values below, so the two sets must not be mixed.
    ''' </summary>
    Private Const HCI_ADD_SCO_ALL_PKTS As UInt16 = HCI_ADD_SCO_PKT_HV1 Or _
    HCI_ADD_SCO_PKT_HV2 Or HCI_ADD_SCO_PKT_HV3

    Private Const HCI_SETUP_SCO_PKT_HV1 As UInt16 = &H1
    Private Const HCI_SETUP_SCO_PKT_HV2 As UInt16 = &H2
    Private Const HCI_SETUP_SCO_PKT_HV3 As UInt16 = &H4
    Private Const HCI_SETUP_SCO_PKT_EV3 As UInt16 = &H8
    Private Const HCI_SETUP_SCO_PKT_EV4 As UInt16 = &H10
    Private Const HCI_SETUP_SCO_PKT_EV5 As UInt16 = &H20
    ''' <summary>
    ''' The six setup-SCO bits run from &amp;H1 to &amp;H20, so the combined mask is &amp;H3F.
    ''' </summary>
    Private Const HCI_SETUP_SCO_ALL_PKTS As UInt16 = HCI_SETUP_SCO_PKT_HV1 Or _
    HCI_SETUP_SCO_PKT_HV2 Or HCI_SETUP_SCO_PKT_HV3 Or _
    HCI_SETUP_SCO_PKT_EV3 Or HCI_SETUP_SCO_PKT_EV4 Or _
    HCI_SETUP_SCO_PKT_EV5

    ' The default ACL data size
    Private Const ACL_DATA_SIZE As Integer = 65535

    ' Increasing this value can reduce the likelihood of TE_ERR_HC_CMD_TIMEOUT
    Private Const TE_OPEN_RETRY_TIMEOUT As Integer = 5000

    ' Firmware revision
    Private fwRev As FWRevisions = FWRevisions.LATEST
    ' Firmware revisions
    Private fwRevs As New List(Of String)

    ' Master and slave targets
    Private master As New TestTarget(ConnTarget.MASTER)
    ''' <summary>
    ''' Each target records its role, plus the handle, chip version, chip type and HQ flag that
    ''' NewConnection fills in; a zero Handle is treated as not connected, which Close relies on.
    ''' </summary>
    Private slave As New TestTarget(ConnTarget.SLAVE)

    ' Local functions
    ' ===============

    ' This is required to make sure that the TestEngine.dll is present

    Public Overrides ReadOnly Property SubjectDllName() As String
        Get
            Return "TestEngine"
        End Get
    End Property

    ' CustomTest should call this to Close wholesale the open test TestEngine
    ' connections.  This is used to reset the state between tests.
    Public Overrides Sub Close()

        ' Each role is closed only if it holds a nonzero handle, so a test that used only the
        ' master, or neither device, leaves the other alone and no close is attempted on a zero
        ' handle from here.
        If master.Handle <> 0 Then
            CloseConnection(master)
        End If
        If slave.Handle <> 0 Then
            CloseConnection(slave)
        End If

    End Sub

    ' In TrueTest the DLLsExistTestFunc is used to allow loading of entrypoints
    ' in the unmanaged DLL.  We don't actually have to do anything here and if it
    ' fails (exception from accessing a entrypoint for a non-existent library entry
    ' in the unmanaged DLL, then the tester will report the problem.

    Public Overrides Sub DllsExistTestFunc()

        ' We just make a call to the TestEngine dll here
        Dim buf As New System.Text.StringBuilder(256)
        ' Any successful call through the library's exports shows that the entry points resolve;
        ' the version text written into buf is discarded.
        teGetVersion(buf)
    End Sub

    Public Sub SetFWRevision(ByVal rev As String)
        ' rev must exactly match an FWRevisions member name, such as one from GetFWRevisions;
        ' otherwise Enum.Parse throws ArgumentException and fwRev keeps its old value.
        ' NewConnection compares fwRev by order, so the chosen revision decides whether missing HQ
        ' over SPI is an error.
        fwRev = [Enum].Parse(GetType(FWRevisions), rev)
    End Sub

    Public Function GetFWRevisions() As List(Of String)
        ' Returns the list field itself rather than a copy, so a caller that modifies it changes
        ' what later callers see.
        GetFWRevisions = fwRevs
    End Function

    Private Function ChipHasFmRx(ByVal chipType As BCTypes) As Boolean
        ' Only the three listed FM types return True; every other value, including UNKNOWN, falls
        ' through to False.
        ChipHasFmRx = False
        Select Case chipType
            Case BCTypes.BC5FM, BCTypes.BC7FM, BCTypes.BC7FMPur
                ChipHasFmRx = True
        End Select
    End Function

    Private Function ChipHasFmTx(ByVal chipType As BCTypes) As Boolean
        ' FM transmit is a subset of FM receive here: BC5FM has receive only, while both BC7 FM
        ' types have both.
        ChipHasFmTx = False
        Select Case chipType
            Case BCTypes.BC7FM, BCTypes.BC7FMPur
                ChipHasFmTx = True
        End Select
    End Function

    Private Function ChipHasStereoAudio(ByVal chipType As BCTypes) As Boolean
        ' The three MM types report stereo directly, and other types inherit it from FM support.
        ' For example, BC5FM is not listed here, but ChipHasFmRx(BC5FM) is True, so the result is
        ' True.
        ChipHasStereoAudio = False
        Select Case chipType
            Case BCTypes.BC3MM, BCTypes.BC5MM, BCTypes.BC7MM
                ChipHasStereoAudio = True
            Case Else
                If ChipHasFmRx(chipType) OrElse ChipHasFmTx(chipType) Then
                    ChipHasStereoAudio = True
                End If
        End Select
    End Function

    Private Function ChipHasDualPcm(ByVal chipType As BCTypes) As Boolean
        ChipHasDualPcm = False
        ' Dual PCM depends entirely on FM support. BC3MM, for instance, reports stereo audio but
        ' not dual PCM.
        If ChipHasFmRx(chipType) OrElse ChipHasFmTx(chipType) Then
            ChipHasDualPcm = True
        End If
    End Function

    Private Function ChipHasXtalOffset(ByVal chipType As BCTypes) As Boolean
        ' This is a plain list of three types; all others, including UNKNOWN, report no crystal
        ' offset support.
        ChipHasXtalOffset = False
        Select Case chipType
            Case BCTypes.BC7MM, BCTypes.BC7ROM, BCTypes.BC7VUL
                ChipHasXtalOffset = True
        End Select
    End Function

    Private Function ChipHasAuxDac(ByVal chipType As BCTypes) As Boolean
        ' Unlike the other checks, this one defaults to True and lists exclusions, so any type not
        ' named here, including UNKNOWN, is assumed to have an AUX DAC.
        ChipHasAuxDac = True
        Select Case chipType
            Case BCTypes.BC7MM, BCTypes.GEMINI, BCTypes.BC7VUL
                ChipHasAuxDac = False
        End Select
    End Function
    ' Check the chip analogue version and revision to determine what type of chip is 
    ' connected. This is used when the ChipVer code from the firmware is ambiguous.
    Private Function CheckChipType(ByRef target As TestTarget) As Integer

        ' Every early exit below reports failure; only the last line sets TestPassed, and that
        ' happens after target.ChipType has been updated.
        CheckChipType = TestFailed
        Dim Major As Byte, Minor As Byte, [Variant] As Byte

        ' Get the analogue version and revision
        If RunTestBccmd(target.Handle, bccmdGetChipAnaVer(target.Handle, _
         Major, Minor, [Variant]), TestPassed, "bccmdGetChipAnaVer") <> TestPassed Then
            Exit Function
        End If

        ' Log the major, minor and variant
        Log("Chip Analogue Major Version = 0x" & Hex(Major))
        Log("Chip Analogue Minor Version = 0x" & Hex(Minor))
        Log("Chip Analogue Variant = 0x" & Hex([Variant]))

        Dim chipDisplayName As New System.Text.StringBuilder(128)
        ' The builder's capacity of 128 is passed as the buffer length argument. RunTest has
        ' already logged any failure, so this path only returns.
        If RunTest(teGetChipDisplayName(target.Handle, CUInt(chipDisplayName.Capacity), chipDisplayName), TestPassed, "teGetChipDisplayName", False) <> TestPassed Then
            ' We've already recorded the test failure
            Exit Function
        End If
        Log("Chip display name = """ & chipDisplayName.ToString() & """")

        ' Assigned a BC type
        Dim chip As BCTypes
        ' The analogue major version is used directly as the BCTypes value. If Major, widened with
        ' CInt, matches a defined member, chip takes that member; otherwise the function fails
        ' without touching target.ChipType.
        If [Enum].IsDefined(GetType(BCTypes), CInt(Major)) Then
            chip = Major
        Else
            Log("ERROR: Value 0x" & Hex(Major) & " is not a recognised version")
            chip = BCTypes.UNKNOWN
            CheckChipType = TestFailed
            Exit Function
        End If

        Log("Chip detected: " & chip.ToString)
        target.ChipType = chip
        ' The remap applies only when both conditions hold. It overwrites the ChipVer that
        ' NewConnection stored from bccmdGetChipVersion just before calling this function.
        If target.ChipVer = BlueCoreVersions.TH_1_3 And _
        (chip = BCTypes.BC4EXT Or chip = BCTypes.BC4ROM) Then
            ' Calibration values were written for some BC4 volume modules
            ' with a different TH version (need to be programmed into BC4EXT/BC4ROM)
            target.ChipVer = BlueCoreVersions.TH_1_4
        End If

        CheckChipType = TestPassed
    End Function

    ' Constructor
    Public Sub New()
        ' Each plan is registered with a name, a delegate to its wrapper, two numeric arguments
        ' whose meaning is defined by AddTestPlan, and description text. Adding a plan therefore
        ' means adding a call here.
        AddTestPlan("TestPlanHciSetAfhClass", New TestPlanFunc(AddressOf TestPlanHciSetAfhClassWrapper), 110, 110, _
            "This test requires two devices." & vbCrLf & _
            "It tests the new hciSetAfhHostChannelClass function as requested in B-5511.")
        AddTestPlan("TestPlanAuthentication", New TestPlanFunc(AddressOf TestPlanAuthenticationWrapper), 110, 110, _
            "This tests that an authenticated connection can be made and transmits ACL data in" & vbCrLf & _
            "response to the request in B-4212.")
        AddTestPlan("TestPlanHciReadRemoteNameRequest", New TestPlanFunc(AddressOf TestPlanHCIReadRemoteNameRequestWrapper), 110, 1, _
            "This tests hciReadRemoteNameRequest in response to B-32551. " & vbCrLf & _
            "At least one other device within range should be made discoverable for this test. " & vbCrLf & _
            "BlueTest3 can be used to do this ""ENABLE DUT MODE"", or btcli ""edutm"". " & vbCrLf & _
            "We don't expect all discovered devices to give us their names, but at least one should.")
        AddTestPlan("TestPlanEnableDutMode", New TestPlanFunc(AddressOf TestPlanBccmdEnableDutModeWrapper), 126, 1, _
            "This test requires one device that supports BCCMDVARID_ENABLE_DUT_MODE. " & vbCrLf & _
            "It tests the fix for B-4417 by writing BCCMDVARID_ENABLE_DUT_MODE to the device.")
        AddTestPlan("TestPlanBccmdMemory", New TestPlanFunc(AddressOf TestPlanBccmdMemoryWrapper), 126, 1, _
            "This test requires one device." & vbCrLf & _
            "It tests the new bccmdMemoryGet and bccmdMemorySet functions as requested in B-5959.")
        AddTestPlan("TestPlanBccmdRouteClock", New TestPlanFunc(AddressOf TestPlanBccmdRouteClockWrapper), 126, 1, _
            "This test requires one device that supports BCCMDVARID_ROUTE_CLOCK. " & vbCrLf & _
            "A unified build >= 20_0412021649 (1806) should do." & vbCrLf & _
            "It tests the fix for B-4621 by writing BCCMDVARID_ROUTE_CLOCK to the device.")
        AddTestPlan("TestPlanIterations", New TestPlanFunc(AddressOf TestPlanIterationsWrapper), 126, 1, _
            "This test requires one device." & vbCrLf & _
            "It is a short simple test designed for being run many times to check for any resource leaks." & vbCrLf & _
            "It opens a connection, reads the BlueTooth address, then closes the connection.")
        AddTestPlan("TestPlanSoak", New TestPlanFunc(AddressOf TestPlanSoakWrapper), 110, 110, _
            "This test requires two devices. " & vbCrLf & _
            "This is another short test designed to be run many times for finding resource leaks." & vbCrLf & _
            "It performs a HCI inquiry and connect/disconnect.")
        AddTestPlan("TestPlanSpi", New TestPlanFunc(AddressOf TestPlanSpiWrapper), 16, 126, _
            "This test requires two devices. The master must be a SPI connection. " & vbCrLf & _
            "It tests that TestEngine function unsupported over a SPI connection return the " & vbCrLf & _
            "correct status and that radiotest and PS read/write functions work over SPI." & vbCrLf & _
            "This tests the functionality requested in B-2525.")
        AddTestPlan("TestPlanBccmdFail", New TestPlanFunc(AddressOf TestPlanBccmdFailWrapper), 16, 1, _
            "This tests the fix for B-3846. It is an interactive test that will require the removal" & vbCrLf & _
            "of the SPI connection once it has connected.")
        AddTestPlan("TestPlanBccmd", New TestPlanFunc(AddressOf TestPlanBccmdWrapper), 126, 1, _
            "This test requires one device." & vbCrLf & _
            "It tests a number of TrueTest's BCCMD commands.")
        AddTestPlan("TestPlanPSKeys", New TestPlanFunc(AddressOf TestPlanPSKeyWrapper), 126, 1, _
            "This test requires one device set up to receive external HCI traffic." & vbCrLf & _
            "This tests TrueTest's PS key read/write functions.")
        AddTestPlan("TestPlanPsSpiReliability", New TestPlanFunc(AddressOf TestPlanPsSpiReliabilityWrapper), 16, 1, _
            "This test requires one device." & vbCrLf & _
            "It tests TrueTest's SPI reliability with PS key read and write functions (B-33455)." & vbCrLf & _
            "Opens a connection, writes, reads, cold reset, closes. Suggest at least 10 repetitions.")
        AddTestPlan("TestPlanHCI", New TestPlanFunc(AddressOf TestPlanHCIWrapper), 110, 110, _
            "This test requires two devices set up to receive external HCI traffic." & vbCrLf & _
            "It tests TrueTest's HCI/DM functions. Tests fix for B-7008." & vbCrLf & _
            "This test should be run at least once over H4 transport to test B-2999.")
        AddTestPlan("TestPlanAudio", New TestPlanFunc(AddressOf TestPlanAudioWrapper), 126, 1, _
            "This test requires one device. It tests audio tone and loopback functions." & vbCrLf & _
            "It tests the fix for B-5151 by writing RADIOTEST_CODEC_STEREO_LB to the device" & vbCrLf & _
            "with a sample rate of 44.1KHz and routing MicL to SpkL and MicR to SpkR" & vbCrLf & _
            "(if the device has a stereo codec).")
        AddTestPlan("TestPlanPcmLb", New TestPlanFunc(AddressOf TestPlanPcmLb), 126, 1, _
            "This test requires one device. It tests radiotestPcmLb functions.")
        AddTestPlan("TestPlanPcmExtLb", New TestPlanFunc(AddressOf TestPlanPcmExtLb), 126, 1, _
            "This test requires one device. It tests radiotestPcmExtLb functions." & vbCrLf & _
            "This test requires PCM_OUT to be directly connected to PCM_IN on all available PCM ports." & vbCrLf & _
            "If using a casira, then make sure that jumper on Connector CN8 on the casira shorts the pins 2 and 3.")
        AddTestPlan("TestPlanPcmTimingIn", New TestPlanFunc(AddressOf TestPlanPcmTimingIn), 126, 1, _
            "This test requires one device. It tests radiotestPcmTimingIn functions." & vbCrLf & _
            "In the case where single PCM port is available, this test requires PIO_4 to be directly" & vbCrLf & _
            "connected to PCM_SYNC. If dual PCM ports are available, then connect PIO_4 for PCM1 and" & vbCrLf & _
            "PIO_5 for PCM2 to their respective PCM_SYNC on each of their PCM ports.")
        AddTestPlan("TestPlanRadiotest", New TestPlanFunc(AddressOf TestPlanRadiotestWrapper), 126, 126, _
            "This test requires two devices set up to receive external HCI traffic." & vbCrLf & _
            "This tests TrueTest's radiotest/HQ functions.")
        AddTestPlan("TestPlanAclData", New TestPlanFunc(AddressOf TestPlanAclDataWrapper), 110, 110, _
            "This test requires two devices set up to receive external HCI traffic." & vbCrLf & _
            "This tests that ACL packets can be sent and received. Tests fix for B-2515.")
        AddTestPlan("TestPlanMultiple", New TestPlanFunc(AddressOf TestPlanMultipleWrapper), 110, 110, _
            "This test requires two devices. " & vbCrLf & _
            "It tests multiple connections in a single session by connecting and disconnecting 10 times. This test was added to address B-2503.")
        AddTestPlan("TestPlanFmRx", New TestPlanFunc(AddressOf TestPlanBccmdFMWrapper), 126, 1, _
            "This test requires one device. " & vbCrLf & _
            "It tests the FM RX control functions (BCCMD).")
        AddTestPlan("TestPlanFmTx", New TestPlanFunc(AddressOf TestPlanBccmdFMTxWrapper), 126, 1, _
            "This test requires one device. " & vbCrLf & _
            "It tests the FM TX control functions (BCCMD).")
        AddTestPlan("TestPlanVMLoop", New TestPlanFunc(AddressOf TestPlanVMLoopWrapper), 110, 1, _
            "This test requires one device. " & vbCrLf & _
            "It tests the VM write and read functions using a VM loopback app.")
        AddTestPlan("TestPlanVMPrint", New TestPlanFunc(AddressOf TestPlanVMPrintWrapper), 110, 1, _
            "This test requires one device. " & vbCrLf & _
            "It tests the VM read function for printfs from the VM using the VMPrint VM app.")
        AddTestPlan("TestPlanLedsLegacy", New TestPlanFunc(AddressOf TestPlanLedsLegacyWrapper), 126, 1, _
            "This test requires one device. " & vbCrLf & _
            "It tests the LED control functions for LED0 and LED1." & vbCrLf & _
            "Visual check is required, as the test will assume the LEDs actually work.")
        AddTestPlan("TestPlanLeds", New TestPlanFunc(AddressOf TestPlanLedsWrapper), 126, 1, _
            "This test requires one device which supports the LED_CONFIG BCCMD (e.g. Gordon/Dale)." & vbCrLf & _
            "It runs through the LEDs at a regular rate turning them all on and then turning them off." & vbCrLf & _
            "Different chips have a different number of LEDs and if it is not possible to ascertain" & vbCrLf & _
            "how many are connected, the test will default to two (0 and 1)." & vbCrLf & _
            "Visual check is required, as the test will assume the LEDs actually work.")
        AddTestPlan("TestPlanAuxDac", New TestPlanFunc(AddressOf TestPlanAuxDacWrapper), 126, 1, _
            "This test requires one device. " & vbCrLf & _
            "It tests the AUX_DAC control function." & vbCrLf & _
            "Meter check is required, as the test will assume the AUX_DAC control works.")
        AddTestPlan("TestPlanMicBias", New TestPlanFunc(AddressOf TestPlanMicBiasWrapper), 126, 1, _
            "This test requires one device with Mic Bias hardware (BC5-MM). " & vbCrLf & _
            "It also tests devices which support dual Mic Bias e.g.(BC7-MM). " & vbCrLf & _
            "It tests the MIC_BIAS control functions." & vbCrLf & _
            "Meter check is required, as the test will assume the MIC_BIAS control works.")
        AddTestPlan("TestPlanDirectChargerPsuTrim", New TestPlanFunc(AddressOf TestPlanDirectChargerPsuTrimWrapper), 126, 1, _
            "This test requires one device. " & vbCrLf & _
            "It tests the direct charger PSU trim set function." & vbCrLf & _
            "The test will assume the function works if it succeeds.")
        AddTestPlan("TestPlanBC5MMReadBattVolts", New TestPlanFunc(AddressOf TestPlanBC5MMReadBattVoltsWrapper), 126, 1, _
            "This test requires one device (BC5MM). " & vbCrLf & _
            "It tests the battery voltage read function for BC5MM." & vbCrLf & _
            "The test will assume the function works if it succeeds.")
        AddTestPlan("TestPlanWarmReset", New TestPlanFunc(AddressOf TestPlanWarmResetWrapper), 126, 1, _
            "This test requires one device. " & vbCrLf & _
            "It tests the warm reset function, checking that a transient PSKEY survives.")
        AddTestPlan("TestPlanRefEpHelpers", New TestPlanFunc(AddressOf TestPlanRefEpHelpersWrapper), 126, 1, _
            "This test requires one reference endpoint device. " & vbCrLf & _
            "It tests the reference endpoint helper functions.")
        AddTestPlan("TestPlanVmStatus", New TestPlanFunc(AddressOf TestPlanVmStatusWrapper), 126, 1, _
            "This test requires a BC5MM device running the CVC license check application. " & vbCrLf & _
            "The device should be configured with the appropriate PSKEYS to enable 2mic CVC." & vbCrLf & _
            "It tests the VM status function (used for CVC license checking, B-49502).")
        AddTestPlan("TestPlanBc3Psu", New TestPlanFunc(AddressOf TestPlanBc3PsuWrapper), 126, 1, _
            "This tests the BC3 PSU and LEDn BCCMDs. It requires a BC3 device that supports the " & vbCrLf & _
            "BCCMD_BC3PSU_PDU such as a Paddywack chip (with firmware supporting the PDU." & vbCrLf & _
            "It tests the fix for B-3762.")
        AddTestPlan("TestPlanBccmdI2CTransfer", New TestPlanFunc(AddressOf TestPlanBccmdI2CTransferWrapper), 126, 1, _
            "This test requires a specific device (Board for MFI (CNS090101v2)) incorporating the Apple co-pro chip." & vbCrLf & _
            "It tests the BCCMD I2C transfer command." & vbCrLf & _
            "This is a fix for B-68856.")
        AddTestPlan("TestPlanBLE", New TestPlanFunc(AddressOf TestPlanBLEWrapper), 126, 126, _
            "This test requires two devices supporting the BLE radiotest BCCMDs (e.g. Gemini)." & vbCrLf & _
            "It tests the BLE radiotest functions.")
        AddTestPlan("TestPlanReadChargerTrims", New TestPlanFunc(AddressOf TestPlanReadChargerTrimsWrapper), 126, 1, _
            "This test requires a BC7-MM (Gordon) chip, or other compatible devices where charger trims " & vbCrLf & _
            "are stored in the internal flash." & vbCrLf & _
            "It tests the bccmdGetChargerTrims function which reads the charger trims from the information block in the chip.")
        AddTestPlan("TestPlanBccmdPio32", New TestPlanFunc(AddressOf TestPlanBccmdPio32Wrapper), 126, 1, _
            "This test requires a chip which supports more than 16 PIOs." & vbCrLf & _
            "It tests the functions that set and read the PIO pins (upto 32).")
        AddTestPlan("TestPlanXtal", New TestPlanFunc(AddressOf TestPlanXtalWrapper), 126, 1, _
            "This test requires one device." & vbCrLf & _
            "It tests the bccmd, ps, and other functions relating to XTAL calibration.")
        AddTestPlan("TestPlanCapSenseCalibrate", New TestPlanFunc(AddressOf TestPlanCapSenseCalibrateWrapper), 126, 1, _
            "This test requires a Gordon device with the capacitative sense pads connected." & vbCrLf & _
            "This must be executed after programming a new firmware version (just needs to be once).")
        AddTestPlan("TestPlanCapSenseRead", New TestPlanFunc(AddressOf TestPlanCapSenseReadWrapper), 126, 1, _
            "This test requires a Gordon device with the capacitative sense pads connected." & vbCrLf & _
            "This will read the capacitative sense pads. See also TestPlanCapSenseCalibrate.")
        AddTestPlan("TestPlanSpiLock", New TestPlanFunc(AddressOf TestPlanSpiLockWrapper), 126, 1, _
            "This test requires a device supporting permanent (persisting across resets) SPI locking (e.g. Gordon)." & vbCrLf & _
            "It tests the BCCMD functions that perform SPI lock and then unlocks the SPI using spiunlock tool." & vbCrLf & _
            "Note: If used with UART/USB transports, remember to unlock the SPI port using the key " & vbCrLf & _
            "(00000001000000100000010000001000) after completing the test.")
        AddTestPlan("TestPlanSpiUnlock", New TestPlanFunc(AddressOf TestPlanSpiUnlock), 16, 1, _
            "This test requires a locked device supporting temporary (not persisting across resets) SPI locking (e.g. Vultan)." & vbCrLf & _
            "It tests the interface for opening TestEngine with a lockable chip. " & vbCrLf & _
            "Note: the test requires the user to supply the appropriate SPI-unlock key via the GUI.")
        AddTestPlan("TestPlanSpiUnlockNonLockableChip", New TestPlanFunc(AddressOf TestPlanSpiUnlockNonLockableChip), 16, 1, _
            "This test requires a device NOT supporting SPI locking." & vbCrLf & _
            "It tests that the interface for opening a test connection with unlocking will fail for a non-lockable chip." & vbCrLf & _
            "It is not necessary to supply a SPI-unlock key via the GUI for this test.")

        ' Build the list of firmware revisions
        Dim rev As FWRevisions
        ' Enum.GetValues returns members sorted by their underlying values, so fwRevs lists
        ' revisions in numeric order, and each name can be passed back to SetFWRevision.
        For Each rev In [Enum].GetValues(GetType(FWRevisions))
            fwRevs.Add(rev.ToString())
        Next
    End Sub

    ' Get a list of available SPI ports, transports and count

    Public Overrides Function GetCurrentSpiPorts(ByRef ports As StringBuilder, ByRef trans As StringBuilder, ByRef count As UInt16) As Boolean
        ' Converts the helper's 1/0 result into a Boolean. Because ports, trans and count are
        ' ByRef, the caller also receives the newly allocated builders and the port count.
        GetCurrentSpiPorts = GetAvailableSpiPorts(ports, trans, count) = TestPassed
    End Function

    Private Function GetAvailableSpiPorts(ByRef ports As StringBuilder, ByRef trans As StringBuilder, ByRef count As UInt16) As Integer
        ' Initialise the maximum number of ports to account for future devices 
        Dim maxChars As UInt16 = &H100 '256 chars max
        ' New builders replace whatever the caller passed in; their starting capacity of 256 is
        ' also the length given to the library on the first call.
        ports = New StringBuilder(maxChars)
        trans = New StringBuilder(maxChars)

        ' Get a list of available SPI ports with transports
        GetAvailableSpiPorts = teGetAvailableSpiPorts(maxChars, ports, trans, count)

        ' Initial call is made to find out how many characters each string can be
        ' Resize and call the function again to get the strings if this is the case
        If GetAvailableSpiPorts <> TestPassed And Not maxChars = 0 Then
            ' A failed first call with a nonzero maxChars is treated as a size request: both
            ' builders are resized to maxChars and the call is made once more. If maxChars is
            ' zero, the first failure stands and is handled below.
            Log("Resizing storage for port strings")
            ports.Capacity = maxChars
            trans.Capacity = maxChars
            GetAvailableSpiPorts = teGetAvailableSpiPorts(maxChars, ports, trans, count)
        End If

        ' Check for function failure or no SPI ports found
        If GetAvailableSpiPorts <> TestPassed Then
            ' A failure from either attempt ends here and returns the library's own value; a
            ' successful call that reports zero ports is turned into TestFailed below.
            Log("Error getting transports")
            Exit Function
        ElseIf count = 0 Then
            Log("No available SPI transports found")
            ' A count of zero is a failure even though the library call succeeded, so a pass
            ' always comes with at least one port and the SPI string arrays are set only in that
            ' case.
            GetAvailableSpiPorts = TestFailed
            Exit Function
        End If

        ' Assign SPI port values to SPI string arrays
        SetSpiStringArrays(ports.ToString, trans.ToString, count)

        ' Return true as we now have a list of available SPI ports with assigned transports
        GetAvailableSpiPorts = TestPassed

    End Function

    ' Create a new Connection
    Private Function NewConnection(ByRef target As TestTarget) As Integer
        ' Opens with the shared SPIUnlockKey value. On failure it calls CloseConnection, which
        ' runs closeTestEngine on the target's handle and then resets the target.
        NewConnection = TestFailed
        If NewConnection(target, SPIUnlockKey) <> TestPassed Then
            ' Make sure we free the allocated memory
            CloseConnection(target)
            Exit Function
        End If

        NewConnection = TestPassed
    End Function
    ' Create a new Connection
    Private Function NewConnection(ByRef target As TestTarget, ByRef unlockKey As String) As Integer
        Dim ConnString As String
        Dim buildId As UInt16
        Dim ChipVersion As UInt16 = 0
        Dim setPublicAddress As Boolean

        ' Returns TestPassed only after the open, chip version, build ID, chip type and HQ checks
        ' all succeed. Each failure after the open closes the handle before returning, while a
        ' failed open returns with no handle to close.
        NewConnection = TestFailed
        ' ConnString is used only in the log line; both of its parts come from the connection
        ' settings for this target's role.
        ConnString = Transports.GetConnTypeString(GetConn(target.Role).connType) & ", " & GetConn(target.Role).port
        setPublicAddress = False

        Log("Making " & target.Role.ToString & " " & ConnString & " connection...")

        ' Open connection
        Select Case GetConn(target.Role).connType
            ' The configured connection types are powers of two and are translated to different
            ' values for openTestEngine; for example, type 32 opens with 16 and type 64 with 8.
            ' Every host type passes 115200 as the rate argument except type 8, which passes 0
            ' there and 1000 as the last argument. A type not listed leaves Handle unchanged.
            Case 2
                target.Handle = openTestEngine(1, GetConn(target.Role).port, _
                115200, TE_OPEN_RETRY_TIMEOUT, 0)

            Case 4
                target.Handle = openTestEngine(4, GetConn(target.Role).port, _
                115200, TE_OPEN_RETRY_TIMEOUT, 0)

            Case 32
                target.Handle = openTestEngine(16, GetConn(target.Role).port, _
                115200, TE_OPEN_RETRY_TIMEOUT, 0)

            Case 64
                target.Handle = openTestEngine(8, GetConn(target.Role).port, _
                115200, TE_OPEN_RETRY_TIMEOUT, 0)

            Case 8
                target.Handle = openTestEngine(2, GetConn(target.Role).port, 0, _
                TE_OPEN_RETRY_TIMEOUT, 1000)

            Case 16
                ' Determine the EEPROM type by port used
                Dim eeTypeForSpi As Integer
                ' The SPI EEPROM-type argument is 1 for an LPT SPI port and 2 for every other SPI
                ' type.
                If GetConn(target.Role).SpiType() = Transports.SpiTypes.LPT_SPI Then
                    eeTypeForSpi = 1
                Else
                    eeTypeForSpi = 2
                End If
                ' Open the SPI connection, look in registry for setting
                If unlockKey Is Nothing OrElse unlockKey <> String.Empty Then
                    target.Handle = openTestEngineSpiUnlock(Transports.GetSpiPortNumber(GetConn(target.Role).spiTransOpts), _
                                                        0, eeTypeForSpi, unlockKey)
                Else
                    target.Handle = openTestEngineSpi(Transports.GetSpiPortNumber(GetConn(target.Role).spiTransOpts), _
                                                                           0, eeTypeForSpi)
                End If
                ' Make sure we use the default all 0's address for spi
                setPublicAddress = True
        End Select

        ' A zero handle is treated as a failed open; nothing was opened, so the function returns
        ' without closing anything.
        If target.Handle = 0 Then

            ' A connection couldn't be made
            Exit Function
        End If

        ' Check chip version
        If RunTestBccmd(target.Handle, bccmdGetChipVersion(target.Handle, ChipVersion), TestPassed, "bccmdGetChipVersion") <> TestPassed Then
            CloseConnection(target)

            Exit Function
        End If
        ' ChipVer is stored before CheckChipType runs because that function may replace it
        ' depending on the detected chip type.
        target.ChipVer = ChipVersion
        Log(" Chip Version = " & CStr(ChipVersion))

        ' Check build number
        If RunTestBccmd(target.Handle, bccmdGetBuildId(target.Handle, buildId), TestPassed, "bccmdGetBuildId") <> TestPassed Then
            CloseConnection(target)
            Exit Function
        End If
        Log(" Build ID = " & CStr(buildId))

        ' CheckChipType needs the handle and ChipVer already set; it fills target.ChipType and may
        ' overwrite ChipVer.
        If CheckChipType(target) <> TestPassed Then
            ' Close the connection and exit
            CloseConnection(target)
            Exit Function
        End If

        ' Find out if HQ is supported
        Dim hq As Byte = 0
        ' hq is treated as a flag: zero means HQ is not available, and any other value means it
        ' is.
        If RunTest(teSupportsHq(target.Handle, hq), TestPassed, "teSupportsHq", False) <> TestPassed Then
            CloseConnection(target)
            Exit Function
        End If
        ' setPublicAddress is set only in the SPI branch, so here it tells SPI apart from host
        ' transports. A host transport with hq = 0 fails; SPI with fwRev at or above v023_8667
        ' also fails; SPI with an older selected revision logs a warning, clears HQSupported and
        ' continues.
        If hq = 0 Then
            ' HQ is always supported for host connections, only SPI may lack it
            If Not setPublicAddress Then
                Log("ERROR: HQ should always be supported for host connections")
                CloseConnection(target)

                Exit Function
            ElseIf fwRev >= FWRevisions.v023_8667 Then
                ' We only check that the chip supports HQ if a FW version greater
                ' than v023 is selected
                Log("ERROR: HQ should be supported from v23 firmware")
                CloseConnection(target)

                Exit Function
            Else
                Log("WARNING: HQ is not supported")
                target.HQSupported = False

            End If
        Else
            target.HQSupported = True
        End If


        Log(target.Role.ToString & " connected")
        NewConnection = TestPassed
    End Function

    ' Create a new Connection
    Private Function NewConnectionOverrideKey(ByRef target As TestTarget, ByRef unlockKey As String) As Integer
        ' Behaves like the one-argument wrapper but takes the unlock key from the caller instead
        ' of SPIUnlockKey, closing the target if the open or any check fails.
        NewConnectionOverrideKey = TestFailed
        If NewConnection(target, unlockKey) <> TestPassed Then
            ' If we failed to open a connection, make sure 
            ' we call closeTestEngine to free the allocated memory
            CloseConnection(target)
            Exit Function
        End If

        NewConnectionOverrideKey = TestPassed

    End Function
    ' Close an existing connection
    Private Function CloseConnection(ByRef target As TestTarget) As Integer
        ' closeTestEngine's result is returned as-is, and the target is reset whether or not the
        ' close succeeded.
        CloseConnection = closeTestEngine(target.Handle)
        target.Reset()

    End Function

    Private Function RunTestBccmd(ByVal handle As UInt32, ByRef result As Integer, ByVal expected As Integer, ByRef Name As String) As Integer
        ' This function must be used with all bccmd functions
        ' They should really properly handle failures however,
        ' using this function instead will temporarily solve the
        ' problem

        Dim lastError As Long

        ' The caller has already made the bccmd call before this runs, so result holds that call's
        ' return value; this function only compares and logs it.
        RunTestBccmd = TestFailed

        If result <> expected Then
            ' The last error is fetched only on a mismatch, and only to choose the log text. A
            ' value of 1 is reported as an unsupported VARID; any other value logs expected versus
            ' got, for example expected 1 got 0. Both paths count a failure in the same way.
            lastError = teGetLastError(handle)

            If lastError = 1 Then
                Log(Name & ": FAILED (VARID not supported)")
                ' Increment the number of failures
                IncrementFailures()

            Else
                ' Test failed unexpectedly, log the error
                Log(Name & ": FAILED" & " (expected: " & CStr(expected) & _
                " got: " & CStr(result) & ")")
                ' Increment the number of failures
                IncrementFailures()

            End If
        Else
            ' Only an exact match with expected counts as a pass; no failure is recorded on this
            ' path.
            Log(Name & ": PASSED")
            RunTestBccmd = TestPassed

        End If

    End Function

End Class
