' Runs hardware test plans against the device held in master. The plans cover an FM transmitter
' sequence, a VM write/read loopback, VM print capture, a charger trim and a battery voltage read,
' plus LED, AUX_DAC and MIC_BIAS checks that need an operator watching or metering the board. Each
' public wrapper opens the connection with NewConnection, runs its private plan through RunTest,
' then closes with CloseConnection, so each plan expects the handle to be open already. Each plan
' starts from TestFail and reaches TestPass only by getting through every step; any failed command
' jumps to ExitFunction with TestFail still set. Chip-type guards log, count a failure with
' IncrementFailures and stop, while checks against fwRev only log a warning and carry on.
Partial Friend Class Test_TestEngine
    Inherits Test

    'TestPlanFmTx
    'Test plan for testing FM transmitter
    Private Function TestPlanFmTx() As Integer
        ' Stays TestFail unless execution reaches the end of the sequence; every GoTo ExitFunction
        ' below returns this default.
        Dim retVal As Integer = TestFail

        ' Capability is checked with ChipHasFmTx rather than a list of chip types, and an
        ' unsupported chip is counted as a failure before any command is sent.
        If Not ChipHasFmTx(master.ChipType) Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            GoTo ExitFunction
        End If

        ' Power is switched on first, and the frequency, power level and audio commands are sent
        ' only while each earlier one succeeds. A failure part way through exits without switching
        ' power back off.
        If RunTestBccmd(master.Handle, bccmdFmTxSwitchPower(master.Handle, 1), TestContinueIfFail, "bccmdFmTxSwitchPower") <> TestPass Then
            GoTo ExitFunction
        End If
        If RunTestBccmd(master.Handle, bccmdFmTxSetFreq(master.Handle, 105300), TestContinueIfFail, "bccmdFmTxSetFreq") <> TestPass Then
            GoTo ExitFunction
        End If
        ' The power level is set twice, first to -10 and then to 0, so both values are exercised
        ' and 0 is the level in place for the audio steps.
        If RunTestBccmd(master.Handle, bccmdFmTxSetPowerLevel(master.Handle, -10), TestContinueIfFail, "bccmdFmTxSetPowerLevel") <> TestPass Then
            GoTo ExitFunction
        End If
        If RunTestBccmd(master.Handle, bccmdFmTxSetPowerLevel(master.Handle, 0), TestContinueIfFail, "bccmdFmTxSetPowerLevel") <> TestPass Then
            GoTo ExitFunction
        End If

        ' Each audio configuration follows the same pattern: set it up with a pair of arguments,
        ' let it run for 3 seconds, then disconnect before the next setup. Six setups are made in
        ' order: (0,10), (0,6), then (1,0), (2,0), (3,0) and (4,0).
        If RunTestBccmd(master.Handle, bccmdFmTxSetupAudio(master.Handle, 0, 10), TestContinueIfFail, "bccmdFmTxSetupAudio") <> TestPass Then
            GoTo ExitFunction
        End If
        Threading.Thread.Sleep(3000)
        ' Disconnecting before the next bccmdFmTxSetupAudio keeps each configuration separate, and
        ' a failed disconnect ends the plan at that point.
        If RunTestBccmd(master.Handle, bccmdDisconnectAudio(master.Handle), TestContinueIfFail, "bccmdDisconnectAudio") <> TestPass Then
            GoTo ExitFunction
        End If

        If RunTestBccmd(master.Handle, bccmdFmTxSetupAudio(master.Handle, 0, 6), TestContinueIfFail, "bccmdFmTxSetupAudio") <> TestPass Then
            GoTo ExitFunction
        End If
        Threading.Thread.Sleep(3000)
        If RunTestBccmd(master.Handle, bccmdDisconnectAudio(master.Handle), TestContinueIfFail, "bccmdDisconnectAudio") <> TestPass Then
            GoTo ExitFunction
        End If

        If RunTestBccmd(master.Handle, bccmdFmTxSetupAudio(master.Handle, 1, 0), TestContinueIfFail, "bccmdFmTxSetupAudio") <> TestPass Then
            GoTo ExitFunction
        End If
        Threading.Thread.Sleep(3000)
        If RunTestBccmd(master.Handle, bccmdDisconnectAudio(master.Handle), TestContinueIfFail, "bccmdDisconnectAudio") <> TestPass Then
            GoTo ExitFunction
        End If

        If RunTestBccmd(master.Handle, bccmdFmTxSetupAudio(master.Handle, 2, 0), TestContinueIfFail, "bccmdFmTxSetupAudio") <> TestPass Then
            GoTo ExitFunction
        End If
        Threading.Thread.Sleep(3000)
        If RunTestBccmd(master.Handle, bccmdDisconnectAudio(master.Handle), TestContinueIfFail, "bccmdDisconnectAudio") <> TestPass Then
            GoTo ExitFunction
        End If

        If RunTestBccmd(master.Handle, bccmdFmTxSetupAudio(master.Handle, 3, 0), TestContinueIfFail, "bccmdFmTxSetupAudio") <> TestPass Then
            GoTo ExitFunction
        End If
        Threading.Thread.Sleep(3000)
        If RunTestBccmd(master.Handle, bccmdDisconnectAudio(master.Handle), TestContinueIfFail, "bccmdDisconnectAudio") <> TestPass Then
            GoTo ExitFunction
        End If

        If RunTestBccmd(master.Handle, bccmdFmTxSetupAudio(master.Handle, 4, 0), TestContinueIfFail, "bccmdFmTxSetupAudio") <> TestPass Then
            GoTo ExitFunction
        End If
        Threading.Thread.Sleep(3000)
        If RunTestBccmd(master.Handle, bccmdDisconnectAudio(master.Handle), TestContinueIfFail, "bccmdDisconnectAudio") <> TestPass Then
            GoTo ExitFunction
        End If

        retVal = TestPass
