' Partial test-engine class holding operator-run hardware test plans plus the small types that
' describe a test target. Each public wrapper opens a connection to the master target, runs a
' private plan that issues device commands through RunTest or RunTestBccmd, and then closes the
' connection. Plans log with Log, count failures with IncrementFailures and return PASSED or
' FAILED. The BLE plan drives both master and slave; the PIO and SPI-unlock plans also block on
' message boxes or an external tool. The nested types hold per-target handle, chip type and
' address, which the plans read through master and slave.
Imports System.Diagnostics.Debug
Imports System.Threading

Partial Friend Class Test_TestEngine
	Inherits Test

#Region " Bluetooth Low Energy "

    ''' <summary>
    ''' Perfoms the test plan for Bluetooth Low Energy using Radio_Test (BLE)
    ''' </summary>
    ''' <returns>PASSED if successful</returns>
    ''' <remarks></remarks>
    Private Function TestPlanBLE() As Integer
        'Set out success flag.
        Dim success As Integer = FAILED
        ' Filled through the hqGetBleRxPktCount argument; reset to 0 below so that a report which
        ' never writes it leaves a count that fails the 1500 threshold.
        Dim rxPkts As UShort

        'Test the Radio_Test (BLE) cmd
        If Not Me.RunTestBccmd(master.Handle, radiotestBle(master.Handle, 2, 1, 37, 0), SUPPRESS_OK, "radiotestBle") = PASSED Then Exit Function
        ' The call above started the master; the slave is started next, so the slave's one-second
        ' window opens while the master is already sending.
        Me.Log("Transmitting from Master")
        If Not Me.RunTestBccmd(slave.Handle, radiotestBle(slave.Handle, 1, 1, 0, 0), SUPPRESS_OK, "radiotestBle") = PASSED Then Exit Function
        Me.Log("Slave receiving for " & 1000.ToString() & "ms")
        System.Threading.Thread.Sleep(1000)
        ' Issued only after the fixed one-second sleep, so the packet count covers about that
        ' window; a longer sleep would raise the count the threshold sees.
        If Not Me.RunTestBccmd(slave.Handle, radiotestBle(slave.Handle, 0, 0, 0, 0), SUPPRESS_OK, "radiotestBle") = PASSED Then Exit Function

        'Get Packet count
        rxPkts = 0

        ' The final False argument and the SUPPRESS_OK flag match the other non-bccmd calls in
        ' this file; a failed report ends the plan before the master is stopped.
        If Not Me.RunTest(hqGetBleRxPktCount(slave.Handle, 1000, rxPkts), SUPPRESS_OK, "hqGetBleRxPktCount", False) = PASSED Then
            Me.Log("Failed to receive packet count report")
            Exit Function
        End If

        Me.Log("BLE packet count = " + rxPkts.ToString())

        ' The master is stopped before the threshold check, so it stops on both the pass and the
        ' fail outcome.
        If Not Me.RunTestBccmd(master.Handle, radiotestBle(master.Handle, 0, 0, 0, 0), SUPPRESS_OK, "radiotestBle") = PASSED Then Exit Function

        ' One second of receiving must give at least 1500 packets; for example, 1499 logs the
        ' error, adds a failure and leaves success at FAILED, while 1500 passes.
        If rxPkts < 1500 Then
            Me.Log("ERROR: Packets received are less than the minimum expected packets (1500)")
            Me.IncrementFailures()
        Else
            success = PASSED
        End If

        Return success
    End Function

#End Region 'Bluetooth Low Energy

#Region " Cap Sense Calibration "

    ''' <summary>
    ''' Opens the master connection, runs the calibration plan, then always attempts the close; a
    ''' failed close turns even a passed plan into FAILED.
    ''' </summary>
    Function TestPlanCapSenseCalibrateWrapper() As Integer
        If Not Me.RunTest(NewConnection(master), SUPPRESS_OK, "initTestEngine", False) = PASSED Then Exit Function
        Me.Log(STR_SEPARATOR)

        TestPlanCapSenseCalibrateWrapper = TestPlanCapSenseCalibrate()
        If Me.RunTest(CloseConnection(master), SUPPRESS_OK, "closeTestEngine", False) <> PASSED Then TestPlanCapSenseCalibrateWrapper = FAILED
    End Function

    ''' <summary>
    ''' Assigning FAILED to the function name first makes every Exit Function below return FAILED;
    ''' only the last line sets PASSED.
    ''' </summary>
    Private Function TestPlanCapSenseCalibrate() As Integer
        'Set out success flag
        TestPlanCapSenseCalibrate = FAILED
        'Variables for result retrieval
        Dim mapping(6) As UShort
        ' Set by psRead to the number of entries it actually read back.
        Dim readLength As UShort
        Dim i As UShort

        ' Only mapping(0) is written to the PS key, since psWriteVerify is given a length of 1;
        ' the rest of the array is reused below for the read-back.
        mapping(0) = 63
        'Set the PSKEY to have charger trims activated.
        'Result PSKEY's value must match the input value exactly
        If Not Me.RunTest(psWriteVerify(master.Handle, PSKEY_CAP_SENSE_CALIBRATE, PS_STORES_I, 1, mapping), SUPPRESS_OK, "psWriteVerify", False) = PASSED Then Exit Function

        ' Force reset to allow calibration to run (current build only calibrates on PS change or reset/power-up)
        If Not Me.RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), SUPPRESS_OK, "bccmdSetWarmReset") = PASSED Then Exit Function

        ' Intial BLuecore test program only runs CapSense calibrate once; it should store calibration data in PS
        If Not Me.RunTest(psRead(master.Handle, PSKEY_CAP_SENSE_PRELOAD, PS_STORES_IFR, 6, mapping, readLength), SUPPRESS_OK, "psRead", False) = PASSED Then Exit Function
        ' The read must give exactly six entries; for example, a read of 5 logs "5 entries but it
        ' should have been 6", adds a failure and stops.
        If Not readLength = 6 Then
            Me.Log("The readback of PSKEY calibration data was " & readLength & " entries but it should have been " & 6 & " entries.")
            Me.IncrementFailures()
            Exit Function ' Malformed PSKEY data
        End If

        ' Each of the six pads must have a nonzero value; the first zero adds a failure and stops
        ' the loop, so later pads are not logged.
        For i = 0 To 5
            Me.Log("The calibration value for pad " & i & " is " & CStr(mapping(i)) & " (0x" & Hex(mapping(i)) & ")")
            If mapping(i) = 0 Then
                Me.Log("This calibration value should not be zero; maybe the pad is not connected?")
                Me.IncrementFailures()
                Exit Function
            End If
        Next i

        TestPlanCapSenseCalibrate = PASSED
    End Function

#End Region

#Region " Cap Sense Read "

    ''' <summary>
    ''' Same open, run and close sequence as the calibration wrapper, with a failed close forcing
    ''' FAILED.
    ''' </summary>
    Function TestPlanCapSenseReadWrapper() As Integer
        If Not Me.RunTest(NewConnection(master), SUPPRESS_OK, "initTestEngine", False) = PASSED Then Exit Function
        Me.Log(STR_SEPARATOR)

        TestPlanCapSenseReadWrapper = TestPlanCapSenseRead()
        If Me.RunTest(CloseConnection(master), SUPPRESS_OK, "closeTestEngine", False) <> PASSED Then TestPlanCapSenseReadWrapper = FAILED
    End Function

    ''' <summary>
    ''' The values read here are only logged, never checked, so the plan passes whenever the read
    ''' command succeeds.
    ''' </summary>
    Private Function TestPlanCapSenseRead() As Integer
        'Set out success flag
        TestPlanCapSenseRead = FAILED
        'Variables for result retrieval
        Dim readbackVals(6) As UShort
        Dim j As UShort

        ' bccmdCapSenseRead fills readbackVals in place; only indices 0 to 5 of the seven-element
        ' array are logged.
        If Not Me.RunTestBccmd(master.Handle, bccmdCapSenseRead(master.Handle, 63, readbackVals), SUPPRESS_OK, "bccmdCapSenseRead") = PASSED Then Exit Function

        For j = 0 To 5
            Me.Log("The value of pad " & j & " is " & CStr(readbackVals(j)) & " (0x" & Hex(readbackVals(j)) & ")")
        Next j
        TestPlanCapSenseRead = PASSED
    End Function

#End Region

#Region " Charger Trims "

    ''' <summary>
    ''' Same open, run and close sequence; a failed close forces FAILED.
    ''' </summary>
    Function TestPlanReadChargerTrimsWrapper() As Integer
        If Not Me.RunTest(NewConnection(master), SUPPRESS_OK, "initTestEngine", False) = PASSED Then Exit Function
        Me.Log(STR_SEPARATOR)

        TestPlanReadChargerTrimsWrapper = TestPlanReadChargerTrims()
        If Me.RunTest(CloseConnection(master), SUPPRESS_OK, "closeTestEngine", False) <> PASSED Then TestPlanReadChargerTrimsWrapper = FAILED
    End Function

    ''' <summary>
    ''' Reads all charger trim values in one command and logs them; the plan passes as long as the
    ''' command succeeds.
    ''' </summary>
    Private Function TestPlanReadChargerTrims() As Integer
        TestPlanReadChargerTrims = FAILED
        Dim chgRefTrim, hVrefTrim, hystTrim, rTrim, iTrim, iExtTrim, iTermTrim, vFastTrim As UShort

        ' The argument order differs from the declaration order: hystTrim is passed last, after
        ' vFastTrim, so each variable holds the value in its own position.
        If Not Me.RunTestBccmd(master.Handle, bccmdGetChargerTrims(master.Handle, chgRefTrim, hVrefTrim, rTrim, iTrim, iExtTrim, iTermTrim, vFastTrim, hystTrim), SUPPRESS_OK, "bccmdGetChargerTrims") = PASSED Then Exit Function

        Me.Log("chgRefTrim = " & CStr(chgRefTrim))
        Me.Log("hVrefTrim = " & CStr(hVrefTrim))
        Me.Log("rTrim = " & CStr(rTrim))
        Me.Log("iTrim = " & CStr(iTrim))
        Me.Log("iExtTrim = " & CStr(iExtTrim))
        Me.Log("iTermTrim = " & CStr(iTermTrim))
        Me.Log("vFastTrim = " & CStr(vFastTrim))
        Me.Log("hystTrim = " & CStr(hystTrim))

        TestPlanReadChargerTrims = PASSED
    End Function

