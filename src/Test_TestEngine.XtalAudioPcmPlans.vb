' Runs hardware test plans against a master device, and a slave device where two are needed,
' covering crystal trim and offset, BCCMD, PS keys, HCI, PCM audio and radio tests. Public plan
' methods open the connections, run their steps in order through RunTest, and stop at the first
' step that does not return PASS. Once a connection is open, most plans still close it on failure,
' and a failed close turns a PASS into FAIL. Optional steps are chosen by master or slave ChipType
' and by the firmware revision in fwRev. The crystal tests write a test value, read it back and
' write the original value again before comparing.
Option Strict On
Partial Friend Class Test_TestEngine : Inherits Test

#Region "Widget class member variables"

    ' local devices

#End Region
#Region "TestPlanXtal"
    ''' <summary>
    ''' Round-trips the crystal fine trim over BCCMD in four steps: read the current value, write a
    ''' different one, read it back, then restore the original. The restore is done before the
    ''' comparison, so a mismatch still leaves the original trim written back. Only a matching
    ''' readback returns PASS.
    ''' </summary>
    Private Function TestPlanXtalBccmds() As Integer
        Dim val As UShort = &H2A   ' Initial trim set to 42
        Dim initial, data As UShort

        ' The return value starts as FAIL, so every early Exit Function below returns FAIL without
        ' setting it again.
        TestPlanXtalBccmds = FAIL

        ' To start with, read the current trim value to restore afterwards
        If RunTestBccmd(master.Handle, bccmdGetAnaXtalFtrim(master.Handle, initial), 1, "bccmdGetAnaXtalFtrim") <> PASS Then Exit Function
        Log("Read Trim = " & CStr(initial))

        ' Now set to a new value for testing
        If initial = val Then
            ' If 42 were written over a trim that already held 42, the readback would match even
            ' if the write had no effect. So 0x18 (24) is used instead. For example, initial 42
            ' writes 24, and initial 30 writes 42.
            val = &H18          ' Use an alternative
        End If
        Log("Writing Trim = " & CStr(val))
        If RunTestBccmd(master.Handle, bccmdSetAnaXtalFtrim(master.Handle, val), 1, "bccmdSetAnaXtalFtrim") <> PASS Then Exit Function

        ' Now read back to verify, restoring the original trim if the read fails
        If RunTestBccmd(master.Handle, bccmdGetAnaXtalFtrim(master.Handle, data), 1, "bccmdGetAnaXtalFtrim") <> PASS Then
            ' The outcome of this restore is not checked, and the function returns FAIL whether or
            ' not the restore succeeds.
            RunTestBccmd(master.Handle, bccmdSetAnaXtalFtrim(master.Handle, initial), 1, "bccmdSetAnaXtalFtrim")
            Exit Function
        End If
        Log("Read Trim = " & CStr(data))

        ' Restore
        If RunTestBccmd(master.Handle, bccmdSetAnaXtalFtrim(master.Handle, initial), 1, "bccmdSetAnaXtalFtrim") <> PASS Then Exit Function

        ' Verify that the value read back matches the value written
        If (data <> val) Then
            Log("Trim value read does not match value written previously")
            ' A mismatch is both counted through IncrementFailures and returned as FAIL, because
            ' the result was never set to PASS.
            IncrementFailures()
        Else
            TestPlanXtalBccmds = PASS
        End If

    End Function

    ''' <summary>
    ''' Performs the same read, write, readback, restore and compare sequence as TestPlanXtalBccmds.
    ''' Here the value is reached through the PS key read and write calls, wrapped in RunTest
    ''' instead of RunTestBccmd.
    ''' </summary>
    Private Function TestPlanXtalTrimPsKeys() As Integer
        Dim val As UShort = &H2A   ' Initial trim set to 42
        Dim initial, data As UShort

        TestPlanXtalTrimPsKeys = FAIL

        ' To start with, read the current trim value to restore afterwards
        If RunTest(psReadXtalFtrim(master.Handle, initial), 1, "psReadXtalFtrim", False) <> PASS Then Exit Function
        Log("Read Trim = " & CStr(initial))

        ' Now set to a new value for testing
        If initial = val Then
            val = &H18          ' Use an alternative
        End If
        Log("Writing Trim = " & CStr(val))
        If RunTest(psWriteXtalFtrim(master.Handle, val), 1, "psWriteXtalFtrim", False) <> PASS Then Exit Function

        ' Now read back to verify, restoring the original trim if the read fails
        If RunTest(psReadXtalFtrim(master.Handle, data), 1, "psReadXtalFtrim", False) <> PASS Then
            ' The result of the restore write is ignored, and the function still returns FAIL.
            RunTest(psWriteXtalFtrim(master.Handle, initial), 1, "psWriteXtalFtrim", False)
            Exit Function
        End If
        Log("Read Trim = " & CStr(data))

        ' Restore
        If RunTest(psWriteXtalFtrim(master.Handle, initial), 1, "psWriteXtalFtrim", False) <> PASS Then Exit Function

        ' Verify that the value read back matches the value written
        If (data <> val) Then
            Log("Trim value read does not match value written previously")
            IncrementFailures()
        Else
            TestPlanXtalTrimPsKeys = PASS
        End If

    End Function

    ''' <summary>
    ''' Checks the offset calculation with bad and good frequency pairs, then round-trips the offset
    ''' through the PS key. Initial holds the stored offset so it can be written back afterwards. In
    ''' this ElseIf chain a failing step with an empty body simply ends the chain, leaving the
    ''' result FAIL.
    ''' </summary>
    Private Function TestPlanXtalOffset() As Integer
        Dim offset, initial, after As Short

        TestPlanXtalOffset = FAIL

        If RunTest(psReadXtalOffset(master.Handle, initial), 1, "psReadXtalOffset", False) <> PASS Then Exit Function
        Log("Read Offset = " & CStr(initial))

        'Test out invalid input
        If RunTest(radiotestCalcXtalOffset(0, 0, offset), 0, "radiotestCalcXtalOffset", False) <> PASS Then
            Log("Error: Invalid input test failed")
        ElseIf RunTest(radiotestCalcXtalOffset(2402, 2403, offset), 0, "radiotestCalcXtalOffset", False) <> PASS Then
            Log("Error: Out of range test failed")
        ElseIf RunTest(radiotestCalcXtalOffset(2402, 2402.0168, offset), 1, "radiotestCalcXtalOffset", False) <> PASS Then
        ElseIf offset <> 7 Then
            Log("Error: offset (" & offset.ToString & ") not as expected (7)")
            IncrementFailures()
        ElseIf RunTest(radiotestCalcXtalOffset(2402, 2401.9832, offset), 1, "radiotestCalcXtalOffset", False) <> PASS Then
        ElseIf offset <> -7 Then
            Log("Error: offset (" & offset.ToString & ") not as expected (-7)")
            IncrementFailures()
        ElseIf RunTest(psWriteXtalOffset(master.Handle, offset), 1, "psWriteXtalOffset", False) <> PASS Then
        ElseIf RunTest(psReadXtalOffset(master.Handle, after), 1, "psReadXtalOffset", False) <> PASS Then
            ' If the readback fails, the original offset is restored without checking the result,
            ' and the function returns FAIL.
            RunTest(psWriteXtalOffset(master.Handle, initial), 1, "psWriteXtalOffset", False)
        ElseIf RunTest(psWriteXtalOffset(master.Handle, initial), 1, "psWriteXtalOffset", False) <> PASS Then
        ElseIf offset <> after Then
            Log("Error: offset (" & offset.ToString & ") not read as expected (" & after.ToString & ")")
            IncrementFailures()
        Else
            TestPlanXtalOffset = PASS
        End If

    End Function

#End Region
#Region "BCCMD wrapper"
    ''' <summary>
    ''' Opens the master connection and runs TestBccmd, then TestPlanXtal. Every path after a
    ''' successful open reaches theExit, so the connection is closed even when a step fails. If the
    ''' open itself fails, the function returns FAIL without trying to close.
    ''' </summary>
    Public Function TestPlanBccmdWrapper() As Integer

        TestPlanBccmdWrapper = FAIL

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> PASS Then Exit Function

        Log(STR_SEPARATOR)
        If RunTest(TestBccmd(), 1, "TestBccmd", True) <> PASS Then GoTo theExit

        If RunTest(TestPlanXtal(), 1, "TestPlanXtal", False) <> PASS Then GoTo theExit

        TestPlanBccmdWrapper = PASS

