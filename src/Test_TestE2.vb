' Runs a hardware test suite for an EEPROM programming library through named test plans that the
' constructor registers. Each plan opens a session on the master connection's SPI transport, calls
' the library and checks each return code against an expected value. Results go through
' RunTE2Test, which logs the library's last error text and closes the session when a check fails.
' A plan therefore just returns TEST_FAILED at its first failed step and calls te2Close itself
' only on its success path. Expected-data and dump file paths are built from the EEPROM size in
' e2DeviceSize, which E2Size sets. The gang plans share one routine that broadcasts to several
' multi-SPI positions under a bit mask, then reopens each position alone to verify it.
Imports System.Runtime.InteropServices
Imports System.Text
Imports TestEngine.Transports

''' <summary>
''' The only state shared between methods is the library session and e2DeviceSize; TestE2NotOpened
''' needs no session to be left open when it runs.
''' </summary>
Friend Class Test_TestE2
    Inherits TestEngine.Test
    ' Subject dynamic link library name
    Public Overrides ReadOnly Property SubjectDllName() As String
        Get
            Return "TestE2"
        End Get
    End Property

    ' Put your test plan methods here.

    Const MAX_MULTISPI_DEVICES As UInt16 = 16
    ''' <summary>
    ''' Each plan returns one of these two values, and helper results are compared against
    ''' TEST_PASSED.
    ''' </summary>
    Const TEST_PASSED As Integer = 1
    Const TEST_FAILED As Integer = 0

    ''' <summary>
    ''' Prefix for expected-data files in the older E2Api format, used only by GetE2ApiTestFilePath.
    ''' </summary>
    Const E2_FILE_PREFIX As String = "e2_"
    Const TE2_FILE_PREFIX As String = "te2_"
    ''' <summary>
    ''' Unit text placed right after the size number in file names, e.g. "16" then "kbit".
    ''' </summary>
    Const TE2_FILE_SIZE_UNITS As String = "kbit"
    Const TE2_FILE_EXTENSION As String = ".xpv"

    ''' <summary>
    ''' EEPROM size in kbit, set only through E2Size and never read from the device; with the
    ''' default 0, file names contain "0kbit".
    ''' </summary>
    Dim e2DeviceSize As UInt32 = 0
    ''' <summary>
    ''' Integer sizes offered through GetE2DeviceSizes, filled once in the constructor.
    ''' </summary>
    Dim e2Devices As New ArrayList

    ''' <summary>
    ''' Ends any open library session when the test subject is closed.
    ''' </summary>
    Public Overrides Sub Close()

        te2Close()

    End Sub

    Overrides Sub DllsExistTestFunc()

        Dim ver As StringBuilder = New StringBuilder(256)

        ' The version text is discarded; only the call into the library has to complete.
        te2GetVersion(ver)

    End Sub

    ''' <summary>
    ''' Storing a new size redirects every later GetTestFilePath and GetE2ApiTestFilePath result.
    ''' </summary>
    Public Property E2Size() As UInt32
        Get
            Return e2DeviceSize
        End Get
        Set(ByVal Value As UInt32)
            e2DeviceSize = Value
        End Set
    End Property

    Public Sub New()
        ' This is needed to set up test plans array
        e2Devices.Add(8)
        e2Devices.Add(16)
        e2Devices.Add(32)
        e2Devices.Add(128)
        e2Devices.Add(512)
        ' Each plan is registered with a display name, a delegate returning TEST_PASSED or
        ' TEST_FAILED, two numeric arguments and a description.
        AddTestPlan("TestVersion", New TestPlanFunc(AddressOf Me.TestVersion), 1, 1, "This tests the version function of the TestE2 library.")
        AddTestPlan("TestHeader", New TestPlanFunc(AddressOf Me.TestHeader), 16, 1, "This tests writing a header to an EEPROM device." & vbNewLine & "The test zero's all locations, then writes the BlueCore header")
        AddTestPlan("TestHeaderAllFs", New TestPlanFunc(AddressOf Me.TestHeaderAllFs), 16, 1, "This tests that the EEPROM header gets written correctly when the contents of the " & vbNewLine & "EEPROM are all 0xff. " & vbNewLine & "The test writes 0xff to all locations, then writes the BlueCore header")
        AddTestPlan("TestNonBlocking", New TestPlanFunc(AddressOf Me.TestNonBlocking), 16, 1, "This tests the functions of the TestE2 library in non-blocking mode.")
        AddTestPlan("TestBlocking", New TestPlanFunc(AddressOf Me.TestBlocking), 16, 1, "This tests the functions of the TestE2 library in blocking mode.")
        AddTestPlan("TestMSpiBlocking", New TestPlanFunc(AddressOf Me.TestMSpiBlocking), 16, 1, "This tests the functions of the TestE2 library in blocking mode " & vbNewLine & "using a device connected via a multi-spi (gang programmer), position 1 (zero indexed).")
        AddTestPlan("TestGangBlocking", New TestPlanFunc(AddressOf Me.TestGangBlocking), 16, 1, "This tests the broadcast write function of the TestE2 library in blocking mode " & vbNewLine & "using two identical devices connected via a multi-spi (gang programmer), positions 0 and 1.")
        AddTestPlan("TestGangBlockingAuto", New TestPlanFunc(AddressOf Me.TestGangBlockingAuto), 16, 1, "This tests the broadcast write function of the TestE2 library in blocking mode " & vbNewLine & "while in Auto-detect mode using two identical devices connected via a multi-spi (gang programmer), " & vbNewLine & "positions 0 and 1.")
        AddTestPlan("TestGangBlockingPartialFailure", New TestPlanFunc(AddressOf Me.TestGangBlockingPartialFailure), 16, 1, "This tests the broadcast write function of the TestE2 library in blocking mode " & vbNewLine & "when one of the devices specified is not connected. The setup consists of one device " & vbNewLine & "connected via a multi-spi (gang programmer), in position 0.")
        AddTestPlan("TestSpiTransSelect", New TestPlanFunc(AddressOf Me.TestSpiTransSelect), 16, 1, "This tests the TestE2 functions used to get a list of available SPI transports, " & vbNewLine & "and open a session to the device using the transport option strings provided.")
        AddTestPlan("TestE2ApiFileCompatibility", New TestPlanFunc(AddressOf Me.TestE2ApiFileCompatibility), 16, 1, "This tests that files in the old E2Api format can be written to EEPROM using TestE2." & vbNewLine & "Use EEPROM size 8, 16, or 128 for this test.")
        AddTestPlan("TestE2NotOpened", New TestPlanFunc(AddressOf Me.TestE2NotOpened), 16, 1, "This tests that there is no crash, and an appropriate error message if EEPROM " & vbNewLine & "operations are attempted without first called te2Open / te2OpenTrans.")
        ' This plan and the next share TestE2AlternatePios and differ only in the SDA and SCL
        ' numbers they pass.
        AddTestPlan("TestE2AlternatePIOs(standard)", New TestPlanFunc(AddressOf Me.TestE2AlternatePiosStd), 16, 1, "This tests the selecting of alternative PIOs for the EEPROM I2C lines." & vbNewLine & "This should pass for boards that use the standard connections of SDA = PIO 7, SCL = PIO 6, WP = PIO 8 or WP is hardwire enabled.")
        AddTestPlan("TestE2AlternatePIOs(Gemini: SCL=3 and SDA=4)", New TestPlanFunc(AddressOf Me.TestE2AlternatePios3And4), 16, 1, "This tests the selecting of alternative PIOs for the EEPROM I2C lines." & vbNewLine & "This should pass for (Gemini) boards that use the alternate connections of SDA = PIO 4, SCL = PIO 3, WP = PIO 8 or WP is hardwire enabled.")
        AddTestPlan("TestE2SpiUnlock", New TestPlanFunc(AddressOf Me.TestE2SpiUnlock), 16, 1, "This test requires a locked device supporting temporary (not persisting across resets) SPI locking (e.g. Vultan)." & vbNewLine & "This tests the interface for opening TestE2 with a lockable chip." & vbNewLine & "Note: the test requires the user to supply the appropriate SPI-unlock key via the GUI.")
    End Sub

    Overrides Function GetCurrentSpiPorts(ByRef ports As System.Text.StringBuilder, _
                    ByRef trans As System.Text.StringBuilder, ByRef count As UInt16) As Boolean

        ' 0 gives True; a library error code or the -1 for "no transports" both give False.
        If (Me.GetAvailableSpiPorts(ports, trans, count) <> 0) Then
            Return False
        Else
            Return True
        End If

    End Function

    Private Function GetAvailableSpiPorts(ByRef ports As System.Text.StringBuilder, _
                    ByRef trans As System.Text.StringBuilder, ByRef count As UInt16) As Integer

        Dim res As Integer
        Dim portbufsize As UInt16 = 256

        ' The caller's builders are replaced, so callers may pass Nothing, as TestSpiTransSelect
        ' does.
        ports = New System.Text.StringBuilder(portbufsize)
        trans = New System.Text.StringBuilder(portbufsize)

        ' Returns 0 on success, the library's code on error, or -1 when the call succeeds but
        ' lists no transports.
        res = te2GetAvailableSpiPorts(portbufsize, ports, trans, count)

        ' A non-zero result with a non-zero portbufsize is handled as a buffer-size failure. The
        ' value left in portbufsize after the first call becomes the capacity of both builders for
        ' one retry, and a second failure falls through to the error branch.
        If (res <> 0) And (portbufsize <> 0) Then
            Log("Resizing storage for port strings")
            ports.Capacity = portbufsize
            trans.Capacity = portbufsize
            res = te2GetAvailableSpiPorts(portbufsize, ports, trans, count)
        End If

        If (res <> 0) Then
            Log("Error getting transports")
            Return res
        ElseIf count = 0 Then
            Log("No available SPI transports found")
            Return -1
        Else
            ' The port and transport strings are handed on only on this path, which
            ' TestSpiTransSelect relies on before it searches spiTransArray.
            SetSpiStringArrays(ports.ToString, trans.ToString, count)
            Return 0
        End If


    End Function

    Function GetE2DeviceSizes() As ArrayList
        Return e2Devices
    End Function

    Private Function GetTestFilePath(ByVal identifier As String) As String

        ' With e2DeviceSize 16 and identifier "_prog", "te2_16kbit_prog.xpv" is appended to
        ' TestFilesFolder with no separator added.
        Return TestFilesFolder + TE2_FILE_PREFIX + e2DeviceSize.ToString + TE2_FILE_SIZE_UNITS + identifier + TE2_FILE_EXTENSION

    End Function

    Private Function GetE2ApiTestFilePath(ByVal identifier As String) As String

        ' Unlike GetTestFilePath, this adds "/" after the folder and uses the "e2_" prefix, so
        ' size 128 with "_prog" gives TestFilesFolder + "/e2_128kbit_prog.xpv".
        Return TestFilesFolder + "/" + E2_FILE_PREFIX + e2DeviceSize.ToString + TE2_FILE_SIZE_UNITS + identifier + TE2_FILE_EXTENSION

    End Function

    Private Function Init(ByVal devPos As Short) As Integer
        ' Opens position devPos with the key in SPIUnlockKey; every open in the suite goes through
        ' here except TestSpiTransSelect's and the bad-key checks in TestE2SpiUnlock.
        Return initOverrideKey(devPos, SPIUnlockKey)
    End Function

    Private Function initOverrideKey(ByVal devPos As Short, ByRef unlockKey As String) As Integer
        Dim status As Integer
        Dim devtype As Integer

        ' An LPT SPI master is opened as LPT and any other SPI type as USB, with the port number
        ' taken from the master's transport options.
        If GetConn(ConnTarget.MASTER).SpiType() = Transports.SpiTypes.LPT_SPI Then
            devtype = Transports.SpiTypes.LPT_SPI

        Else
            devtype = Transports.SpiTypes.USB_SPI

        End If

        ' A Nothing key takes the unlock call, because in VB a string comparison treats Nothing as
        ' equal to String.Empty; only a real empty string falls back to te2Open. TestE2SpiUnlock
        ' relies on this to send a Nothing key to te2OpenSpiUnlock.
        If unlockKey Is Nothing OrElse unlockKey <> String.Empty Then
            status = te2OpenSpiUnlock(devtype, GetSpiPortNumber(GetConn(ConnTarget.MASTER).spiTransOpts), devPos, unlockKey)
        Else
            status = te2Open(devtype, GetSpiPortNumber(GetConn(ConnTarget.MASTER).spiTransOpts), devPos)
        End If
        Return status

    End Function

    ' Runs a test, logs a message indicating whether a test passed or failed, then updates the test status.
    Private Function RunTE2Test(ByVal result As Integer, ByVal expected As Integer, ByRef Name As String, Optional ByRef Separator As Boolean = False) As Integer
        Dim status As Integer

        ' RunTest decides pass or fail; the steps below only add logging and cleanup.
        status = RunTest(result, expected, Name, Separator)

        ' The last-error text is logged whenever result is non-zero: as "Error" if it was
        ' unexpected and as "Expected error" if it matched. For example, a result of 16 with 16
        ' expected passes and logs the detail. An unexpected 0 logs nothing extra.
        If result <> expected AndAlso result <> 0 Then
            Log(vbTab + "Error = " + Marshal.PtrToStringAnsi(te2GetLastError))
        ElseIf result <> 0 Then
            Log(vbTab + "Expected error, detail = " + Marshal.PtrToStringAnsi(te2GetLastError))
        End If

        If (status <> TEST_PASSED) Then
            ' The session is closed on every failed check, so callers can simply return without
            ' cleanup.
            te2Close()
        End If

        Return status

    End Function

    ''' <summary>
    ''' Makes the same check as RunTE2Test but leaves the session open, so the gang routine can
    ''' still query detected and failed devices after a broadcast step goes wrong.
    ''' </summary>
    Private Function RunTE2TestNoClose(ByVal result As Integer, ByVal expected As Integer, ByRef Name As String, Optional ByRef Separator As Boolean = False) As Integer
        Dim status As Integer

        status = RunTest(result, expected, Name, Separator)

        If (status <> TEST_PASSED) Then
            Log("  te2GetLastError returned: " + Marshal.PtrToStringAnsi(te2GetLastError))
        End If

        Return status

    End Function

    Function TestVersion() As Integer

        Dim status As Integer = TEST_FAILED

        Dim Ver As StringBuilder = New StringBuilder(200)
        te2GetVersion(Ver)
        ' The plan passes on any non-empty text; the version content itself is logged but not
        ' checked.
        If (Ver.Length = 0) Then
            Log("ERROR: te2GetVersion() returned zero length string")
        Else
            Log("Version = " + Ver.ToString)
            status = TEST_PASSED

        End If

        Return status
    End Function

    Function TestHeader() As Integer
        Dim status As Integer = TEST_FAILED
        Dim expected As Integer

        If RunTE2Test(Init(0), 0, "te2Open") <> TEST_PASSED Then
            Return status
        End If

        ' Zeros every location before the header write; the trailing 1 matches the blocking plans,
        ' while TestNonBlocking passes 0 and then waits.
        If RunTE2Test(te2Fill(0, 1), 0, "te2Fill") <> TEST_PASSED Then
            Return status
        End If
        ' This is a key test, because it returns the error
        expected = 0
        ' On any family other than BlueCore, the header write must fail with code 19, and the
        ' verify step below is skipped.
        If (chipFamily <> ChipFamilies.BlueCore) Then
            expected = 19
        End If
        If RunTE2Test(te2WriteBcHeader, expected, "te2WriteBcHeader") <> TEST_PASSED Then
            Return status
        End If

        If (chipFamily = ChipFamilies.BlueCore) Then
            ' "_hdr_00" for the current size holds the expected image of a zeroed device carrying
            ' the header.
            If RunTE2Test(te2Verify(GetTestFilePath("_hdr_00"), 1), 0, "te2Verify") <> TEST_PASSED Then
                Return status
            End If
        End If

        te2Close()
        status = TEST_PASSED

        Return status

    End Function

    Function TestHeaderAllFs() As Integer
        Dim status As Integer = TEST_FAILED

        ' Other families are counted as a failure rather than skipped.
        If chipFamily <> ChipFamilies.BlueCore Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            Return status
        End If

        If RunTE2Test(Init(0), 0, "te2Open") <> TEST_PASSED Then
            Return status
        End If

        ' &HFFFF as the fill value leaves every location with all bits set, so the header must be
        ' written correctly over 0xFF contents; "_hdr_ff" holds the expected image.
        If RunTE2Test(te2Fill(&HFFFF, 1), 0, "te2Fill") <> TEST_PASSED Then
            Return status
        End If
        ' This is a key test, because it returns the error
        If RunTE2Test(te2WriteBcHeader, 0, "te2WriteBcHeader") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(te2Verify(GetTestFilePath("_hdr_ff"), 1), 0, "te2Verify") <> TEST_PASSED Then
            Return status
        End If

        te2Close()
        status = TEST_PASSED

        Return status

    End Function

    Function TestNonBlocking() As Integer

        Dim status As Integer = TEST_FAILED

        If RunTE2Test(Init(0), 0, "te2Open") <> TEST_PASSED Then
            Return status
        End If

        ' Each operation is started with a trailing 0 and must return 0 to show it was accepted;
        ' its real outcome comes from the WaitForCompletion that follows.
        If RunTE2Test(te2Fill(&H1A3, 0), 0, "te2Fill") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(Me.WaitForCompletion, 0, "WaitForCompletion") <> TEST_PASSED Then
            Return status
        End If

        ' Dumps are written to size-named files; nothing in this plan compares them.
        If RunTE2Test(te2Dump(GetTestFilePath("_dump_fill"), 0), 0, "te2Dump") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(Me.WaitForCompletion, 0, "WaitForCompletion") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(te2Program(GetTestFilePath("_prog"), 0), 0, "te2Program") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(Me.WaitForCompletion(), 0, "WaitForCompletion") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(te2Dump(GetTestFilePath("_dump_prog"), 0), 0, "te2Dump") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(Me.WaitForCompletion(), 0, "WaitForCompletion") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(te2Verify(GetTestFilePath("_prog"), 0), 0, "te2Verify - matching") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(Me.WaitForCompletion(), 0, "WaitForCompletion") <> TEST_PASSED Then
            Return status
        End If

        ' The mismatching verify is accepted when it starts, and its failure code 16 appears only
        ' in the result collected by the next wait.
        If RunTE2Test(te2Verify(GetTestFilePath("_prog_alt"), 0), 0, "te2Verify - unmatching") <> TEST_PASSED Then
            Return status
        End If
        ' Should have an error
        If RunTE2Test(Me.WaitForCompletion(), 16, "WaitForCompletion") <> TEST_PASSED Then
            Return status
        End If

        te2Close()
        status = TEST_PASSED
        Return status
    End Function

    Function TestBlocking() As Integer

        Dim status As Integer = TEST_FAILED
        Dim devselect As UInt16
        Dim buswidth As UInt16
        Dim size As UInt16

        If RunTE2Test(Init(0), 0, "te2Open") <> TEST_PASSED Then
            Return status
        End If

        ' Size and addressing info read from the device are logged but not compared with
        ' e2DeviceSize.
        If RunTE2Test(te2GetSize(size), 0, "te2GetSize") <> TEST_PASSED Then
            Return status
        End If
        Log("EEPROM size = " & CStr(size) & " kbits")

        If RunTE2Test(te2GetInfo(devselect, buswidth), 0, "te2GetInfo") <> TEST_PASSED Then
            Return status
        End If
        Log("EEPROM info:")
        ' devselect is shown as hex bits and buswidth as a count of address bytes.
        Log("    Device Select bits = 0x" & Hex(devselect))
        Log("    Byte Addressing = " & CStr(buswidth) & " byte(s)")

        ' Test.TestGang has a binary pattern that tests some of the more problematic
        ' bit rates. TestE2 is better off with a single repeated value, such as 0xFF,
        ' in case there are address problems.
        If RunTE2Test(te2Fill(&HA5, 1), 0, "te2Fill") <> TEST_PASSED Then
            Return status
        End If

        ' Programming "_prog" overwrites the 0xA5 fill, and the matching verify below compares
        ' against the same file.
        If RunTE2Test(te2Program(GetTestFilePath("_prog"), 1), 0, "te2Program") <> TEST_PASSED Then
            Return status
        End If

        ' Because the header is written after programming, the "_prog" file for BlueCore must
        ' already hold the bytes the header write leaves, or the matching verify cannot return 0.
        If chipFamily = ChipFamilies.BlueCore Then
            If RunTE2Test(te2WriteBcHeader(), 0, "te2WriteBcHeader") <> TEST_PASSED Then
                Return status
            End If
        End If

        If RunTE2Test(te2Dump(GetTestFilePath("_dump_prog"), 1), 0, "te2Dump") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(te2Verify(GetTestFilePath("_prog"), 1), 0, "te2Verify - matching") <> TEST_PASSED Then
            Return status
        End If

        ' Should return an error
        If RunTE2Test(te2Verify(GetTestFilePath("_prog_alt"), 1), 16, "te2Verify - unmatching") <> TEST_PASSED Then
            Return status
        End If

        te2Close()
        status = TEST_PASSED

        Return status
    End Function

    Function TestMSpiBlocking() As Integer

        Dim status As Integer = TEST_FAILED
        Dim size As UInt16

        ' Same sequence as TestBlocking without the info query, but opened at multi-SPI position
        ' 1, so a device must be connected there.
        If RunTE2Test(Init(1), 0, "te2Open") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(te2GetSize(size), 0, "te2GetSize") <> TEST_PASSED Then
            Return status
        End If
        Log("EEPROM size = " & CStr(size) & " kbits")

        If RunTE2Test(te2Fill(&HA5, 1), 0, "te2Fill") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(te2Program(GetTestFilePath("_prog"), 1), 0, "te2Program") <> TEST_PASSED Then
            Return status
        End If

        If chipFamily = ChipFamilies.BlueCore Then
            If RunTE2Test(te2WriteBcHeader(), 0, "te2WriteBcHeader") <> TEST_PASSED Then
                Return status
            End If
        End If

        If RunTE2Test(te2Dump(GetTestFilePath("_dump_prog"), 1), 0, "te2Dump") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(te2Verify(GetTestFilePath("_prog"), 1), 0, "te2Verify - matching") <> TEST_PASSED Then
            Return status
        End If

        ' Should return an error
        If RunTE2Test(te2Verify(GetTestFilePath("_prog_alt"), 1), 16, "te2Verify - unmatching") <> TEST_PASSED Then
            Return status
        End If

        te2Close()
        status = TEST_PASSED

        Return status

    End Function

    Function TestGangBlockingAuto() As Integer
        ' Mask 0 leaves device detection to the library; positions 0 and 1 (&H3) must then be the
        ' ones found and written.
        Return TestGangBlockingMain(0, &H3)

    End Function

    Function TestGangBlocking() As Integer
        ' Explicit mask &H3 with both positions connected: every broadcast and every verify must
        ' succeed.
        Return TestGangBlockingMain(&H3, &H3)

    End Function

    Function TestGangBlockingPartialFailure() As Integer
        ' Broadcasts to positions 0 and 1 while only position 0 is expected to work, so each
        ' broadcast must return &H12 and position 1 must fail to verify.
        Return TestGangBlockingMain(&H3, &H1)

    End Function

    Private Function TestGangBlockingMain(ByVal broadcastMask As UInt16, ByVal expectedMask As UInt16) As Integer

        Dim status As Integer = TEST_FAILED
        Dim broadcastStatus As Integer
        Dim broadcastResult As Integer
        Dim expectedVerifyResult As Integer

        Dim partialFailureExpected As Boolean
        Dim expectedPassFail As Integer

        Dim numDev As Integer
        Dim positionsToVerify As UInt16

        ' Both broadcasts run through this one session opened at position 0.
        If RunTE2Test(Init(0), 0, "te2Open") < TEST_PASSED Then
            Return status
        End If

        partialFailureExpected = False
        expectedPassFail = 0

        'If the broadcast mask is 0, that is Auto-detect, so EEPROM
        'should match pio mask.
        'If the broadcast mask is not 0, Auto-detect is off, so EEPROM may or may not match pio mask,
        'so if the mask has not changed. Here, revert to blind write test, with known error condition
        If Not ((broadcastMask = 0) Or (broadcastMask = expectedMask)) Then
            partialFailureExpected = True
            expectedPassFail = &H12
        End If

        ' These are key tests, because they return the error
        broadcastResult = te2FillBroad(0, broadcastMask, 1)
        ' NoClose keeps the session open, so the detected and failed masks can still be read even
        ' when the result was wrong.
        broadcastStatus = RunTE2TestNoClose(broadcastResult, expectedPassFail, "te2FillBroad")

        ' Detection is checked only in auto mode, then any failure on an expected position, then
        ' the broadcast result itself; each branch closes the session because RunTE2TestNoClose
        ' did not.
        If (broadcastMask = 0 AndAlso Not CheckForDetectedDevices(expectedMask)) Then
            te2Close()
            Return status
        ElseIf CheckForFailedDevices(expectedMask) Then
            te2Close()
            Return status
        ElseIf broadcastStatus <> TEST_PASSED Then
            te2Close()
            Return status
        End If

        broadcastResult = te2ProgramBroad(GetTestFilePath("_prog"), broadcastMask, 1)
        broadcastStatus = RunTE2TestNoClose(broadcastResult, expectedPassFail, "te2ProgramBroad")
        If (broadcastMask = 0 AndAlso Not CheckForDetectedDevices(expectedMask)) Then
            te2Close()
            Return status
        ElseIf CheckForFailedDevices(expectedMask) Then
            te2Close()
            Return status
        ElseIf broadcastStatus <> TEST_PASSED Then
            te2Close()
            Return status
        End If

        ' The broadcast session must be closed before positions are reopened one at a time below.
        te2Close()

        'for the noautodetect test, the mask that said which ones to program was different
        'from the mask of the positions that actually passed, so reset the programmed mask
        'to what should have passed
        positionsToVerify = broadcastMask
        ' In auto mode broadcastMask is 0, so the positions to verify come from expectedMask
        ' instead.
        If (broadcastMask = 0) Then
            positionsToVerify = expectedMask
        End If

        ' Don't limit to the number of devices detected by FMSPI because we may be 
        ' using Flash SPI
        ' We just need to count the devices that say they match the broadcastMask 
        numDev = 0
        ' Example: positionsToVerify = 3 and expectedMask = 1. Position 0 must open and verify with 0.
        ' Position 1 must open, but its verify must return -1. numDev ends at 1.
        For position As UInt16 = 0 To MAX_MULTISPI_DEVICES - 1

            ' bit select
            If ((positionsToVerify >> position) And 1) = 1 Then
                'by default assume should pass
                expectedVerifyResult = 0

                'but some of the first ones might not match the mask and should actually
                'fail
                If ((expectedMask >> position) And 1) = 0 Then
                    ' A position that was addressed but is not expected to work must fail
                    ' verification with -1.
                    expectedVerifyResult = -1
                End If

                ' device open
                If RunTE2Test(Init(position), 0, "te2Open") < TEST_PASSED Then
                    ' Every addressed position must still open, even one expected to fail
                    ' verification; on failure RunTE2Test has already closed the session.
                    Return status
                End If

                ' device verify specification: position and -1 because any devices that didn't match the 
                'broadcast or explicit mask should have errored and not programmed. i.e. only expect to verify those that passed.
                If RunTE2Test(te2Verify(GetTestFilePath("_prog"), 1), expectedVerifyResult, "te2Verify (dev " & CStr(position) & ")") <> TEST_PASSED Then

                    'If expectedVerifyResult was zero, it was expected to pass, i.e. was explicitly expected to state the device
                    'is written. Report that those that were omitted from the write did not write properly.
                    If expectedVerifyResult = 0 Then
                        Log(String.Format("Device ({0:X}) in mask failed to verify", position))
                    End If

                    te2Close()
                    Return status
                End If

                ' If the device was supposed to match and the result matches then this device
                ' contributed to the count of the number of devices that matched
                If (expectedVerifyResult = 0) Then
                    ' Only positions expected to be written add to numDev; a position expected to
                    ' fail never does.
                    numDev += 1
                End If

                ' Get the device closed
                te2Close()

            End If
            ' bit select

        Next position

        If partialFailureExpected And numDev > 1 Then
            'there were actually two devices and they got fewer failures than they should have
            Log("Make sure second device is disconnected")
            IncrementFailures()
            Return status
        End If

        status = TEST_PASSED
        Return status
    End Function


    Function TestSpiTransSelect() As Integer

        Dim status As Integer = TEST_FAILED
        Dim open_status As Integer

        ' The returned strings are discarded, but the search below reads spiTransArray, which
        ' depends on this call succeeding with at least one transport.
        If RunTE2Test(GetAvailableSpiPorts(Nothing, Nothing, Nothing), 0, "te2GetAvailableSpiPorts") <> TEST_PASSED Then
            Return status
        End If


        Dim expectedindex As Integer
        Dim success As Boolean
        Dim Size As UInt16

        expectedindex = 0
        success = False
        ' The search looks for an exact match with the master's transport options; if nothing
        ' matches, a failure is counted and no session is opened.
        While ((success = False) And (expectedindex < spiTransArray.Length))
            If spiTransArray(expectedindex).Equals(GetConn(ConnTarget.MASTER).spiTransOpts) Then
                success = True
            Else
                expectedindex += 1
            End If
        End While

        If success = False Then

            Log("Error: Could not find selected SPI transport")
            IncrementFailures()

        Else

            Dim unlockKey As String
            unlockKey = SPIUnlockKey

            ' Unlike initOverrideKey, this treats both Nothing and an empty key as "no key" and
            ' uses plain te2OpenTrans.
            If String.IsNullOrEmpty(unlockKey) Then
                open_status = RunTE2Test(te2OpenTrans(spiTransArray(expectedindex)), 0, "te2OpenTrans")
            Else
                open_status = RunTE2Test(te2OpenSpiUnlockTrans(spiTransArray(expectedindex), unlockKey), 0, "te2OpenSpiUnlockTrans")
            End If

            If open_status <> TEST_PASSED Then
                Return status
            End If

            If RunTE2Test(te2GetSize(Size), 0, "te2GetSize") <> TEST_PASSED Then
                Return status
            End If
            Log("EEPROM size = " & CStr(Size) & " kbits")
            te2Close()

            status = TEST_PASSED

        End If


        Return status
    End Function


    Function TestE2ApiFileCompatibility() As Integer

        Dim status As Integer = TEST_FAILED

        ' This plan programs from an E2Api-format file but dumps and verifies against the
        ' TestE2-format "_prog" and "_prog_alt" files, so both "_prog" files for a size must
        ' describe the same contents.
        If chipFamily = ChipFamilies.uEnergy Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            Return status
        End If

        ' Only 8, 16 and 128 kbit have E2Api files; e2DeviceSize 32, for example, is counted as a
        ' failure before the device is touched.
        If (e2DeviceSize <> 8) And (e2DeviceSize <> 16) And (e2DeviceSize <> 128) Then
            Log("Error: E2Api test files only available for EEPROM sizes 8, 16, and 128 kbit.")
            IncrementFailures()
            Return status
        End If

        If RunTE2Test(Init(0), 0, "te2Open") <> TEST_PASSED Then
            Return status
        End If

        ' The e2api test file includes two separate writes to different pages in memory.
        ' This checks that TestE2 handles the addressing correctly.
        If RunTE2Test(te2Program(GetE2ApiTestFilePath("_prog"), 1), 0, "te2Program") <> TEST_PASSED Then
            Return status
        End If

        If chipFamily = ChipFamilies.BlueCore Then
            If RunTE2Test(te2WriteBcHeader(), 0, "te2WriteBcHeader") <> TEST_PASSED Then
                Return status
            End If
        End If

        If RunTE2Test(te2Dump(GetTestFilePath("_dump_prog"), 1), 0, "te2Dump") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(te2Verify(GetTestFilePath("_prog"), 1), 0, "te2Verify - matching") <> TEST_PASSED Then
            Return status
        End If

        ' Should return an error
        If RunTE2Test(te2Verify(GetTestFilePath("_prog_alt"), 1), 16, "te2Verify - unmatching") <> TEST_PASSED Then
            Return status
        End If

        te2Close()
        status = TEST_PASSED

        Return status
    End Function

    Function TestE2NotOpened() As Integer

        Dim status As Integer = TEST_FAILED

        ' Do not call te2Open, and expect an error of TE2_RES_NOTOPEN / -1
        If RunTE2Test(te2Fill(&H0, 1), -1, "te2Fill") <> TEST_PASSED Then
            Return status
        End If

        status = TEST_PASSED

        Return status
    End Function

    Private Function WaitForCompletion() As Integer
        ' Sleeps before every te2IsBusy poll, so even an operation that has already finished costs
        ' one 100 ms interval; there is no timeout, so a stuck operation keeps the loop waiting.
        Const POLLING_TIME_IN_MS As Integer = 100

        ' Do not expect a timeout.
        ' te2IsBusy will block if unit completes before timeout
        Do
            Threading.Thread.Sleep(POLLING_TIME_IN_MS)
        Loop While te2IsBusy() <> 0

        ' The caller receives whatever te2GetResult reports once te2IsBusy returns 0.
        Return te2GetResult()

    End Function

    Private Function CheckForDetectedDevices(ByVal expectedDevices As UInt16) As Boolean

        Dim status As Integer
        Dim devicesDetected As UInt16 = 0

        ' The result is True only if the query succeeds and its mask equals expectedDevices
        ' exactly. For example, detected 0x0001 against expected 0x0003 logs both masks, counts a
        ' failure and returns False.
        status = RunTE2TestNoClose(te2GetDetectedDevices(devicesDetected), 0, "te2GetDetectedDevices")
        If status <> TEST_PASSED Then
            Return False
        End If

        Log(String.Format("Detected devices = 0x{0:X4}", devicesDetected))

        If devicesDetected <> expectedDevices Then
            Log(String.Format("Detected devices (0x{0:X4}) does not match the devices physically connected (0x{1:X4})", devicesDetected, expectedDevices))
            IncrementFailures()
            Return False

        End If

        Return True

    End Function

    Private Function CheckForFailedDevices(ByVal expectedDevices As UInt16) As Boolean

        Dim status As Integer
        Dim failedDevices As UInt16 = 0

        ' A failed query returns True, which makes the caller stop just as a device failure would.
        status = RunTE2TestNoClose(te2GetFailedDevices(failedDevices), 0, "te2GetFailedDevices")
        If status <> TEST_PASSED Then
            Return True
        End If

        Log(String.Format("Failed devices = 0x{0:X4}", failedDevices))

        ' Checks the 16 bits of failedDevices And expectedDevices one by one and returns True at
        ' the first set bit. For example, failed 0x0002 and expected 0x0001 share no bit, so the
        ' failure at position 1 in the partial-failure plan does not stop it.
        For idx As UInt16 = 0 To MAX_MULTISPI_DEVICES - 1
            ' bit select
            If (((failedDevices And expectedDevices) >> idx) And 1) = 1 Then
                ' expected failure occurred on one of the devices
                Return True
            End If
        Next

        Return False

    End Function

    Private Function RunTE2PiosTest(ByVal result As Integer, ByVal expectsucc As Boolean, ByRef Name As String, Optional ByRef Separator As Boolean = False) As Integer
        Dim status As Integer

        ' When success is expected, the result must be 0. Otherwise a failure passes only as 10 or
        ' 11: a result of 11 is compared with 11 and passes, while a result of 0 is compared with
        ' 10 and fails.
        If expectsucc Then
            status = RunTest(result, 0, Name, Separator)
        Else
            If (result <> 11) Then
                status = RunTest(result, 10, Name, Separator)
            Else
                status = RunTest(result, 11, Name, Separator)
            End If

        End If

        If status <> TEST_PASSED Then
            Log("  te2GetLastError returned: " + Marshal.PtrToStringAnsi(te2GetLastError))
            ' Like RunTE2Test, the session is closed on any failed check.
            te2Close()
        End If


        Return status

    End Function

    Private Function TestE2AlternatePiosSingle(ByVal aPioSda As Byte, ByVal aPioScl As Byte, ByVal aPioWp As Byte, ByVal expectsucc As Boolean) As Integer

        Dim status As Integer = TEST_FAILED
        Dim Size As UInt16

        If chipFamily = ChipFamilies.uEnergy Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            Return status
        End If

        ' Each call opens and closes its own session at position 0, so PIO settings never carry
        ' over between runs.
        If RunTE2Test(Init(0), 0, "te2Open") <> TEST_PASSED Then
            Return status
        End If

        ' te2SetI2cPios itself must return 0 even for a mapping whose later operations are
        ' expected to fail.
        If RunTE2Test(te2SetI2cPios(aPioSda, aPioScl, aPioWp), 0, "te2SetI2cPios") <> TEST_PASSED Then
            Return status
        End If

        ' Size, program and verify must all succeed when expectsucc is True, or all fail with 10
        ' or 11 when it is False.
        If RunTE2PiosTest(te2GetSize(Size), expectsucc, "te2GetSize") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2PiosTest(te2Program(GetTestFilePath("_prog"), 1), expectsucc, "te2Program") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2PiosTest(te2Verify(GetTestFilePath("_prog"), 1), expectsucc, "te2Verify - matching") <> TEST_PASSED Then
            Return status
        End If

        te2Close()
        status = TEST_PASSED

        Return status
    End Function

    Public Function TestE2AlternatePios(ByVal aPioSda As Byte, ByVal aPioScl As Byte, ByVal aPioWp As Byte) As Integer

        Dim status As Integer = TEST_FAILED

        'run the function multiple times with individual PIOs
        'then finally run with the configured PIOs.
        If chipFamily = ChipFamilies.uEnergy Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            Return status
        End If

        ' The first run passes &HFF for all three PIOs and must succeed.
        If TestE2AlternatePiosSingle(&HFF, &HFF, &HFF, True) <> TEST_PASSED Then
            Return status
        End If

        ' The given SDA and SCL numbers are swapped, aPioScl as SDA and aPioSda as SCL, with WP
        ' &HFF; every operation must fail.
        If TestE2AlternatePiosSingle(aPioScl, aPioSda, &HFF, False) <> TEST_PASSED Then
            Return status
        End If

        ' The final run uses the given mapping and must succeed; the plan stops at the first run
        ' that fails.
        If TestE2AlternatePiosSingle(aPioSda, aPioScl, aPioWp, True) <> TEST_PASSED Then
            Return status
        End If

        status = TEST_PASSED

        Return status
    End Function

    Public Function TestE2AlternatePiosStd() As Integer
        ' SDA 7, SCL 6, WP 8.
        Return TestE2AlternatePios(7, 6, 8)
    End Function

    Public Function TestE2AlternatePios3And4() As Integer
        ' SDA 4, SCL 3, WP 8.
        Return TestE2AlternatePios(4, 3, 8)
    End Function


    Public Overrides ReadOnly Property SupportsSPIUnlocking() As Boolean
        Get
            ' Returns True for every instance; Init passes SPIUnlockKey to te2OpenSpiUnlock
            ' whenever that key is non-empty.
            Return True
        End Get
    End Property


    ' This test requires a locked device supporting temporary (not persisting across resets) SPI locking on POWER_ON,
    '   such as Vultan.
    '   The test requires the user to supply the appropriate SPI-unlock key via the GUI. 
    Public Function TestE2SpiUnlock() As Integer

        Dim status As Integer = TEST_FAILED
        ' Position -1 is passed as devPos for every open in this plan.
        Dim device As Short = -1

        ' Wrong key should fail
        If RunTE2Test(initOverrideKey(device, Nothing), -1, "te2OpenSpiUnlock") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(initOverrideKey(device, INVALID_FORMAT_UNLOCK_KEY), -1, "te2OpenSpiUnlock") <> TEST_PASSED Then
            Return status
        End If

        If RunTE2Test(initOverrideKey(device, WRONG_UNLOCK_KEY), -1, "te2OpenSpiUnlock") <> TEST_PASSED Then
            Return status
        End If

        ' Correct key should succeed on the first unlock 
        If (RunTE2Test(Init(device), 0, "te2OpenSpiUnlock") <> TEST_PASSED) Then
            Return status
        End If
        te2Close()

        ' Correct key should succeed on a second unlock
        If (RunTE2Test(Init(device), 0, "te2OpenSpiUnlock") <> TEST_PASSED) Then
            Return status
        End If
        te2Close()

        status = TEST_PASSED
        Return status
    End Function

End Class