#End Region

#Region " PIO32 "

    ''' <summary>
    ''' Same open, run and close sequence; a failed close forces FAILED.
    ''' </summary>
    Public Function TestPlanBccmdPio32Wrapper() As Integer
        If Not Me.RunTest(NewConnection(master), SUPPRESS_OK, "initTestEngine", False) = PASSED Then Exit Function
        Me.Log(STR_SEPARATOR)

        TestPlanBccmdPio32Wrapper = TestPlanBccmdPio32()
        If Me.RunTest(CloseConnection(master), SUPPRESS_OK, "closeTestEngine", False) <> PASSED Then TestPlanBccmdPio32Wrapper = FAILED
    End Function

    ''' <summary>
    ''' Interactive plan: each case sets PIO directions and values, reads them back through
    ''' BccmdSetAndGetPio32 and shows a message box that waits for the operator.
    ''' </summary>
    Private Function TestPlanBccmdPio32() As Integer
        ' PioMask32: specifies which PIO to set
        ' Direction32: specifies the direction of pio to be set (1 means Output, 0 means Input.)
        ' PioValue32: specifies the pio value to be set.
        Dim PioMask32 As UInteger
        Dim Direction32 As UInteger
        Dim PioValue32 As UInteger
        Dim MappableMask32 As UInteger
        Dim ErrPioMask As UInteger
        Dim info As String

        ' Only BC7MM is supported; PioMask32 covers bits 0 to 28 (29 PIOs) and MappableMask32
        ' covers bits 16 to 28, and any other chip type adds a failure and stops.
        If master.ChipType = BCTypes.BC7MM Then
            MappableMask32 = &H1FFF0000UI
            PioMask32 = &H1FFFFFFFUI
        Else
            ' Test plan not designed for this chip type - check which PIOs are mappable & update test plan
            Me.Log("Test plan not implemented for this chip type - check which PIOs are mappable and update the test plan")
            Me.IncrementFailures()
            Exit Function
        End If

        ' Maps the mappable range before any set; on failure the returned error mask is logged in
        ' hex so the failing lines can be seen.
        If Not Me.RunTestBccmd(master.Handle, bccmdMapPio32(master.Handle, MappableMask32, UInteger.MaxValue, ErrPioMask), SUPPRESS_OK, "bccmdMapPio32Pins") = PASSED Then
            Me.Log("ErrLines = 0x" & Hex(ErrPioMask))
            Exit Function
        End If

        ' TESTING of whether we can set PIOs to specific value and direction and Get the same value and direction.
        '=========================================================================================================
        ' Case one - Setting all PIOs as outputs and setting their pattern.
        '------------------------------------------------------------------

        Direction32 = &H1FFFFFFFUI
        ' Every even PIO is set, so neighbouring outputs alternate between 1 and 0.
        PioValue32 = &H15555555UI

        Me.Log("CASE 1: Set all PIOs as output with value 0x" & Hex(PioValue32))
        ' Case 1 makes all 29 PIOs outputs; the read-back direction must equal &H1FFFFFFF exactly.
        If Not BccmdSetAndGetPio32(PioMask32, Direction32, PioValue32) = PASSED Then Exit Function

        info = "If test LEDs are pesent, then observe the LEDs pattern on the board. PIOs 0-28 act as output displaying (1) and (0) alternately." & vbCrLf & "Click OK to continue."
        ' MsgBox blocks until the operator clicks OK, so the plan cannot run unattended.
        MsgBox(info, MsgBoxStyle.OkOnly, "CASE 1: All PIOs as Outputs")

        ' Case two - Setting all PIOs as inputs.
        ' -------------------------------------------------------------

        Me.Log("CASE 2: Set all PIOs as input")
        ' These two assignments match the literal zeros passed in the case 2 call below.
        Direction32 = 0
        PioValue32 = 0

        info = "PIOs 0-28 are set as input. In order to test a specific input, connect the appropriate PIO to an external source." & vbCrLf & "Click OK to continue."
        MsgBox(info, MsgBoxStyle.OkOnly, "CASE 2: All PIOs as Inputs")

        ' With direction 0 every value bit is masked out of the comparison, so case 2 checks only
        ' that every PIO reads back as an input.
        If Not BccmdSetAndGetPio32(PioMask32, 0, 0) = PASSED Then Exit Function

        ' Case three - Setting some PIOs as inputs and some as outputs.
        ' -------------------------------------------------------------

        Me.Log("CASE 3: Set some PIOs as input and some as output")
        ' Clearing the low nibble of the direction makes PIOs 0 to 3 inputs; the value is the case
        ' 1 pattern with the same nibble cleared.
        Direction32 = &H1FFFFFF0UI
        PioValue32 = &H15555550UI

        info = "PIOs 0-3 are set as input. In order to test a specific input, connect the appropriate PIO to an external source." & vbCrLf & "Click OK to continue."
        MsgBox(info, MsgBoxStyle.OkOnly, "CASE 3: Some PIOs as Inputs and Some as Outputs")

        If Not BccmdSetAndGetPio32(PioMask32, Direction32, PioValue32) = PASSED Then Exit Function

        info = "If test LEDs are pesent, then observe the LEDs pattern on the board. PIOs 4-28 act as output with LEDs displaying (1) and (0) alternately." & vbCrLf & "Click OK to continue."
        MsgBox(info, MsgBoxStyle.OkOnly, "CASE 3: Some PIOs as Inputs and Some as Outputs")

        Return PASSED
    End Function

    ''' <summary>
    ''' Sets the PIOs, reads direction and level back, and passes only if both match what was set.
    ''' </summary>
    Private Function BccmdSetAndGetPio32(ByVal PioMask32 As UInteger, ByVal Direction32 As UInteger, ByVal PioValue32 As UInteger) As Integer
        Dim Direction As UInteger
        Dim ErrorLine As UInteger
        Dim response As UInteger

        ' On failure the error line mask returned by the set command is logged in hex.
        If Not Me.RunTestBccmd(master.Handle, bccmdSetPio32(master.Handle, PioMask32, Direction32, PioValue32, ErrorLine), SUPPRESS_OK, "bccmdSetPio32") = PASSED Then
            Me.Log("ErrLines = 0x" & Hex(ErrorLine))
            Exit Function
        End If

        ' Direction and response are filled by the read; the read covers all 32 bits, not only the
        ' bits in PioMask32.
        If Not Me.RunTestBccmd(master.Handle, bccmdGetPio32(master.Handle, Direction, response), SUPPRESS_OK, "bccmdGetPio32") = PASSED Then Exit Function

        ' Check if the value set = value got, direction set = direction got
        ' -------------------------------------------------------------

        Me.Log("Value = 0x" & Hex(response))
        ' Logged before the checks, so the read-back values appear in the log even when a check
        ' fails.
        Me.Log("Direction = 0x" & Hex(Direction))

        ' The whole 32-bit word must match, so bits 29 to 31 must also read back as they were set.
        If Not Direction = Direction32 Then
            Me.Log("Error: Received PIO direction (0x" & Hex(Direction) & ") does not match the set direction (" & Hex(Direction32) & ".)")
            Me.IncrementFailures()
            Exit Function
        End If

        ' Only output bits are compared because input levels depend on outside connections; in
        ' case 3, bits 0 to 3 are masked out of both sides.
        If Not (response And Direction) = (PioValue32 And Direction32) Then
            Me.Log("Error: Received Pio Value does not match the set value.")
            Me.IncrementFailures()
            Exit Function
        End If
        Return PASSED
    End Function