theExit:
        ' Closing is checked separately, so a plan that passed is still reported as FAIL when the
        ' close fails.
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> PASS Then TestPlanBccmdWrapper = FAIL


    End Function
#End Region
#Region "PSKey wrapper"
    Public Function TestPlanPSKeyWrapper() As Integer

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> PASS Then Exit Function

        Log(STR_SEPARATOR)
        ' The plan's result is captured before closing, so that a failed close can override it.
        TestPlanPSKeyWrapper = TestPlanPSKey()

        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> PASS Then TestPlanPSKeyWrapper = FAIL

    End Function


    ''' <summary>
    ''' Runs the PS key tests in a fixed order, starting with TestPSClear. The first failure leaves
    ''' the result FAIL. The label has nothing after it, so jumping to theExit has the same effect
    ''' as Exit Function.
    ''' </summary>
    Private Function TestPlanPSKey() As Integer

        TestPlanPSKey = FAIL

        If RunTest(TestPSClear(), 1, "TestPSClear", True) <> PASS Then Exit Function

        If RunTest(TestPSInfo(), 1, "TestPSInfo", True) <> PASS Then _
            GoTo theExit

        If RunTest(TestPSWriteBdAddr(), 1, "TestPSWriteBdAddr", True) <> PASS Then _
            GoTo theExit

        If RunTest(TestPSWrite(), 1, "TestPSWrite", True) <> PASS Then _
            GoTo theExit

        If RunTest(TestPSMerge(), 1, "TestPSMerge", True) <> PASS Then _
            GoTo theExit

        TestPlanPSKey = PASS

theExit:

    End Function
#End Region
#Region "HCI wrapper"
    ''' <summary>
    ''' Opens the master and then the slave. If the slave fails to open, the master is closed,
    ''' without checking that close, before leaving. Connections are closed in the reverse order of
    ''' opening.
    ''' </summary>
    Public Function TestPlanHCIWrapper() As Integer

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> PASS Then Exit Function

        If RunTest(NewConnection(slave), 1, "initTestEngine", False) <> PASS Then
            CloseConnection(master)
            Exit Function
        End If

        Log(STR_SEPARATOR)

        TestPlanHCIWrapper = TestPlanHCI()

        If RunTest(CloseConnection(slave), 1, "closeTestEngine", False) <> PASS Then TestPlanHCIWrapper = FAIL

        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> PASS Then TestPlanHCIWrapper = FAIL

    End Function

    Private Function TestPlanHCI() As Integer

        TestPlanHCI = FAIL

        ' TestDMDutMode runs only when the master is not a GEMINI chip, and TestDMInquiry below
        ' only when the slave is not. A skip is logged as a warning and does not count as a
        ' failure.
        If master.ChipType <> BCTypes.GEMINI Then
            If RunTest(TestDMDutMode(), 1, "TestDMDutMode", True) <> PASS Then Exit Function
        Else
            Log("WARNING: Skipped TestDMDutMode as chip doesn't support it")
        End If

        If slave.ChipType <> BCTypes.GEMINI Then
            If RunTest(TestDMInquiry(), 1, "TestDMInquiry", True) <> PASS Then Exit Function
        Else
            Log("WARNING: Skipped TestDMInquiry as chip doesn't support it")
        End If

        If RunTest(TestHCIInquiry(), 1, "TestHCIInquiry", True) <> PASS Then Exit Function

        If RunTest(TestHCIConnection(), 1, "TestHCIConnection", True) <> PASS Then Exit Function

        ' The EDR connection test needs both chips at or above BC5MM, so it relies on the order of
        ' the BCTypes values. With a single below BC5MM, the test is silently skipped.
        If master.ChipType >= BCTypes.BC5MM And slave.ChipType >= BCTypes.BC5MM Then
            If RunTest(TestHciEdrConnection(), 1, "TestHciEdrConnection", True) <> PASS Then Exit Function
        End If

        If RunTest(TestHCIConnectionNoInq(), 1, "TestHCIConnectionNoInq", True) <> PASS Then Exit Function

        If RunTest(TestHCISendACLData(), 1, "TestHCISendACLData", True) <> PASS Then Exit Function

        TestPlanHCI = PASS

    End Function