ExitFunction:
        TestPlanFmTx = retVal
    End Function

    'TestPlanVMLoopWrapper
    'Wrapper for test plan for testing target VM by writing data and reading it
    Public Function TestPlanVMLoopWrapper() As Integer
        Dim retVal As Integer = TestFail
        ' NewConnection(master) is evaluated before RunTest sees its result. If opening fails,
        ' both the plan and the close are skipped and TestFail is returned.
        If (RunTest(NewConnection(master), TestContinueIfFail, "initTestEngine", False) <> TestPass) Then GoTo ExitFunction
        ' TestPlanVMLoop is called here and only its integer result is passed to RunTest, so the
        ' plan has already finished by the time RunTest records it.
        retVal = RunTest(TestPlanVMLoop, TestContinueIfFail, "TestPlanVMLoop", False)
        ' The close runs whether or not the plan passed, and a failed close turns even a passing
        ' plan into TestFail.
        If RunTest(CloseConnection(master), TestContinueIfFail, "closeTestEngine", False) <> TestPass Then retVal = TestFail
        ExitFunction:
        TestPlanVMLoopWrapper = retVal
    End Function
    Private Function TestPlanVMLoop() As Integer
        ' Six words: index 0 holds the length and indexes 1 to 5 hold the payload.
        Dim writeData(0 To 5) As UInt16
        Dim readData() As UInt16
        Dim ii As UInt16
        Dim retVal As Integer = TestFail

        'populate data - first element must be the size of the data (6 in this case)
        writeData(0) = writeData.Length
        writeData(1) = 2
        writeData(2) = 4
        writeData(3) = 6
        writeData(4) = 8
        writeData(5) = 10

        ' The whole array, length word included, is sent through vmWrite.
        If (RunTest(vmWrite(master.Handle, writeData), TestContinueIfFail, "vmWrite", False) <> TestPass) Then GoTo ExitFunction
        ReDim readData(0 To 5)
        ' On entry readData(0) gives vmRead the buffer capacity of 6 words; after the read the
        ' same slot is compared as the length actually returned.
        readData(0) = 6
        ' A failed read exits directly. Unlike the size and data checks below, this path calls
        ' IncrementFailures nowhere in this method.
        If (RunTest(vmRead(master.Handle, readData, 1000), TestContinueIfFail, "vmRead", False) <> TestPass) Then GoTo ExitFunction
        ' A length mismatch is reported once and the element comparison is skipped, so a reply of,
        ' say, 4 words is never compared element by element.
        If readData(0) <> writeData(0) Then 'first element is the length
            Log("Incorrect data size read from VM")
            IncrementFailures()
        Else
            ' Index 0 is compared again but has already matched, so this loop in effect checks the
            ' payload 2, 4, 6, 8, 10 and stops at the first mismatch.
            For ii = 0 To writeData.Length - 1 Step 1
                If readData(ii) <> writeData(ii) Then
                    Log("VM data mismatch")
                    IncrementFailures()
                    GoTo ExitFunction
                End If
            Next
            Log("VM write and read data matches")
            retVal = TestPass
        End If
