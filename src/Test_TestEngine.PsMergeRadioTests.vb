' Exercises a master device's persistent store and radio, and resets both master and slave. Each
' test passes every device call through RunTest (or RunTestBccmd) with the return code it expects.
' Any result other than 1 from that check ends the function early, so it returns the default 0.
' Only a full run of checks sets pass to 1. TestPSWriteBdAddr puts the saved address back after
' its round trip. TestPSMerge clears the store and leaves the merged values on the device.
Imports System.IO

Partial Friend Class Test_TestEngine
    Inherits Test

    Private Function TestPSWriteBdAddr() As Integer
        Dim pass As Integer = 0
        Dim bdaddrRead As BdAddr = New BdAddr(0, 0, 0)
        Dim bdaddrWrite As BdAddr = New BdAddr(0, 0, 0)
        bdaddrWrite.lap = &H123456
        bdaddrWrite.uap = &H9A
        bdaddrWrite.nap = &H0

        ' Reads the current address into master.BtAddr so it can be restored once the round trip
        ' is done.
        If RunTest(psReadBdAddr(master.Handle, master.BtAddr.lap, master.BtAddr.uap, master.BtAddr.nap), 1, "psReadBdAddr", False) <> 1 Then Exit Function

        Log("Saved Address = " & Hex(master.BtAddr.nap) & "-" & Hex(master.BtAddr.uap) & "-" & Hex(master.BtAddr.lap))

        If RunTest(psWriteBdAddr(master.Handle, bdaddrWrite.lap, bdaddrWrite.uap, bdaddrWrite.nap), 1, "psWriteBdAddr", False) <> 1 Then Exit Function

        Log("Written Address = " & Hex(bdaddrWrite.nap) & "-" & Hex(bdaddrWrite.uap) & "-" & Hex(bdaddrWrite.lap))

        'Read the bdaddr back
        If RunTest(psReadBdAddr(master.Handle, bdaddrRead.lap, bdaddrRead.uap, bdaddrRead.nap), 1, "psReadBdAddr", False) <> 1 Then Exit Function

        Log("Read Address = " & Hex(bdaddrRead.nap) & "-" & Hex(bdaddrRead.uap) & "-" & Hex(bdaddrRead.lap))

        ' Restores the saved address before comparing, so a mismatch still leaves the device at
        ' its original address.
        If RunTest(psWriteBdAddr(master.Handle, master.BtAddr.lap, master.BtAddr.uap, master.BtAddr.nap), 1, "psWriteBdAddr", False) <> 1 Then Exit Function

        'now compare addresses, if the same then test passes
        If bdaddrWrite.lap = bdaddrRead.lap And bdaddrWrite.nap = bdaddrRead.nap And bdaddrWrite.uap = bdaddrRead.uap Then
            pass = 1

        Else
            Log("ERROR: Mismatch between write and read values")
            IncrementFailures()

        End If

        Return pass
    End Function

    Private Function TestPSMerge() As Integer
        Dim pass As Integer = 0
        Dim mergedLap As UInt32
        Dim mergedUap As Byte
        Dim mergedNap As UInt16
        Dim usr0 As UInt16
        Dim usr1 As UInt16
        Dim currentUTS As UInt16 = 0
        Dim readUTS As UInt16
        Dim utsData() As UInt16
        Dim usrRead() As UInt16
        Dim usr1Values() As UInt16
        Dim usrLength As UInt16
        Dim match As Boolean
        Dim count As UInt16

        ' Merging the malformed file is expected to return 0. If RunTest does not confirm that,
        ' the rest of the test is skipped and pass stays 0.
        If RunTest(psMergeFromFile(master.Handle, GetTestFilePath("test_bad.psr")), 0, "psMergeFromFile", False) <> 1 Then
            Log("Should have returned error for bad psr file (" & GetTestFilePath("test_bad.psr") & ")")

        Else
            ' Clears the stores so the checks after the merge see only what this test wrote plus
            ' the file's contents.
            If RunTest(psClearAll(master.Handle, PS_STORES_TIF), 1, "psClearAll", False) <> 1 Then Exit Function
            ' The address written here is lap F501, uap 5B, nap 2. The later check expects lap
            ' F507 with the same uap and nap, so the merge must change only the lap.
            If RunTest(psWriteBdAddr(master.Handle, &HF501, &H5B, &H2), 1, "psWriteBdAddr", False) <> 1 Then Exit Function

            currentUTS = &H2
            ' Two elements (indices 0 and 1), but the write passes a length of 1, so only
            ' utsData(0) is written.
            utsData = New UInt16(1) {}
            utsData(0) = currentUTS
            If RunTest(psWriteVerify(master.Handle, &H229, PS_STORES_I, 1, utsData), 1, "psWriteVerify", False) <> 1 Then Exit Function


            ' USR1 is set before the merge and later compared against these same values, so the
            ' merge must leave USR1 untouched.
            usr1Values = New UInt16() {&H1, &H2, &H3, &H4}
            If RunTest(psWriteUsrValue(master.Handle, 1, 4, usr1Values), 1, "psWriteUsrValue", False) <> 1 Then Exit Function

            If RunTest(psMergeFromFile(master.Handle, GetTestFilePath("test.psr")), 1, "psMergeFromFile", False) <> 1 Then Exit Function
            Log("Merged file (" & GetTestFilePath("test.psr") & ")")

            usrLength = 0
            ' The buffer has five slots, but the read asks for four and only indices 0 to 3 are
            ' checked.
            usrRead = New UInt16(4) {}
            If RunTest(psReadUsrValue(master.Handle, 0, 4, usrLength, usrRead), 1, "psReadUsrValue", False) <> 1 Then Exit Function

            currentUTS = &H1
            match = True
            count = 0
            ' The body runs for count 0, 1, 2, 3 while currentUTS steps 1, 2, 3, 4. USR0 must
            ' therefore read back as 1, 2, 3, 4 after the merge.
            Do
                If usrRead(count) <> currentUTS Then match = False
                currentUTS = currentUTS + 1
                count = count + 1
            Loop While count <= 3
            If Not match Then
                Log("Data read after merge was not as expected (USR0)")
                IncrementFailures()
            Else

                ' Reuses usrRead, overwriting the USR0 values already checked.
                If RunTest(psReadUsrValue(master.Handle, 1, 4, usrLength, usrRead), 1, "psReadUsrValue", False) <> 1 Then Exit Function

                match = True
                count = 0
                Do
                    If usrRead(count) <> usr1Values(count) Then match = False
                    count = count + 1
                Loop While count <= 3
                If Not match Then
                    Log("Data read after merge was not as expected (USR1)")
                    IncrementFailures()
                Else

                    ' Reading key 229 from these stores is expected to return 0. The value in
                    ' readUTS is never inspected.
                    If RunTest(psRead(master.Handle, &H229, PS_STORES_TIF, 1, utsData, readUTS), 0, "psRead", False) <> 1 Then
                        Log("Data read after merge was not as expected (PSKEY_DEEP_SLEEP_STATE)")
                    Else

                        If RunTest(psReadBdAddr(master.Handle, mergedLap, mergedUap, mergedNap), 1, "psReadBdAddr", False) <> 1 Then Exit Function

                        ' Any one differing part fails the check. Or evaluates all three
                        ' comparisons.
                        If mergedLap <> &HF507 Or mergedUap <> &H5B Or mergedNap <> 2 Then
                            Log("Data read after merge was not as expected (BdAddr)")
                            IncrementFailures()
                        Else

                            Log("Data read matched data from merge")
                            pass = 1
                        End If
                    End If
                End If

            End If
        End If

        Return pass
    End Function

    Private Function TestRadio() As Integer
        Dim result() As UInt16
        Dim radioFD As Double
        Dim pass As Integer = 0

        ' Without HQ support the test counts a failure and returns 0.
        If Not master.HQSupported Then
            Log("ERROR: HQ support is required for this test")
            IncrementFailures()
            Exit Function

        End If

        ' Eleven slots (indices 0 to 10). The array status fills up to index 9.
        result = New UInt16(10) {}

        If RunTest(get_freq_offset(master.Handle, radioFD, 9), 1, "get_freq_offset", False) <> 1 Then Exit Function
        Log("Frequency Offset = " & radioFD)

        ' The radiotest request is issued before the matching hq call that fills result.
        If RunTest(radiotestRadioStatus(master.Handle), 1, "radiotestRadioStatus", False) <> 1 Then Exit Function
        If RunTest(hqGetRadioStatus(master.Handle, result, 1000), 1, "hqGetRadioStatus", False) <> 1 Then Exit Function

        Log("Internal Transmission Level = " & result(0))
        Log("External Transmission Level = " & result(1))
        Log("Internal Receiver Gain = " & result(2))
        Log("Internal Receiver Attenuation = " & result(3))
        Log("Local Oscillator Level = " & result(4))
        Log("IQ Trim = 0x" & Hex(result(5)))
        Log("Signal / Image Ratio for IQ Trim = " & result(6))

        If RunTest(radiotestRadioStatusArray(master.Handle), 1, "radiotestRadioStatusArray", False) <> 1 Then Exit Function
        ' The array layout differs from the single status. For example, receiver attenuation moves
        ' from index 3 to index 6, and IQ trim moves from index 5 to index 4.
        If RunTest(hqGetRadioStatusArray(master.Handle, result, 2000), 1, "hqGetRadioStatusArray", False) <> 1 Then Exit Function


        Log("Internal Transmission Level = " & result(0))
        Log("External Transmission Level = " & result(1))
        Log("Internal Receiver Gain = " & result(2))
        Log("Local Oscillator Level = " & result(3))
        Log("IQ Trim = 0x" & Hex(result(4)))
        Log("Signal / Image Ratio for IQ Trim = " & result(5))
        Log("Internal Receiver Attenuation = " & result(6))
        Log("Local Oscillator Amplitude = " & result(7))
        Log("Frequency Error = 0x" & Hex(result(8)))
        Log("Receive Frequency Error = " & result(9))

        ' The logged values are not checked against any range. Passing needs only every call to
        ' succeed.
        pass = 1

        Return pass
    End Function

    Private Function TestReset() As Long
        Dim pass As Long = 0

        ' Resets the slave first, then the master, with the same timeout constant. A failure on
        ' the slave skips the master reset.
        If RunTestBccmd(slave.Handle, bccmdSetColdReset(slave.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetColdReset") <> 1 Then Exit Function
        If RunTestBccmd(master.Handle, bccmdSetColdReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetColdReset") <> 1 Then Exit Function

        pass = 1

        Return pass
    End Function
End Class