#End Region
#Region "Audio wrapper"

    ''' <summary>
    ''' Opens only the master, runs the audio plan, and closes the master, turning the result into
    ''' FAIL if the close fails.
    ''' </summary>
    Public Function TestPlanAudioWrapper() As Integer

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> PASS Then Exit Function

        Log(STR_SEPARATOR)
        TestPlanAudioWrapper = TestPlanAudio()

        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> PASS Then TestPlanAudioWrapper = FAIL

    End Function

    ''' <summary>
    ''' Plays PCM tones on the master with a one-second pause between commands. Stereo tone, and
    ''' codec loopback except on BC7FM and BC7FMPur, run only on chips with stereo audio. The
    ''' per-interface tones need fwRev at least _383x, and interface 1 also needs dual PCM. A warm
    ''' reset ends the plan.
    ''' </summary>
    Private Function TestPlanAudio() As Integer

        TestPlanAudio = FAIL

        If ChipHasStereoAudio(master.ChipType) Then

            If RunTest(radiotestPcmToneStereo(master.Handle, 2, 6, 0, 0), 1, "radiotestPcmToneStereo", False) <> PASS Then Exit Function
            Threading.Thread.Sleep(1000)

            If master.ChipType <> BCTypes.BC7FM And master.ChipType <> BCTypes.BC7FMPur Then
                ' The loopback is requested at 44100, the common audio sample rate.
                If RunTest(radiotestStereoCodecLB(master.Handle, 44100, 0), 1, "radiotestStereoCodecLB", False) <> PASS Then Exit Function
            End If

        End If

        Threading.Thread.Sleep(1000)
        If RunTest(radiotestPcmTone(master.Handle, 2, 6, 0), 1, "radiotestPcmTone", False) <> PASS Then Exit Function
        Threading.Thread.Sleep(1000)

        If fwRev >= FWRevisions._383x Then
            If RunTest(radiotestPcmToneIf(master.Handle, 2, 6, 0, 0), 1, "radiotestPcmToneIf(1)", False) <> PASS Then Exit Function
            Threading.Thread.Sleep(1000)
            If ChipHasDualPcm(master.ChipType) Then
                If RunTest(radiotestPcmToneIf(master.Handle, 2, 6, 0, 1), 1, "radiotestPcmToneIf(2)", False) <> PASS Then Exit Function
            End If
        End If

        Threading.Thread.Sleep(1000)
        ' The warm reset must succeed for the plan to pass, so a chip that will not reset fails
        ' the audio plan even when every tone step passed.
        If RunTest(bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset", False) <> PASS Then Exit Function

        TestPlanAudio = PASS

    End Function

    ''' <summary>
    ''' Runs the internal PCM loopback. On firmware from _383x onward it also loops back per
    ''' interface, on interface 0 and, for dual-PCM chips, on interface 1. The plan ends with a warm
    ''' reset. Any failure jumps to theExit, which still closes the master.
    ''' </summary>
    Public Function TestPlanPcmLb() As Integer

        TestPlanPcmLb = FAIL

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> PASS Then Exit Function

        Log(STR_SEPARATOR)

        If RunTest(radiotestPcmLb(master.Handle, 1), 1, "radiotestPcmLb", False) <> PASS Then GoTo theExit

        If fwRev >= FWRevisions._383x Then
            If RunTest(radiotestPcmLbIf(master.Handle, 1, 0), 1, "radiotestPcmLbIf(1)", False) <> PASS Then GoTo theExit
            If ChipHasDualPcm(master.ChipType) Then
                If RunTest(radiotestPcmLbIf(master.Handle, 1, 1), 1, "radiotestPcmLbIf(2)", False) <> PASS Then GoTo theExit
            End If
        End If

        If RunTest(bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset", False) <> PASS Then GoTo theExit

        TestPlanPcmLb = PASS

theExit:
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> PASS Then TestPlanPcmLb = FAIL
    End Function

    ''' <summary>
    ''' Follows the same structure as TestPlanPcmLb, but uses the external loopback calls, on
    ''' interface 0 and then on interface 1 for dual-PCM chips.
    ''' </summary>
    Public Function TestPlanPcmExtLb() As Integer

        TestPlanPcmExtLb = FAIL

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> PASS Then Exit Function

        Log(STR_SEPARATOR)

        If RunTest(radiotestPcmExtLb(master.Handle, 1), 1, "radiotestPcmExtLb", False) <> PASS Then GoTo theExit

        If fwRev >= FWRevisions._383x Then
            If RunTest(radiotestPcmExtLbIf(master.Handle, 1, 0), 1, "radiotestPcmExtLbIf(1)", False) <> PASS Then GoTo theExit
            If ChipHasDualPcm(master.ChipType) Then
                If RunTest(radiotestPcmExtLbIf(master.Handle, 1, 1), 1, "radiotestPcmExtLbIf(2)", False) <> PASS Then GoTo theExit
            End If
        End If

        If RunTest(bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset", False) <> PASS Then GoTo theExit

        TestPlanPcmExtLb = PASS

theExit:
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> PASS Then TestPlanPcmExtLb = FAIL
    End Function

    ''' <summary>
    ''' Runs the PCM input timing test, and the per-interface variant when the firmware allows. The
    ''' second interface is passed 5 where the other two calls pass 4. Failures jump to theExit so
    ''' the master is always closed.
    ''' </summary>
    Public Function TestPlanPcmTimingIn() As Integer

        TestPlanPcmTimingIn = FAIL

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> PASS Then Exit Function

        Log(STR_SEPARATOR)

        If RunTest(radiotestPcmTimingIn(master.Handle, 4, 0), 1, "radiotestPcmTimingIn", False) <> PASS Then GoTo theExit

        If fwRev >= FWRevisions._383x Then
            If RunTest(radiotestPcmTimingInIf(master.Handle, 4, 0, 0), 1, "radiotestPcmTimingInIf(1)", False) <> PASS Then GoTo theExit
            If ChipHasDualPcm(master.ChipType) Then
                If RunTest(radiotestPcmTimingInIf(master.Handle, 5, 0, 1), 1, "radiotestPcmTimingInIf(2)", False) <> PASS Then GoTo theExit
            End If
        End If

        If RunTest(bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset", False) <> PASS Then GoTo theExit

        TestPlanPcmTimingIn = PASS

theExit:
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> PASS Then TestPlanPcmTimingIn = FAIL
    End Function

#End Region
#Region "Radiotest wrapper"
    ''' <summary>
    ''' Opens the master and slave in that order, closing the master if the slave fails to open. It
    ''' then runs the radio test plan and closes the slave before the master.
    ''' </summary>
    Public Function TestPlanRadiotestWrapper() As Integer

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> PASS Then Exit Function

        If RunTest(NewConnection(slave), 1, "initTestEngine", False) <> PASS Then
            CloseConnection(master)
            Exit Function
        End If

        Log(STR_SEPARATOR)
        TestPlanRadiotestWrapper = TestPlanRadiotest()

        If RunTest(CloseConnection(slave), 1, "closeTestEngine", False) <> PASS Then TestPlanRadiotestWrapper = FAIL

        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> PASS Then TestPlanRadiotestWrapper = FAIL

    End Function

    ''' <summary>
    ''' Runs the radio tests in sequence, from TestRadio to TestCfgHoppingSeq, and stops at the
    ''' first failure with the result still FAIL. The jumps to the empty theExit label behave the
    ''' same as exiting.
    ''' </summary>
    Private Function TestPlanRadiotest() As Integer

        TestPlanRadiotest = FAIL

        If RunTest(TestRadio(), 1, "TestRadio", True) <> PASS Then Exit Function

        If RunTest(TestRxstart1(), 1, "TestRxstart1", True) <> PASS Then _
            GoTo theExit

        If RunTest(TestBer1(), 1, "TestBer1", True) <> PASS Then _
            GoTo theExit

        If RunTest(TestBer2(), 1, "TestBer2", True) <> PASS Then _
            GoTo theExit

        If RunTest(TestBerLoopback(), 1, "TestBerLoopback", True) <> PASS Then _
            GoTo theExit

        If RunTest(TestRxData1(), 1, "TestRxData1", True) <> PASS Then _
            GoTo theExit

        If RunTest(TestRxData2(), 1, "TestRxData2", True) <> PASS Then _
            GoTo theExit

        If RunTest(TestOutputPower(), 1, "TestOutputPower", True) <> PASS Then _
            GoTo theExit

        If RunTest(TestCfgHoppingSeq(), 1, "TestCfgHoppingSeq", True) <> PASS Then _
            GoTo theExit

        TestPlanRadiotest = PASS

theExit:

    End Function
#End Region
#Region "ACL data wrapper"

    ''' <summary>
    ''' Uses the same two-device open and close pattern as the HCI and radio test wrappers around
    ''' TestPlanAclData. A failed close of either device turns the result into FAIL.
    ''' </summary>
    Public Function TestPlanAclDataWrapper() As Integer

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> PASS Then Exit Function

        If RunTest(NewConnection(slave), 1, "initTestEngine", False) <> PASS Then
            CloseConnection(master)
            Exit Function
        End If

        Log(STR_SEPARATOR)
        TestPlanAclDataWrapper = TestPlanAclData()

        If RunTest(CloseConnection(slave), 1, "closeTestEngine", False) <> PASS Then TestPlanAclDataWrapper = FAIL

        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> PASS Then TestPlanAclDataWrapper = FAIL

    End Function


#End Region
End Class