ExitFunction:
        TestPlanVMLoop = retVal
    End Function

    'TestPlanVMPrintWrapper
    'Wrapper for test plan for printing from VM without labels, var1 = val1 etc.
    Public Function TestPlanVMPrintWrapper() As Integer
        Dim retVal As Integer = TestFail
        If (RunTest(NewConnection(master), TestContinueIfFail, "initTestEngine", False) <> TestPass) Then GoTo ExitFunction
        retVal = RunTest(TestPlanVMPrint, TestContinueIfFail, "TestPlanVMPrint", False)
        If RunTest(CloseConnection(master), TestContinueIfFail, "closeTestEngine", False) <> TestPass Then retVal = TestFail
ExitFunction:
        TestPlanVMPrintWrapper = retVal
    End Function
    Private Function TestPlanVMPrint() As Integer
        Dim writeData() As UInt16
        Dim retVal As Integer = TestFail

        'populate data - first element must be the size of the data
        ReDim writeData(0 To 2)
        ' Three words: the length 3 at index 0 followed by two payload values.
        writeData(0) = 3
        writeData(1) = 1  'arbitrary test value
        writeData(2) = 2  'arbitrary test value

        ' After the write, VMReadDisplay is called twice with a 1024-word buffer. Both calls must
        ' succeed, so if the second read returns nothing the plan fails.
        If (RunTest(vmWrite(master.Handle, writeData), TestContinueIfFail, "vmWrite", False) <> TestPass) Then GoTo ExitFunction
        'read back print message
        If (VMReadDisplay(1024) <> TestPass) Then GoTo ExitFunction

        'then read a second message to confirm the buffer gets emptied
        If (VMReadDisplay(1024) <> TestPass) Then GoTo ExitFunction

        retVal = TestPass
ExitFunction:
        TestPlanVMPrint = retVal
    End Function
    Private Function VMReadDisplay(ByVal bufferSize As UInt16) As Integer
        Dim readData() As UInt16
        Dim readString As System.Text.StringBuilder
        Dim ii As UInt16
        Dim msgSize As UInt16
        Dim retVal As Integer = TestFail

        ' ReDim (0 To bufferSize) makes bufferSize + 1 elements. With 1024 that is 1025 words:
        ' index 0 for the size and up to 1024 words after it.
        ReDim readData(0 To bufferSize)
        readData(0) = bufferSize 'the first location is the buffer size on entry, size of message on exit

        ' Returns TestFail on a failed read but counts no failure, leaving the outcome to the
        ' caller's return-value check.
        If (RunTest(vmRead(master.Handle, readData, 2000), TestContinueIfFail, "vmRead", False) <> TestPass) Then
            Log("Did not receive any prints")
            GoTo ExitFunction   'don't increment failure - it may take a while to get a display
        End If

        ' After the read, index 0 holds the message size, and the loop below treats that size as
        ' including index 0 itself.
        msgSize = readData(0)
        ' A size above the buffer means the message did not fit, so nothing is printed and a
        ' failure is counted.
        If msgSize > bufferSize Then
            Log("Buffer too small to receive complete print message")
            IncrementFailures()
            GoTo ExitFunction
        Else
            readString = New System.Text.StringBuilder

            ' Each word after the size becomes one character through Chr. For msgSize 5 the loop
            ' reads indexes 1 to 4, giving four characters.
            For ii = 1 To msgSize - 1 Step 1
                readString.Append(Chr(readData(ii)))
            Next
            Log("Print message:")
            Log(vbTab & readString.ToString)

            retVal = TestPass
        End If
ExitFunction:
        VMReadDisplay = retVal
    End Function

    'TestPlanLedsLegacyWrapper
    'Wrapper for test plan for testing LED control on legacy (pre-BC7) devices
    Public Function TestPlanLedsLegacyWrapper() As Integer
        Dim retVal As Integer = TestFail
        If (RunTest(NewConnection(master), TestContinueIfFail, "initTestEngine", False) <> TestPass) Then GoTo ExitFunction
        retVal = RunTest(TestPlanLedsLegacy, TestContinueIfFail, "TestPlanLedsLegacy", False)
        If RunTest(CloseConnection(master), TestContinueIfFail, "closeTestEngine", False) <> TestPass Then retVal = TestFail
