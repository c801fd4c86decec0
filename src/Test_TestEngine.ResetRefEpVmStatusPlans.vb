' Runs test plans against a chip through the master connection, and through a slave connection too
' for the BLE plan. Each plan returns 1 on a pass and 0 otherwise, using the function-name
' assignment with Exit Function, so any early exit leaves 0. The public wrappers open the
' connection, run one private plan through RunTest, and close again. A failed close turns a
' passing result into 0. Every step goes through RunTest or RunTestBccmd and the plan stops at the
' first step that does not give 1, while wrong read-back values also call IncrementFailures.
Imports System.Text
Imports System.Threading

Partial Class Test_TestEngine
    Inherits Test

#Region "Private Constants & enums"
#End Region

#Region "Private Data Members"
#End Region

#Region "Private Methods For Test Plans"
    Private Function TestPlanWarmReset() As Integer
        ' The result stays 0 until every check below has passed, so each Exit Function reports a
        ' failure.
        TestPlanWarmReset = 0

        Dim xtalChanged As Boolean = False
        Dim pskeyUsr0Written As UInt16
        Dim pskeyUsr0Read As UInt16
        ' The buffer holds two words but only element 0 is used, and it is reused for every write
        ' and read below.
        Dim readVal(1) As UInt16
        Dim psLayer As UInt16

        ' PSKEY_XTAL_FREQ is written only when this read over PS_STORES_TIFR returns 0.
        ' xtalChanged records that case, so the read-back after reset is checked only for a value
        ' this plan wrote itself.
        If psRead(master.Handle, PSKEY_XTAL_FREQ, PS_STORES_TIFR, 1, readVal, psLayer) = 0 Then
            xtalChanged = True
            readVal(0) = 26000
            If RunTest(psWrite(master.Handle, PSKEY_XTAL_FREQ, PS_STORES_T, 1, readVal), 1, "psWrite", False) <> 1 Then
                Exit Function
            End If
            Log("Wrote PSKEY_XTAL_FREQ value = " & CStr(26000) + " to RAM layer")
        End If

        ' When the key reads back with 1 over PS_STORES_TIF it is cleared there first, so any
        ' earlier value is gone before the fresh write below.
        If psRead(master.Handle, PSKEY_USR0, PS_STORES_TIF, 1, readVal, psLayer) = 1 Then
            If RunTest(psClear(master.Handle, PSKEY_USR0, PS_STORES_TIF), 1, "psClear", False) <> 1 Then
                Exit Function
            End If
            Log("Cleared PSKEY_USR0")
        End If

        pskeyUsr0Written = &H1234
        readVal(0) = pskeyUsr0Written
        If RunTest(psWrite(master.Handle, PSKEY_USR0, PS_STORES_T, 1, readVal), 1, "psWrite", False) <> 1 Then
            Exit Function
        End If
        Log("Wrote PSKEY_USR0 value = " & CStr(pskeyUsr0Written) + " to RAM layer")

        ' Waits 2 seconds between the RAM write and the warm reset request.
        Thread.Sleep(2000)
        If RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1 Then
            Exit Function
        End If

        ' After the warm reset the key is read from PS_STORES_T, the same store the write used. A
        ' read that fails only logs and exits, while a value that differs also counts a failure.
        If RunTest(psRead(master.Handle, PSKEY_USR0, PS_STORES_T, 1, readVal, psLayer), 1, "psRead", False) <> 1 Then
            Log("Error: PSKEY_USR0 did not persist")
            Exit Function
        Else
            ' The value is copied out of readVal here because the PSKEY_XTAL_FREQ read below
            ' overwrites readVal(0).
            pskeyUsr0Read = readVal(0)
            Log("Read PSKEY_USR0 value = " & CStr(pskeyUsr0Read) + " from RAM layer")
            If Not (pskeyUsr0Read = pskeyUsr0Written) Then
                Log("Error: Value of PSKEY_USR0 did not persist")
                IncrementFailures()
                Exit Function
            End If
        End If

        If xtalChanged Then
            If RunTest(psRead(master.Handle, PSKEY_XTAL_FREQ, PS_STORES_T, 1, readVal, psLayer), 1, "psRead", False) <> 1 Then
                Log("Error: PSKEY_XTAL_FREQ did not persist")
                Exit Function
            End If
            Dim pskeyXtalFreqRead = readVal(0)
            Log("Read PSKEY_XTAL_FREQ value = " & CStr(pskeyXtalFreqRead) + " from RAM layer")
            ' Compared with the literal 26000, the same value written when xtalChanged was set.
            If Not (pskeyXtalFreqRead = 26000) Then
                Log("Error: Value of PSKEY_XTAL_FREQ did not persist")
                IncrementFailures()
                Exit Function
            End If
        End If

        ' Reached only when the USR0 value, and the crystal value if one was written, came back
        ' unchanged after the reset.
        TestPlanWarmReset = 1

    End Function

    ''' <summary>
    ''' Opens the master connection, runs the plan and closes again. If the open fails nothing is
    ''' closed and 0 is returned. The plan's RunTest result becomes the return value, and a failed
    ''' close forces it back to 0 even when the plan passed.
    ''' </summary>
    Public Function TestPlanPsSpiReliabilityWrapper() As Integer
        TestPlanPsSpiReliabilityWrapper = 0

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then
            Exit Function
        End If

        TestPlanPsSpiReliabilityWrapper = RunTest(TestPlanPsSpiReliability(), 1, "TestPlanPsSpiReliability", False)

        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanPsSpiReliabilityWrapper = 0

    End Function
    ''' <summary>
    ''' Writes two words to PSKEY_USR0 through PS_STORES_I and reads them back through
    ''' PS_STORES_IFR. A pass needs both words to match and a cold reset to follow.
    ''' </summary>
    Private Function TestPlanPsSpiReliability() As Integer
        TestPlanPsSpiReliability = 0

        ' Write Some PS
        Dim writeVal(2) As UInt16
        ' writeVal has three elements, since VB array bounds are inclusive, but the count passed
        ' to psWrite is 2, so only elements 0 and 1 are written.
        writeVal(0) = 123
        writeVal(1) = 456
        If RunTest(psWrite(master.Handle, PSKEY_USR0, PS_STORES_I, 2, writeVal), 1, "psWrite", False) <> 1 Then
            Exit Function
        End If

        ' Read it
        Dim readVal(2) As UInt16
        Dim psLayer As UInt16
        ' readVal also has three elements, and only the two requested words are compared below.
        If RunTest(psRead(master.Handle, PSKEY_USR0, PS_STORES_IFR, 2, readVal, psLayer), 1, "psRead", False) <> 1 Then
            Exit Function
        End If


        ' Check They're The Same
        If readVal(0) <> writeVal(0) Or readVal(1) <> writeVal(1) Then
            Log("Data read doesn't match write")
            IncrementFailures()
            Exit Function
        End If

        ' Cold Reset
        If RunTestBccmd(master.Handle, bccmdSetColdReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetColdReset") <> 1 Then
            Exit Function
        End If

        ' No read-back is done after the cold reset, so the plan passes once the reset request
        ' succeeds.
        TestPlanPsSpiReliability = 1

    End Function

    ''' <summary>
    ''' Same open, run, close pattern as the other wrappers; a failed close zeroes the result.
    ''' </summary>
    Public Function TestPlanHCIReadRemoteNameRequestWrapper() As Integer
        TestPlanHCIReadRemoteNameRequestWrapper = 0

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then
            Exit Function
        End If

        TestPlanHCIReadRemoteNameRequestWrapper = RunTest(TestHCIReadRemoteNameRequest(), 1, "TestHCIReadRemoteNameRequest", False)

        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanHCIReadRemoteNameRequestWrapper = 0

    End Function

    ''' <summary>
    ''' Inquires for up to 10 devices and asks each one for its name. At least one
    ''' name must be returned.
    ''' </summary>
    Private Function TestHCIReadRemoteNameRequest() As Integer
        TestHCIReadRemoteNameRequest = 0

        ' Two elements, of which only element 0 is sent, with a count of 1.
        Dim pskeyNotAllowed(1) As UInt16
        pskeyNotAllowed(0) = 0
        ' The warm reset below follows this write, so the inquiry runs on a chip restarted with
        ' PSKEY_ONCHIP_HCI_CLIENT set to 0.
        If RunTest(psWrite(master.Handle, PSKEY_ONCHIP_HCI_CLIENT, PS_STORES_I, 1, pskeyNotAllowed), 1, "psWrite", False) <> 1 Then
            Exit Function
        End If

        ' Warm Reset
        If RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1 Then
            Exit Function
        End If

        ' Initialise
        Const MAX_INQUIRY_RESULTS As UInt16 = 10
        ' With an inclusive bound of 10, each array holds 11 entries, which covers the 10 results
        ' hciGetInquiryResults is allowed to return.
        Dim lap(MAX_INQUIRY_RESULTS) As UInt32
        Dim uap(MAX_INQUIRY_RESULTS) As Byte
        Dim nap(MAX_INQUIRY_RESULTS) As UInt16
        Dim clockOffset(MAX_INQUIRY_RESULTS) As UInt16
        Dim numResponses As UInt32
        ' One StringBuilder with capacity 250 is reused for every device, so each name is logged
        ' straight after its own request.
        Dim localName As New StringBuilder(250)
        Dim namesFound As Integer = 0

        ' Inquiry
        Log("Inquiring...")
        ' The inquiry is capped at MAX_INQUIRY_RESULTS and uses GIAC. The results are fetched by a
        ' separate call afterwards.
        If RunTest(hciInquiry(master.Handle, MAX_INQUIRY_RESULTS, 0, GIAC), 1, "hciInquiry", False) <> 1 Then
            Exit Function
        End If

        ' Get Inquiry Results
        If RunTest(hciGetInquiryResults(master.Handle, _
                                        lap, uap, _
                                        nap, clockOffset, _
                                        MAX_INQUIRY_RESULTS, numResponses), 1, "hciGetInquiryResults", False) <> 1 Then
            Exit Function
        End If
        Log("Number of devices returned = " & CStr(numResponses))

        ' numResponses is UInt32 and 1 is Integer, so the subtraction is done as Long. With 0
        ' responses the range is 0 To -1 and the loop does not run, which leaves namesFound at 0
        ' and fails the plan.
        For index As Integer = 0 To (numResponses - 1)
            Log("Device" + index.ToString + " lap " + lap(index).ToString + " uap " + uap(index).ToString + " nap " + CStr(nap(index)))
            ' The lap, uap, nap and clockOffset of entry index come from the same inquiry result.
            ' A refused request is only logged, so one unnamed device does not fail the plan.
            If RunTest(hciReadRemoteNameRequest(master.Handle, lap(index), uap(index), nap(index), 0, 0, clockOffset(index), localName), 1, "hciReadRemoteNameRequest", False) <> 1 Then
                Log("Failed to get name (device may have said no)")
            Else
                namesFound += 1
                Log("Name = " & localName.ToString)
            End If
        Next

        ' The plan passes if at least one device answered. For example, 3 devices with 1 name
        ' returned gives namesFound = 1 and a pass.
        If namesFound = 0 Then
            Log("ERROR: Didn't get the name of any device")
            IncrementFailures()
            Exit Function
        End If

        TestHCIReadRemoteNameRequest = 1

    End Function

    ''' <summary>
    ''' Same open, run, close pattern; the helper result is lost if closing the master fails.
    ''' </summary>
    Public Function TestPlanRefEpHelpersWrapper() As Integer
        TestPlanRefEpHelpersWrapper = 0

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then
            Exit Function
        End If

        TestPlanRefEpHelpersWrapper = RunTest(TestRefEpHelpers(), 1, "TestRefEpHelpers", False)

        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanRefEpHelpersWrapper = 0

    End Function

    ''' <summary>
    ''' Exercises the reference-endpoint calibration helpers in a fixed order. It loads with no
    ''' file, does lookups inside the table, saves and reloads the file, then makes lookups outside
    ''' the table that must return 0.
    ''' </summary>
    Private Function TestRefEpHelpers() As Integer
        TestRefEpHelpers = 0

        ' Deleting the dump first means the load below always runs against a missing file,
        ' whatever an earlier run left behind.
        If System.IO.File.Exists("refEpCalDump.txt") Then
            System.IO.File.Delete("refEpCalDump.txt")
        End If

        ' Read a (possibly non-existent) cal file
        If RunTest(refEpLoadCalDataFile(master.Handle, "refEpCalDump.txt"), 0, "refEpLoadCalDataFile", False) <> 1 Then
            Exit Function
        End If

        ' Read an RSSI value (in a specific range)
        Dim frequency As UInt16 = 2440
        Dim rssiRaw As Double = 60.5
        Dim rssiDbm As Double
        If RunTest(refEpGetRssiDbm(master.Handle, frequency, rssiRaw, rssiDbm), 1, "refEpGetRssiDbm", False) <> 1 Then
            Exit Function
        End If
        Log("Frequency = " & frequency.ToString & " MHz")
        Log("Raw value = " & rssiRaw.ToString)
        Log("RSSI = " & rssiDbm.ToString("0.00") & " dBm")

        ' Read a PA level
        Dim powerIn As Double = -10.0
        Dim powerOut As Double
        Dim intPa As UInt16
        If RunTest(refEpGetPaLevel(master.Handle, frequency, powerIn, intPa, powerOut), 1, "refEpGetPaLevel", False) <> 1 Then
            Exit Function
        End If
        Log("Frequency = " & frequency.ToString & " MHz")
        Log("Power In = " & powerIn.ToString & " dBm")
        Log("intPa = " & intPa.ToString)
        Log("power = " & powerOut.ToString & " dBm")

        ' Save it
        If RunTest(refEpWriteCalDataFile(master.Handle, "refEpCalDump.txt"), 1, "refEpWriteCalDataFile", False) <> 1 Then
            Exit Function
        End If

        ' Reload it
        If RunTest(refEpLoadCalDataFile(master.Handle, "refEpCalDump.txt"), 1, "refEpLoadCalDataFile", False) <> 1 Then
            Exit Function
        End If

        ' Read off end of table
        Dim frequencyOffEnd As UInt16 = 2300
        ' rssiRaw is still 60.5 here, so only the frequency, 2300 instead of 2440, is outside the
        ' table.
        If RunTest(refEpGetRssiDbm(master.Handle, frequencyOffEnd, rssiRaw, rssiDbm), 0, "refEpGetRssiDbm", False) <> 1 Then
            Exit Function
        End If

        ' Read off end of table
        Dim rssiOffEnd As Double = 200.0
        ' Here the frequency is back at 2440 and only the raw value of 200.0 is out of range.
        If RunTest(refEpGetRssiDbm(master.Handle, frequency, rssiOffEnd, rssiDbm), 0, "refEpGetRssiDbm", False) <> 1 Then
            Exit Function
        End If

        ' Read off end of table
        If RunTest(refEpGetPaLevel(master.Handle, frequencyOffEnd, powerIn, intPa, powerOut), 0, "refEpGetPaLevel", False) <> 1 Then
            Exit Function
        End If

        ' Read off end of table
        powerIn = 20.0
        If RunTest(refEpGetPaLevel(master.Handle, frequency, powerIn, intPa, powerOut), 0, "refEpGetPaLevel", False) <> 1 Then
            Exit Function
        End If

        ' Read off end of table
        powerIn = -40.0
        If RunTest(refEpGetPaLevel(master.Handle, frequency, powerIn, intPa, powerOut), 0, "refEpGetPaLevel", False) <> 1 Then
            Exit Function
        End If

        TestRefEpHelpers = 1

    End Function

    ''' <summary>
    ''' Same open, run, close pattern for the VM status plan.
    ''' </summary>
    Public Function TestPlanVmStatusWrapper() As Integer
        TestPlanVmStatusWrapper = 0

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then
            Exit Function
        End If

        TestPlanVmStatusWrapper = RunTest(TestVmStatus(), 1, "TestVmStatus", False)

        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanVmStatusWrapper = 0

    End Function

    ''' <summary>
    ''' Corrupts the Bluetooth address and the feature-map key in turn, warm-resets after each
    ''' change, and checks the firmware's status and exit code. The original values are restored at
    ''' the end, also when a check fails once they have been changed.
    ''' </summary>
    Private Function TestVmStatus() As Integer
        TestVmStatus = 0

        Dim lap As UInt32
        Dim uap As Byte
        Dim nap As UInt16
        ' The address read here is the one restored at the end. lap_h, uap_h and nap_h keep it
        ' while nap is altered.
        If RunTest(psReadBdAddr(master.Handle, lap, uap, nap), 1, "psReadBdAddr", False) <> 1 Then
            Exit Function
        End If

        Dim lap_h As UInt32 = lap
        Dim uap_h As Byte = uap
        Dim nap_h As UInt16 = nap
        ' Not flips all 16 bits of nap, for example &H0002 becomes &HFFFD. lap and uap are left as
        ' read, and this altered address is the one written in both invalid-address cases.
        nap = Not nap

        ' Both arrays have five elements, but psReadUsrValue and psWriteUsrValue only ever use 4
        ' words of user key 15.
        Dim pskeyBuffer() As UInt16 = New UInt16(4) {}
        Dim pskeyBackup() As UInt16 = New UInt16(4) {}
        Dim num As UInt16

        If RunTest(psReadUsrValue(master.Handle, 15, 4, num, pskeyBuffer), 1, "psReadUsrValue", False) <> 1 Then
            Exit Function
        End If

        ' Only a 4-word key is accepted. This check and the one on word 3 run before anything is
        ' changed, so a failure here needs no restore.
        If num <> 4 Then
            Log("Error: Feature map PSKEY does not contain the expected number of words(" + 4.ToString + ")")
            IncrementFailures()
            Exit Function
        End If

        If pskeyBuffer(3) <> 9120 Then
            Log("Error: Feature map PSKEY is not in the expected initial state (for 2mic CVC)")
            IncrementFailures()
            Exit Function
        End If


        ' Clone copies the UInt16 values, so later edits to pskeyBuffer(3) do not touch
        ' pskeyBackup. This replaces the array allocated at its declaration.
        pskeyBackup = CType(pskeyBuffer.Clone(), UInt16())


        Dim vmStatus As UInt16
        Dim vmExit As UInt16
        ' Baseline check before any change: status must be 4 and exit code 1. A failure exits
        ' directly, since nothing has been written yet.
        If RunTest(bccmdGetVmStatus(master.Handle, vmStatus, vmExit), 1, "bccmdGetVmStatus", False) <> 1 Then
            Exit Function
        End If
        Log("VM Status = " & vmStatus.ToString)
        If vmStatus = 4 Then
            If vmExit = 1 Then
                Log("Exit Code = " & vmExit.ToString)
            Else
                Log("FAILED. Expected exit code " & 1.ToString & ", got " & vmExit.ToString)
                IncrementFailures()
                Exit Function
            End If
        Else
            Log("FAILED. Expected status " & 4.ToString & ", got " & vmStatus.ToString)
            IncrementFailures()
            Exit Function
        End If

        ' Write an invalid BT_ADDRESS
        If RunTest(psWriteBdAddr(master.Handle, lap, uap, nap), 1, "psWriteBdAddr", False) <> 1 Then
            GoTo restore
        End If
        If RunTest(bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset", False) <> 1 Then
            GoTo restore
        End If
        ' The status is read only after the warm reset and a further 2 second wait.
        Thread.Sleep(2000)

        ' Now check that the status is boot mode with exit code 2

        If RunTest(bccmdGetVmStatus(master.Handle, vmStatus, vmExit), 1, "bccmdGetVmStatus", False) <> 1 Then
            GoTo restore
        End If
        Log("VM Status = " & vmStatus.ToString)
        If vmStatus = 4 Then
            If vmExit = 2 Then
                Log("Exit Code = " & vmExit.ToString)
            Else
                Log("FAILED. Expected exit code " & 2.ToString & ", got " & vmExit.ToString)
                IncrementFailures()
                GoTo restore
            End If
        Else
            Log("FAILED. Expected status " & 4.ToString & ", got " & vmStatus.ToString)
            IncrementFailures()
            GoTo restore
        End If

        ' Write a valid BT_ADDRESS
        If RunTest(psWriteBdAddr(master.Handle, lap_h, uap_h, nap_h), 1, "psWriteBdAddr", False) <> 1 Then
            GoTo restore
        End If

        ' Break the feature masks

        pskeyBuffer(3) = 8864
        If RunTest(psWriteUsrValue(master.Handle, 15, 4, pskeyBuffer), 1, "psWriteUsrValue", False) <> 1 Then
            GoTo restore
        End If

        If RunTest(bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset", False) <> 1 Then
            GoTo restore
        End If
        Thread.Sleep(2000)

        If RunTest(bccmdGetVmStatus(master.Handle, vmStatus, vmExit), 1, "bccmdGetVmStatus", False) <> 1 Then
            GoTo restore
        End If
        Log("VM Status = " & vmStatus.ToString)
        If vmStatus = 4 Then
            If vmExit = 1 Then
                Log("Exit Code = " & vmExit.ToString)
            Else
                Log("FAILED. Expected exit code " & 1.ToString & ", got " & vmExit.ToString)
                IncrementFailures()
                GoTo restore
            End If
        Else
            Log("FAILED. Expected status " & 4.ToString & ", got " & vmStatus.ToString)
            IncrementFailures()
            GoTo restore
        End If

        ' Write an invalid BT_ADDRESS
        If RunTest(psWriteBdAddr(master.Handle, lap, uap, nap), 1, "psWriteBdAddr", False) <> 1 Then
            GoTo restore
        End If
        If RunTest(bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset", False) <> 1 Then
            GoTo restore
        End If
        Thread.Sleep(2000)

        ' Now check that the status is boot mode with exit code 2

        If RunTest(bccmdGetVmStatus(master.Handle, vmStatus, vmExit), 1, "bccmdGetVmStatus", False) <> 1 Then
            GoTo restore
        End If
        Log("VM Status = " & vmStatus.ToString)
        If vmStatus = 4 Then
            If vmExit = 2 Then
                Log("Exit Code = " & vmExit.ToString)
            Else
                Log("FAILED. Expected exit code " & 2.ToString & ", got " & vmExit.ToString)
                IncrementFailures()
                GoTo restore
            End If
        Else
            Log("FAILED. Expected status " & 4.ToString & ", got " & vmStatus.ToString)
            IncrementFailures()
            GoTo restore
        End If

        ' Write a valid BT_ADDRESS
        If RunTest(psWriteBdAddr(master.Handle, lap_h, uap_h, nap_h), 1, "psWriteBdAddr", False) <> 1 Then
            GoTo restore
        End If

        ' Break the number of features

        pskeyBuffer(3) = 8352
        If RunTest(psWriteUsrValue(master.Handle, 15, 4, pskeyBuffer), 1, "psWriteUsrValue", False) <> 1 Then
            GoTo restore
        End If

        If RunTest(bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset", False) <> 1 Then
            GoTo restore
        End If
        Thread.Sleep(2000)

        If RunTest(bccmdGetVmStatus(master.Handle, vmStatus, vmExit), 1, "bccmdGetVmStatus", False) <> 1 Then
            GoTo restore
        End If
        Log("VM Status = " & vmStatus.ToString)
        If vmStatus = 4 Then
            If vmExit = 3 Then
                Log("Exit Code = " & vmExit.ToString)
            Else
                Log("FAILED. Expected exit code " & 3.ToString & ", got " & vmExit.ToString)
                IncrementFailures()
                GoTo restore
            End If
        Else
            Log("FAILED. Expected status " & 4.ToString & ", got " & vmStatus.ToString)
            IncrementFailures()
            GoTo restore
        End If

        ' Try witha mixture of errors

        pskeyBuffer(3) = 8608
        If RunTest(psWriteUsrValue(master.Handle, 15, 4, pskeyBuffer), 1, "psWriteUsrValue", False) <> 1 Then
            GoTo restore
        End If

        If RunTest(bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset", False) <> 1 Then
            GoTo restore
        End If
        Thread.Sleep(2000)

        If RunTest(bccmdGetVmStatus(master.Handle, vmStatus, vmExit), 1, "bccmdGetVmStatus", False) <> 1 Then
            GoTo restore
        End If
        Log("VM Status = " & vmStatus.ToString)
        If vmStatus = 4 Then
            If vmExit = 3 Then
                Log("Exit Code = " & vmExit.ToString)
            Else
                Log("FAILED. Expected exit code " & 3.ToString & ", got " & vmExit.ToString)
                IncrementFailures()
                GoTo restore
            End If
        Else
            Log("FAILED. Expected status " & 4.ToString & ", got " & vmStatus.ToString)
            IncrementFailures()
            GoTo restore
        End If

        ' Restore everything to factory state, also after a failed step above, which comes here
        ' with the result still 0

        TestVmStatus = 1
' Reached both after a pass, with the result 1, and from any GoTo, with the result 0. No warm
' reset follows the restore writes.
restore:
        If RunTest(psWriteBdAddr(master.Handle, lap_h, uap_h, nap_h), 1, "psWriteBdAddr", False) <> 1 Then
            ' A failed address restore returns 0 at once, so the feature key write below is not
            ' attempted.
            TestVmStatus = 0
            Exit Function
        End If
        ' pskeyBackup, not pskeyBuffer, is written, because pskeyBuffer(3) may still hold a
        ' broken value.
        If RunTest(psWriteUsrValue(master.Handle, 15, 4, pskeyBackup), 1, "psWriteUsrValue", False) <> 1 Then
            TestVmStatus = 0
            Exit Function
        End If

    End Function
#End Region

#Region "TestPlanBLEWrapper"
    ''' <summary>
    ''' Opens both master and slave before running the BLE plan. If the slave open fails, master is
    ''' closed without checking that close.
    ''' </summary>
    Public Function TestPlanBLEWrapper() As Integer
        TestPlanBLEWrapper = 0

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then
            Exit Function
        End If

        If RunTest(NewConnection(slave), 1, "initTestEngine", False) <> 1 Then
            CloseConnection(master)
            Exit Function
        End If

        Log(STR_SEPARATOR)

        ' And and Or here evaluate every operand. The plan is rejected when either chip is neither
        ' LEO nor GEMINI; for example, a LEO master with a slave of another type makes the second
        ' clause true.
        If ((master.ChipType <> BCTypes.LEO) And (master.ChipType <> BCTypes.GEMINI)) Or _
           ((slave.ChipType <> BCTypes.LEO) And (slave.ChipType <> BCTypes.GEMINI)) Then
            Log("ERROR: Chip types not supported for this test plan")
            IncrementFailures()
            CloseConnection(slave)
            CloseConnection(master)
            Exit Function
        End If

        ' Do The Test
        TestPlanBLEWrapper = TestPlanBLE()

        ' Both connections are closed even if the first close fails, and either failure sets the
        ' result to 0.
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanBLEWrapper = 0
        If RunTest(CloseConnection(slave), 1, "closeTestEngine", False) <> 1 Then TestPlanBLEWrapper = 0

    End Function
#End Region


End Class