#End Region

#Region " SpiLock "
    ''' <summary>
    ''' Unlike the other wrappers, a failed close exits with the plan's result already assigned, so
    ''' the close does not change the returned value.
    ''' </summary>
    Public Function TestPlanSpiLockWrapper() As Integer
        If Not Me.RunTest(NewConnection(master), SUPPRESS_OK, "initTestEngine", False) = PASSED Then Exit Function

        Me.Log(STR_SEPARATOR)

        TestPlanSpiLockWrapper = TestPlanSpiLock()
        If Me.RunTest(CloseConnection(master), SUPPRESS_OK, "closeTestEngine", False) <> PASSED Then Exit Function
    End Function

    Private Function TestPlanSpiLock() As Integer
        ' FAILED is set first so each early Exit Function reports failure.
        TestPlanSpiLock = FAILED

        ' Four 32-bit words are passed as one customer key to both the set command and the unlock
        ' file.
        Dim customerKey(3) As UInteger
        customerKey(0) = &H12345678UI
        customerKey(1) = &H9ABCDEF0UI
        customerKey(2) = &HFEDCBA9UI
        customerKey(3) = &H87654321UI

        ' The chip must begin unlocked with no key; the plan then sets the key, checks,
        ' warm-resets, locks and checks again, each step needing the one before it.
        If Not CheckSpiLockStatus(SPI_UNLOCKED_KEY_UNSET) = PASSED Then Exit Function

        Me.Log("Spi lock status is unlocked and customer key is unset")

        If Not Me.RunTestBccmd(master.Handle, bccmdSetSpiLockCustomerKey(master.Handle, customerKey), SUPPRESS_OK, "bccmdSetSpiLockCustomerKey") = PASSED Then Exit Function
        If Not CheckSpiLockStatus(SPI_UNLOCKED_KEY_SET) = PASSED Then Exit Function

        Me.Log("Spi lock status is unlocked and customer key is set")

        ' The warm reset comes between setting the key and starting the lock, and the lock status
        ' is read only after the lock command.
        If Not Me.RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), SUPPRESS_OK, "bccmdSetWarmReset") = PASSED Then Exit Function

        If Not Me.RunTestBccmd(master.Handle, bccmdSpiLockInitiateLock(master.Handle), SUPPRESS_OK, "bccmdSpiLockInitiateLock") = PASSED Then Exit Function

        If Not CheckSpiLockStatus(SPI_LOCKED_KEY_SET) = PASSED Then Exit Function

        Me.Log("Spi lock status is locked and customer key is set")

        ' unlock the chip if it is possible
        If GetConn(master.Role).connType = 16 Then
            ' warm reset so that host links cleared by PS reset
            If Not Me.RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 0, "bccmdSetWarmReset") = PASSED Then Exit Function

            ' When the connection type is 16, the chip is unlocked by an external tool that reads
            ' the key from a text file.
            Dim writer As System.IO.StreamWriter
            Dim keyFilePath As String = Application.StartupPath & "\custKey.txt"
            ' CreateText replaces any existing file; each key word is written as eight lowercase
            ' hex digits with no separator, for example 0xABC becomes "00000abc", so the file
            ' holds 32 characters.
            writer = System.IO.File.CreateText(keyFilePath)
            ' Loop index over the four key words.
            Dim ctr As Integer
            For ctr = 0 To customerKey.Length - 1
                writer.Write(String.Format("{0:x8}", customerKey(ctr)))
            Next ctr
            ' Closing before the tool starts makes sure the text is written to the file the tool
            ' reads.
            writer.Close()

            ' The tool must be beside the application; if it is missing, a failure is added before
            ' it is started.
            Dim piProc As New System.Diagnostics.Process
            piProc.StartInfo.FileName = Application.StartupPath & "\spiunlock.exe"

            If Not IO.File.Exists(piProc.StartInfo.FileName) Then
                Me.Log("Can't find spiunlock.exe in " + Application.StartupPath)
                Me.IncrementFailures()
                Exit Function
            End If

            ' The USB prefix is added only for a USB SPI link; otherwise the arguments start empty
            ' and become "unlock custKey.txt".
            If GetConn(master.Role).SpiType = Transports.SpiTypes.USB_SPI Then
                piProc.StartInfo.Arguments = "-usb 0 "
            End If

            ' custKey.txt is passed without a path and is written under the startup path, so the
            ' tool starts in that folder whatever the current directory is.
            piProc.StartInfo.WorkingDirectory = Application.StartupPath
            ' Appends to any prefix set above, so the prefix must be set before this line.
            piProc.StartInfo.Arguments = piProc.StartInfo.Arguments & "unlock custKey.txt"
            piProc.Start()

            ' Polls until the tool exits while pumping UI messages so the window stays responsive;
            ' ExitCode is only valid after exit.
            While piProc.HasExited = False
                Application.DoEvents()
            End While

            ' The key file is removed once the tool has finished, before its exit code is checked.
            IO.File.Delete(keyFilePath)

            ' Any nonzero exit code counts as a failed unlock.
            If piProc.ExitCode <> 0 Then
                Me.Log("Spiunlock exited with failure")
                Me.IncrementFailures()
                Exit Function
            End If

            ' Soft reset the chip.
            If Not Me.RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), SUPPRESS_OK, "bccmdSetWarmReset") = PASSED Then
                ' A failed reset after unlocking is logged as a failed unlock.
                Me.Log("Failed to unlock the SPI.")
                Exit Function
            End If

            ' After a successful unlock the chip must be unlocked with the key still set.
            If Not CheckSpiLockStatus(SPI_UNLOCKED_KEY_SET) = PASSED Then Exit Function

            Me.Log("Spi lock status is unlocked and customer key is set")

        ElseIf Not Me.RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), SUPPRESS_OK, "bccmdSetWarmReset") = PASSED Then
            Exit Function
        ElseIf Not CheckSpiLockStatus(SPI_LOCKED_KEY_SET) = PASSED Then
            Exit Function
        End If
        Return PASSED
    End Function

    ''' <summary>
    ''' Reads the lock status and compares it with expStatus; a mismatch logs both numbers and adds
    ''' a failure.
    ''' </summary>
    Private Function CheckSpiLockStatus(ByVal expStatus As UShort) As Integer
        CheckSpiLockStatus = FAILED
        Dim status As UShort

        If Not Me.RunTestBccmd(master.Handle, bccmdGetSpiLockStatus(master.Handle, status), SUPPRESS_OK, "bccmdGetSpiLockStatus") = PASSED Then Exit Function

        If Not expStatus = status Then
            Me.Log("Spi lock status <" & status & "> didn't match expected status <" & expStatus & ">")
            Me.IncrementFailures()
            Exit Function
        End If
        Return PASSED
    End Function

    ''' <summary>
    ''' Performs the 'spiunlock' test plan - which unlocks the chip.
    ''' </summary>
    ''' <returns>Pass/Fail status</returns>
    ''' <remarks></remarks>
    Public Function TestPlanSpiUnlock() As Integer
        ' FAILED is set first so each early Exit Function reports failure.
        TestPlanSpiUnlock = FAILED

        ' Connects with an empty, a null, a badly formatted and a wrong key in turn, then with the
        ' normal connection; each call must return PASSED through RunTest, and the labels name the
        ' case each one covers.
        If Not Me.RunTest(Me.NewConnectionOverrideKey(master, ""), 0, "initTestEngine (check locked)", False) = PASSED Then Exit Function
        If Not Me.RunTest(Me.NewConnectionOverrideKey(master, Nothing), 0, "initTestEngineSpiUnlock (null unlock key)", False) = PASSED Then Exit Function
        If Not Me.RunTest(Me.NewConnectionOverrideKey(master, INVALID_FORMAT_UNLOCK_KEY), 0, "initTestEngineSpiUnlock (invalid format unlock key)", False) = PASSED Then Exit Function
        If Not Me.RunTest(Me.NewConnectionOverrideKey(master, WRONG_UNLOCK_KEY), 0, "initTestEngineSpiUnlock (incorrect unlock key)", False) = PASSED Then Exit Function
        If Not Me.RunTest(NewConnection(master), SUPPRESS_OK, "initTestEngineSpiUnlock (correct unlock key)", False) = PASSED Then Exit Function

        ' warm reset so that host links cleared by PS reset
        If Not Me.RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), SUPPRESS_OK, "bccmdSetWarmReset") = PASSED Then Exit Function

        ' reset dongle
        If Not Me.RunTestBccmd(master.Handle, bccmdSetColdReset(master.Handle, TEST_WARM_RESET_TIMEOUT), SUPPRESS_OK, "bccmdSetColdReset") = PASSED Then Exit Function

        ' After the warm and cold resets the connection is closed and reopened without a key
        ' override; the label marks this as the unlocked-chip case.
        If Not Me.RunTest(CloseConnection(master), SUPPRESS_OK, "closeTestEngine", False) = PASSED Then Exit Function
        If Not Me.RunTest(NewConnection(master), 0, "initTestEngineSpiUnlock (unlocked chip)", False) = PASSED Then Exit Function

        Me.Log(STR_SEPARATOR)

        Return PASSED
    End Function

    ''' <summary>
    ''' Performs the 'spiunlock' test against an Atlas missing the BlueLab SPI patch.
    ''' </summary>
    ''' <returns>Pass/Fail status</returns>
    ''' <remarks>We expect the SPI to be 'lockable', but not find that we can connect
    ''' to it to check the status - we cannot obviously unlock such a chip.
    ''' </remarks>
    Public Function TestPlanSpiUnlockNonLockableChip() As Integer
        ' Connects normally, closes, then connects with the wrong key and closes again; each step
        ' must return PASSED.
        TestPlanSpiUnlockNonLockableChip = FAILED

        If Not Me.RunTest(NewConnection(master), SUPPRESS_OK, _
            "initTestEngine (check non-lockable)", False) = PASSED Then Exit Function
        If Not Me.RunTest(CloseConnection(master), SUPPRESS_OK, "closeTestEngine", False) = PASSED Then Exit Function
        If Not Me.RunTest(Me.NewConnectionOverrideKey(master, WRONG_UNLOCK_KEY), 0, _
            "initTestEngineSpiUnlock (non-lockable noconnect)", False) = PASSED Then Exit Function
        If Not Me.RunTest(CloseConnection(master), SUPPRESS_OK, "closeTestEngine", False) = PASSED Then Exit Function

        Return PASSED
    End Function