ExitFunction:
        TestPlanLedsLegacyWrapper = retVal
    End Function
    'Allowing 2 seconds between commands so visual check is reasonably easy
    Private Function TestPlanLedsLegacy() As Integer
        Dim retVal As Integer = TestFail

        ' Only these four chip types are accepted; any other chip stops the plan and is counted as
        ' a failure.
        If (master.ChipType <> BCTypes.BC3AudioFlash) And _
           (master.ChipType <> BCTypes.BC4AudioFlash) And _
           (master.ChipType <> BCTypes.BC4AudioROM) And _
           (master.ChipType <> BCTypes.BC5MM) Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            GoTo ExitFunction
        End If

        ' An older firmware revision only produces a warning, and the LED commands are still sent.
        If fwRev < FWRevisions.Rev1 Then Log("Warning: Firmware may not support this test plan")

        Log("About to test LEDs - visual check required")
        Threading.Thread.Sleep(2000)    'Allow time for user to see log is updated

        'switch on LED0 but not LED1
        If RunTestBccmd(master.Handle, bccmdLed0(master.Handle, 1), TestContinueIfFail, "bccmdLed0") <> TestPass Then
            GoTo ExitFunction
        End If
        Log("Switched on LED0")
        Threading.Thread.Sleep(2000)
        ' LED1 is switched on while LED0 stays lit. The operator sees LED0 alone for 2 seconds,
        ' then both together for 2 seconds.
        If RunTestBccmd(master.Handle, bccmdLed1(master.Handle, 1), TestContinueIfFail, "bccmdLed1") <> TestPass Then
            GoTo ExitFunction
        End If
        Log("Switched on LED1")
        Threading.Thread.Sleep(2000)

        'then switch them back off
        If RunTestBccmd(master.Handle, bccmdLed0(master.Handle, 0), TestContinueIfFail, "bccmdLed0") <> TestPass Then
            GoTo ExitFunction
        End If
        ' The two off commands are sent back to back with no pause, so both LEDs go dark together.
        If RunTestBccmd(master.Handle, bccmdLed1(master.Handle, 0), TestContinueIfFail, "bccmdLed1") <> TestPass Then
            GoTo ExitFunction
        End If
        Log("Switched off LED0 and LED1")
        Threading.Thread.Sleep(2000)
        Log("Assuming LEDs working correctly (visual check during testing required)")

        ' Passing only means every command was accepted. Whether the LEDs lit depends on the
        ' operator's visual check, which the code does not record.
        retVal = TestPass
ExitFunction:
        TestPlanLedsLegacy = retVal
    End Function

    'TestPlanLedsWrapper
    'Wrapper for test plan for testing LED control on legacy (pre-BC3 and post-BC3C) devices
    Public Function TestPlanLedsWrapper() As Integer
        Dim retVal As Integer = TestFail
        If (RunTest(NewConnection(master), TestContinueIfFail, "initTestEngine", False) <> TestPass) Then GoTo ExitFunction
        retVal = RunTest(TestPlanLeds, TestContinueIfFail, "TestPlanLeds", False)
        If RunTest(CloseConnection(master), TestContinueIfFail, "closeTestEngine", False) <> TestPass Then retVal = TestFail
ExitFunction:
        TestPlanLedsWrapper = retVal
    End Function
    Private Function TestPlanLeds() As Integer
        Dim numLEDsMax As UInt16
        Dim iiLED As UInt16
        Dim iiEnable As Integer
        Dim onoffText As String
        Dim retVal As Integer = TestFail

        ' Only GEMINI is excluded; every other chip type runs the plan.
        If (master.ChipType = BCTypes.GEMINI) Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            GoTo ExitFunction
        End If

        'Number of LEDs varies by device
        If (master.ChipType = BCTypes.BC7MM) Then
            ' BC7MM drives 3 LEDs, BC7ROM 6 and any other chip 2. These count upward from index 0,
            ' matching the "(the first)" wording in the log.
            numLEDsMax = 3
        ElseIf (master.ChipType = BCTypes.BC7ROM) Then
            numLEDsMax = 6
        Else
            numLEDsMax = 2
        End If

        Log("About to test (the first) " & CStr(numLEDsMax) & " LEDs - visual check required")
        Threading.Thread.Sleep(2000)    'Allow time for user to see log is updated

        'With hardware taking difference inputs on different LEDs, need to switch all LEDs on or off
        'to allow visual check
        For iiEnable = 1 To 0 Step -1
            ' The outer loop runs iiEnable as 1 and then 0, so every LED is switched on in turn
            ' and then off in the same order. For BC7MM that is 6 commands, each followed by 2
            ' seconds, so about 12 seconds after the initial 2.
            For iiLED = 0 To numLEDsMax - 1 Step 1
                If iiEnable = 0 Then
                    onoffText = "off"
                Else
                    onoffText = "on"
                End If
                Log("Switching LED " & CStr(iiLED) & " " & onoffText)
                ' iiEnable is passed straight through as the enable value, 1 for on and 0 for off.
                ' A rejected command stops the plan and can leave earlier LEDs lit.
                If RunTestBccmd(master.Handle, bccmdLedEnable(master.Handle, iiLED, iiEnable), TestContinueIfFail, "bccmdLedEnable") <> TestPass Then
                    GoTo ExitFunction
                End If
                Threading.Thread.Sleep(2000)
            Next
        Next

        Log("Assuming LEDs working correctly (visual check during testing required)")

        retVal = TestPass
ExitFunction:
        TestPlanLeds = retVal
    End Function

    'TestPlanAuxDacWrapper
    'Wrapper for test plan for testing AUX_DAC (available on firmware >= 1.5 Hardware BC5MM)
    Public Function TestPlanAuxDacWrapper() As Integer
        Dim retVal As Integer = TestFail
        If (RunTest(NewConnection(master), TestContinueIfFail, "initTestEngine", False) <> TestPass) Then GoTo ExitFunction
        retVal = RunTest(TestPlanAuxDac, TestContinueIfFail, "TestPlanAuxDac", False)
        If RunTest(CloseConnection(master), TestContinueIfFail, "closeTestEngine", False) <> TestPass Then retVal = TestFail
ExitFunction:
        TestPlanAuxDacWrapper = retVal
    End Function
    Private Function TestPlanAuxDac() As Integer
        Dim retVal As Integer = TestFail

        ' This plan has no chip-type guard; only the firmware revision is checked, and a low
        ' revision just logs a warning.
        If (fwRev < FWRevisions.Rev1p1) Then Log("Warning: Firmware may not support this test plan")

        Log("About to test AUX_DAC - meter check required.")
        Threading.Thread.Sleep(2000)    'Allow time for user to see log is updated
        ' The three calls step through enabled at 255, enabled at 0, then disabled, and each
        ' setting is held 3 seconds for a meter reading. The log text names these high voltage,
        ' low voltage and disabled.
        If RunTestBccmd(master.Handle, bccmdSetAuxDac(master.Handle, 1, 255), TestContinueIfFail, "bccmdSetAuxDac") <> TestPass Then
            GoTo ExitFunction
        End If

        'Allow time for reading on meter
        Log("Set AUX_DAC output enabled, high voltage")
        Threading.Thread.Sleep(3000)

        If RunTestBccmd(master.Handle, bccmdSetAuxDac(master.Handle, 1, 0), TestContinueIfFail, "bccmdSetAuxDac") <> TestPass Then
            GoTo ExitFunction
        End If

        'Allow time for reading on meter
        Log("Set AUX_DAC output enabled, low voltage")
        Threading.Thread.Sleep(3000)

        If RunTestBccmd(master.Handle, bccmdSetAuxDac(master.Handle, 0, 0), TestContinueIfFail, "bccmdSetAuxDac") <> TestPass Then
            GoTo ExitFunction
        End If

        Log("Set AUX_DAC output disabled")
        Threading.Thread.Sleep(3000)
        Log("Assuming AUX_DAC control is working correctly (meter check during testing required)")

        retVal = TestPass
ExitFunction:
        TestPlanAuxDac = retVal
    End Function

    'TestPlanMicBiasWrapper
    'Wrapper for test plan for testing MIC_BIAS (available on firmware >= 1.5, Hardware BC5MM)
    Public Function TestPlanMicBiasWrapper() As Integer
        Dim retVal As Integer = TestFail
        If (RunTest(NewConnection(master), TestContinueIfFail, "initTestEngine", False) <> TestPass) Then GoTo ExitFunction
        retVal = RunTest(TestPlanMicBias, TestContinueIfFail, "TestPlanMicBias", False)
        If RunTest(CloseConnection(master), TestContinueIfFail, "closeTestEngine", False) <> TestPass Then retVal = TestFail