#End Region

#Region " Class overrides & properties"

    ''' <summary>
    ''' Flags whether the GUI Test plans (designed for use with SPIControl) supports SPI unlocking
    ''' </summary>
    ''' <value>Returns TRUE to suppress a warning about the lack of an SPI unlocking test plan</value>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property SupportsSPIUnlocking() As Boolean
        Get
            ' Always True.
            Return True
        End Get
    End Property

#End Region

#Region " Class Variables "
#End Region

#Region " Nested Types "

    ''' <summary>
    ''' Fields are declared lap, uap, nap, but the constructor takes them in the order nap, uap,
    ''' lap.
    ''' </summary>
    Private Class BdAddr
        Public lap As UInteger
        Public uap As Byte
        Public nap As UShort

        Public Sub New(ByVal aNap As UShort, ByVal aUap As Byte, ByVal aLap As UInteger)
            nap = aNap
            uap = aUap
            lap = aLap
        End Sub
    End Class

    ''' <summary>
    ''' Per-target state read by the plans through master and slave; the role is fixed at
    ''' construction while Reset restores everything else.
    ''' </summary>
    Private Class TestTarget
        Public Handle As UInteger
        Public ChipType As BCTypes
        Public ChipVer As UShort
        Public BtAddr As BdAddr
        Public ClockOffset As UShort
        Public HQSupported As Boolean
        Private targetRole As ConnTarget

        Public Sub New(ByVal role As ConnTarget)
            ' Reset runs before the role is stored and never touches it, so Reset can be called
            ' later without losing the role.
            Reset()
            targetRole = role
        End Sub

        Public ReadOnly Property Role() As ConnTarget
            Get
                Return targetRole
            End Get
        End Property

        ''' <summary>
        ''' BtAddr gets a new zeroed instance rather than being cleared in place, so a reference
        ''' kept to the old address is not changed; HQSupported returns to True.
        ''' </summary>
        Public Sub Reset()
            Handle = 0
            ChipType = BCTypes.UNKNOWN
            ChipVer = 0
            BtAddr = New BdAddr(0, 0, 0)
            ClockOffset = 0
            HQSupported = True
        End Sub
    End Class

    ''' <summary>
    ''' Explicit values with gaps; ChipType is compared against BC7MM in the PIO plan, and Reset
    ''' sets UNKNOWN (0).
    ''' </summary>
    Private Enum BCTypes As Integer
        UNKNOWN = 0
        BC3_EXT = 7
        BC3MM = 8
        BC3ROM = 9
        BC3AudioFlash = 10
        BC4EXT = 11
        BC4ROM = 12
        BC4AudioROM = 14
        BC5MM = 17
        BC5FM = 18
        BC4AudioFlash = 19
        BC6ROM = 23
        BC7FM = 33
        BC7MM = 40
        GEMINI = 41
        LEO = 45
        BC7FMPur = 48
        BC7ROM = 50
        BC7VUL = 51
    End Enum

    ''' <summary>
    ''' Members are numbered in ascending order, with LATEST at 65535, the largest UShort value.
    ''' </summary>
    Private Enum FWRevisions As Integer
        PRE22 = 0
        POST22 = 1
        POST23 = 2
        POST24 = 3
        POST25 = 4
        x6 = 5
        V10 = 6
        _383x = 7
        v023_8667 = 8
        RADIOTEST_FW = 9
        Rev1 = 10
        Rev1p1 = 11
        LATEST = 65535
    End Enum

    ''' <summary>
    ''' Backed by UInt16, unlike the Integer-based enums around it.
    ''' </summary>
    Private Enum BlueCoreVersions As UInt16
        TH_1_3 = 13
        TH_1_4 = 14
    End Enum

    Private Enum BlueCoreChipType As Integer
        ecmd_chip_version_bluecore4_rom_bc6 = 12
    End Enum

#End Region

End Class