ExitFunction:
        TestPlanMicBiasWrapper = retVal
    End Function
    Private Function TestPlanMicBias() As Integer
        Dim retVal As Integer = TestFail

        ' Only BC5MM and BC7MM are accepted, and each takes its own branch below.
        If (master.ChipType <> BCTypes.BC5MM) And (master.ChipType <> BCTypes.BC7MM) Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            GoTo ExitFunction
        End If

        Log("About to test MIC_BIAS control - meter check required.")
        Threading.Thread.Sleep(2000)    'Allow time for user to see log is updated

        If master.ChipType = BCTypes.BC5MM Then

            ' The BC5MM branch sets three states through bccmdSetMicBias. Each is followed by a
            ' modal MsgBox that halts the plan until the operator clicks OK, instead of the fixed
            ' sleeps used elsewhere. The expected voltages appear only in the dialog text; the
            ' code measures nothing.
            If RunTestBccmd(master.Handle, bccmdSetMicBias(master.Handle, 1, &HF, &HF, 0), TestContinueIfFail, "bccmdSetMicBias") <> TestPass Then
                GoTo ExitFunction
            End If
            Log("Set MIC_BIAS output enabled, max voltage and current")
            MsgBox("Check for 3.60V on Mic Bias", MsgBoxStyle.OkOnly, "Mic Bias Test")

            If RunTestBccmd(master.Handle, bccmdSetMicBias(master.Handle, 1, &H8, &H8, 1), TestContinueIfFail, "bccmdSetMicBias") <> TestPass Then
                GoTo ExitFunction
            End If
            Log("Set MIC_BIAS output enabled, mid-rail voltage and current, low power mode enabled")
            MsgBox("Check for 2.34V on Mic Bias", MsgBoxStyle.OkOnly, "Mic Bias Test")

            ' All-zero arguments disable the output before the last check, so the bias is left off
            ' when this branch passes.
            If RunTestBccmd(master.Handle, bccmdSetMicBias(master.Handle, 0, 0, 0, 0), TestContinueIfFail, "bccmdSetMicBias") <> TestPass Then
                GoTo ExitFunction
            End If
            Log("Set MIC_BIAS output disabled")
            MsgBox("Check for zero volts on Mic Bias ", MsgBoxStyle.OkOnly, "Mic Bias Test")
            
            Log("Assuming MIC_BIAS control is working correctly (meter check during testing required)")

        Else
            ' The BC7MM branch tests instance 0 and then instance 1 through TestMicBiasIf; if
            ' instance 0 fails, instance 1 is never tested.
            If TestMicBiasIf(0) <> TestPass Then GoTo ExitFunction 'Instance 0 = MIC_BIAS A
            If TestMicBiasIf(1) <> TestPass Then GoTo ExitFunction  'Instance 1 = MIC_BIAS B
        End If

        retVal = TestPass
ExitFunction:
        TestPlanMicBias = retVal
    End Function
    Private Function TestMicBiasIf(ByVal Instance As Byte) As Integer
        Dim retVal As Integer = TestFail
        Dim InstanceText As String

        ' Any instance other than 0 is labelled B, so a value of 2 would also be logged as B.
        If Instance = 0 Then
            InstanceText = "A"
        Else
            InstanceText = "B"
        End If

        Log("===================")
        Log("Testing MIC_BIAS " & InstanceText)
        Log("===================")

        'Test max voltage and current on mic
        If RunTestBccmd(master.Handle, bccmdSetMicBiasIf(master.Handle, Instance, 1, 1), TestContinueIfFail, "bccmdSetMicBiasIf") <> TestPass Then
            GoTo ExitFunction
        End If
        Log("Set MIC_BIAS output enabled, max voltage")
        MsgBox("Check for maximum voltage on Mic Bias " & InstanceText, MsgBoxStyle.OkOnly, "Mic Bias Test")

        ' Each instance is enabled with (1, 1) for the maximum-voltage check and then disabled
        ' with (0, 0). Each step waits on a dialog before moving on.
        If RunTestBccmd(master.Handle, bccmdSetMicBiasIf(master.Handle, Instance, 0, 0), TestContinueIfFail, "bccmdSetMicBiasIf") <> TestPass Then
            GoTo ExitFunction
        End If
        Log("Set MIC_BIAS output disabled")
        MsgBox("Check for zero volts on Mic Bias " & InstanceText, MsgBoxStyle.OkOnly, "Mic Bias Test")

        retVal = TestPass
ExitFunction:
        TestMicBiasIf = retVal
    End Function

    'TestPlanDirectChargerPsuTrimWrapper
    'Wrapper for test plan for testing direct charger trim (requires firmware >= 1.1)
    Public Function TestPlanDirectChargerPsuTrimWrapper() As Integer
        Dim retVal As Integer = TestFail
        If (RunTest(NewConnection(master), TestContinueIfFail, "initTestEngine", False) <> TestPass) Then GoTo ExitFunction
        retVal = RunTest(TestPlanDirectChargerPsuTrim, TestContinueIfFail, "TestPlanDirectChargerPsuTrim", False)
        If RunTest(CloseConnection(master), TestContinueIfFail, "closeTestEngine", False) <> TestPass Then retVal = TestFail
ExitFunction:
        TestPlanDirectChargerPsuTrimWrapper = retVal
    End Function
    Private Function TestPlanDirectChargerPsuTrim() As Integer
        Dim retVal As Integer = TestFail

        ' These are the same four chip types as TestPlanLedsLegacy, listed in a different order.
        If (master.ChipType <> BCTypes.BC5MM) And _
            (master.ChipType <> BCTypes.BC3AudioFlash) And _
            (master.ChipType <> BCTypes.BC4AudioROM) And _
            (master.ChipType <> BCTypes.BC4AudioFlash) Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            GoTo ExitFunction
        End If

        If (fwRev < FWRevisions.Rev1p1) Then Log("Warning: Firmware may not support this test plan")

        ' Sends a single trim value of 5 and reads nothing back, so success means only that the
        ' command was accepted. The firmware check above only warns.
        If RunTestBccmd(master.Handle, bccmdDirectChargerPsuTrim(master.Handle, 5), TestContinueIfFail, "bccmdDirectChargerPsuTrim") <> TestPass Then
            GoTo ExitFunction
        End If
        Log("Assuming direct charger PSU trim set is working correctly")

        retVal = TestPass
ExitFunction:
        TestPlanDirectChargerPsuTrim = retVal
    End Function

    'TestPlanBC5MMReadBattVoltsWrapper
    Public Function TestPlanBC5MMReadBattVoltsWrapper() As Integer
        Dim retVal As Integer = TestFail
        If (RunTest(NewConnection(master), TestContinueIfFail, "initTestEngine", False) <> TestPass) Then GoTo ExitFunction
        retVal = RunTest(TestPlanBC5MMReadBattVolts, TestContinueIfFail, "TestPlanBC5MMReadBattVolts", False)
        If RunTest(CloseConnection(master), TestContinueIfFail, "closeTestEngine", False) <> TestPass Then retVal = TestFail
ExitFunction:
        TestPlanBC5MMReadBattVoltsWrapper = retVal
    End Function
    Private Function TestPlanBC5MMReadBattVolts() As Integer
        Dim battVolts As UInt16
        Dim retVal As Integer = TestFail

        If (master.ChipType <> BCTypes.BC5MM) Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            GoTo ExitFunction
        End If

        ' battVolts is passed into the command call, and whatever value it holds afterwards is
        ' logged with an mV suffix.
        If RunTestBccmd(master.Handle, bccmdBC5MMGetBatteryVoltage(master.Handle, battVolts), TestContinueIfFail, "bccmdBC5MMGetBatteryVoltage") <> TestPass Then
            GoTo ExitFunction
        End If
        Log("Batt Volts = " & CStr(battVolts) & "mV")

        retVal = TestPass
ExitFunction:
        TestPlanBC5MMReadBattVolts = retVal
    End Function

    'TestPlanWarmResetWrapper
    'Wrapper for test plan for checking warm reset
    Public Function TestPlanWarmResetWrapper() As Integer
        Dim retVal As Integer = TestFail
        ' Follows the same open, run, close order as the other wrappers. TestPlanWarmReset runs
        ' before RunTest receives its result, and a failed close forces TestFail.
        If (RunTest(NewConnection(master), TestContinueIfFail, "initTestEngine", False) <> TestPass) Then GoTo ExitFunction
        retVal = RunTest(TestPlanWarmReset, TestContinueIfFail, "TestPlanWarmReset", False)
        If RunTest(CloseConnection(master), TestContinueIfFail, "closeTestEngine", False) <> TestPass Then retVal = TestFail
ExitFunction:
        TestPlanWarmResetWrapper = retVal
    End Function
End Class
