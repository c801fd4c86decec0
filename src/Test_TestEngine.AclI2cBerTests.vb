' Runs Bluetooth test-engine checks across two devices, master and slave, whose handles and
' properties are class state read by the methods here. Each public wrapper opens connections, runs
' one private test plan, then closes the connections, and a failed close turns the result into 0.
' The private tests chain calls through RunTest or RunTestBccmd and return as soon as one does not
' yield 1, so a later step only runs after the earlier ones succeed. The ACL, I2C, BCCMD and radio
' tests report a pass by returning 1, which they reach only after their last step. The radio tests
' end by warm-resetting the slave and then the master.
Partial Class Test_TestEngine
    Inherits Test

    '**************************************************************************************
    'COMMON DATA
    '**************************************************************************************

    '**************************************************************************************
    'MAIN TEST PLAN: ACL DATA
    '**************************************************************************************
    Private Function TestPlanAclData() As Integer

        ' VB array bounds are upper indexes, so each buffer holds ACL_DATA_SIZE + 1 bytes. Only
        ' indexes 0 to ACL_DATA_SIZE - 1 are filled, sent and compared.
        Dim txData(ACL_DATA_SIZE) As Byte
        Dim rxData(ACL_DATA_SIZE) As Byte
        Dim state As Integer
        Dim bytes As UInteger
        Dim i As Integer = 0

        ' Generate random data
        Debug.WriteLine("Generating random data...")
        ' Randomize seeds Rnd from the system timer, so each run sends a different byte pattern.
        Randomize()
        While (i < ACL_DATA_SIZE)
            ' Rnd returns a value in [0, 1), so Int(256 * Rnd()) ranges from 0 to 255. For
            ' example, Rnd() = 0.999 gives Int(255.74) = 255, which still fits in a Byte.
            txData(i) = Int(256 * Rnd())
            i += 1
        End While

        'Set failure status, and carry on assuming the best...
        TestPlanAclData = 0

        ' Read the BD Address
        If (RunTest(psReadBdAddr(slave.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap), 1, "psReadBdAddr") <> 1) Then
            ' Leaving here returns the 0 set just above. Every later Exit Function in this method
            ' returns the same value.
            Exit Function
        End If


        ' The slave is set up before the master's connection attempt, which targets the slave's
        ' address fields and clock offset.
        If (RunTest(hciSlave(slave.Handle), 1, "hciSlave") <> 1) Then
            Exit Function
        End If

        ' aclConn0 is the connection value shared by the send and the disconnect below, so both
        ' act on the same link.
        If (RunTest(hciCreateConnectionNoInquiry(master.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap, HCI_ALL_ACL_PKTS, 1, 0, slave.ClockOffset, 1, aclConn0), 1, "hciCreateConnectionNoInquiry") <> 1) Then
            Exit Function
        End If

        ' The slave's ACL state is reset after the link exists and before any data is sent. The
        ' poll loop below reads that state.
        If (RunTest(hciResetAclState(slave.Handle), 1, "hciResetAclState") <> 1) Then
            Exit Function
        End If

        ' Sends the first ACL_DATA_SIZE bytes of txData from master to slave over aclConn0.
        If (RunTest(hciSendAclData(master.Handle, aclConn0, txData, ACL_DATA_SIZE), 1, "hciSendAclData") <> 1) Then
            Exit Function
        End If

        ' Polls every RSSI_TIMEOUT ms. The loop ends when the state is 3 or 4, when a state read
        ' fails, or after ACL_POLL_LIMIT polls.
        Dim polls As Integer = 0
        ' Do...Loop While runs its body at least once, so a sleep always comes before the first
        ' state read. With an ACL_POLL_LIMIT of 5, the loop makes at most 5 reads.
        Do
            System.Threading.Thread.Sleep(RSSI_TIMEOUT)
            polls += 1

            ' A failed state read ends the test with 0 straight away, even if polls remain.
            If (RunTest(hciGetAclState(slave.Handle, state), 1, "hciGetAclState") <> 1) Then
                Exit Function
            End If

        Loop While (((state <> 3) And (state <> 4)) And polls < ACL_POLL_LIMIT)

        ' Read the ACL data only if the final state is "Idle"
        If (state = 3) Then

            ' Only a final state of 3 leads to a read. For any other final state, execution goes
            ' straight to the byte comparison.
            If (RunTest(hciGetAclData(slave.Handle, rxData, bytes), 1, "hciGetAclData") <> 1) Then
                Exit Function
            End If

            ' A read that returns more or fewer bytes than were sent counts as a failure before
            ' any content is compared.
            If (bytes <> ACL_DATA_SIZE) Then
                Log("Unexpected number of ACL bytes")
                IncrementFailures()
                Exit Function
            End If

        End If


        ' Compare the data received with the data sent.
        i = 0
        ' The loop stops at the first mismatching index, so only one failure is counted no matter
        ' how many bytes differ.
        While (i < ACL_DATA_SIZE)
            If (rxData(i) <> txData(i)) Then
                Log("Data received does not match data sent")
                IncrementFailures()
                Exit Function
            End If
            i += 1
        End While

        ' The disconnect runs only after the data comparison has passed.
        If (RunTest(hciDisconnect(master.Handle, aclConn0), 1, "hciDisconnect") <> 1) Then
            Exit Function
        End If

        TestPlanAclData = 1
    End Function


    ''' <summary>
    ''' Opens the master first, then the slave. If the slave fails, the master is closed before
    ''' returning the Integer default 0, because the result has not been assigned yet.
    ''' </summary>
    Public Function TestPlanMultipleWrapper() As Integer
        'Initialise testengine
        If (RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1) Then
            Exit Function
        End If

        If (RunTest(NewConnection(slave), 1, "initTestEngine", False) <> 1) Then
            CloseConnection(master)
            Exit Function
        End If

        'Run tests
        Log(STR_SEPARATOR)
        ' The plan's result is stored first and can then be lowered to 0 by either close below.
        ' The slave is closed before the master, and both closes are attempted even if the first
        ' one fails.
        TestPlanMultipleWrapper = TestPlanMultiple()

        'End of Test plan (the sharp eyed amongst you can see an error has been corrected here)
        If RunTest(CloseConnection(slave), 1, "closeTestEngine", False) <> 1 Then TestPlanMultipleWrapper = 0

        'Cleanup
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanMultipleWrapper = 0

    End Function

    Private Function TestPlanMultiple() As Integer
        TestPlanMultiple = 0

        ' The 0 assigned first is overwritten here, so the result is exactly what
        ' TestHCIConnectionMultiple returns.
        TestPlanMultiple = TestHCIConnectionMultiple()
    End Function

    ''' <summary>
    ''' Follows the same open, run and close pattern as the multiple-plan wrapper, but opens only
    ''' the master, because the I2C plan uses the master handle alone.
    ''' </summary>
    Public Function TestPlanBccmdI2CTransferWrapper() As Integer

        'Initialise testengine
        If (RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1) Then
            Exit Function
        End If

        'Run tests
        Log(STR_SEPARATOR)
        TestPlanBccmdI2CTransferWrapper = TestPlanBccmdI2CTransfer()


        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanBccmdI2CTransferWrapper = 0

    End Function
    ''' <summary>
    ''' Writes one octet to I2C address 0x23, then reads 8 octets from 0x22 into the same buffer and
    ''' compares the first four. Each transfer is repeated, up to 10 times, while its status stays
    ''' 0. A passing status is the octet count plus one: 2 for the write and 9 for the read.
    ''' </summary>
    Private Function TestPlanBccmdI2CTransfer() As Integer
        Dim status As UShort

        TestPlanBccmdI2CTransfer = 0
        ' Dim with 20 gives 21 bytes, which holds the 8 octets read. The single octet written is
        ' transferData(0).
        Dim transferData(20) As Byte
        Dim expectedData(20) As Byte
        Dim i As Integer
        Dim i2cAddress As UShort
        Dim readOctets As UShort
        Dim writeOctets As UShort
        Dim tries As Integer = 0
        Log("Performing i2c write operation to slave address 0x23")

        ' i2cAddress carries 0x23, the address named in the log line above.
        i2cAddress = &H23
        readOctets = 0
        writeOctets = 1
        transferData(0) = 0
        Log("Write byte: " & transferData(0))

        ' Three PIO writes to the master run in this fixed order before any I2C transfer. If any
        ' of them fails, the function returns 0 without making a transfer.
        If (RunTestBccmd(master.Handle, bccmdSetPio(master.Handle, 12, 500), 1, "bccmdSetPio") <> 1) Then
            Exit Function
        End If
        If (RunTestBccmd(master.Handle, bccmdSetPio(master.Handle, 12, 496), 1, "bccmdSetPio") <> 1) Then
            Exit Function
        End If
        If (RunTestBccmd(master.Handle, bccmdSetPio(master.Handle, 12, 504), 1, "bccmdSetPio") <> 1) Then
            Exit Function
        End If

        ' status is 0 from its declaration, so this pre-tested loop always makes at least one
        ' transfer. It stops at the first nonzero status or after the tenth try; for example,
        ' statuses 0, 0, 2 mean three transfers.
        While ((status = 0) And (tries < 10))
            If (RunTestBccmd(master.Handle, bccmdI2CTransfer(master.Handle, i2cAddress, writeOctets, readOctets, 1, transferData, status), 1, "bccmdI2CTransfer") <> 1) Then
                Exit Function
            End If
            tries += 1
        End While
        ' A write of one register octet must report writeOctets + 1 = 2.
        If (status <> (writeOctets + 1)) Then
            Log("Write octets did not match expected")
            ' A failure here is counted, but the function then runs on to its end and returns the
            ' 0 set at the start.
            IncrementFailures()
        Else
            'read operation from slave address 34
            Log("Performing i2c read operation from slave address 0x22")


            i2cAddress = &H22
            readOctets = 8
            writeOctets = 0

            ' Expected read bytes. expectedData(3) stays 0, so the comparison below also expects a zero
            ' fourth byte.
            expectedData(0) = 3
            expectedData(1) = 1
            expectedData(2) = 2

            ' tries is reset so that the read gets its own 10 attempts.
            tries = 0

            ' A post-tested loop is needed because status still holds the write's nonzero result
            ' (2 on success). A While loop like the one above would skip the read entirely.
            Do
                If (RunTestBccmd(master.Handle, bccmdI2CTransfer(master.Handle, i2cAddress, writeOctets, readOctets, 1, transferData, status), 1, "bccmdI2CTransfer") <> 1) Then
                    Exit Function
                End If
                tries += 1
            Loop While ((status = 0) And (tries < 10))


            ' With readOctets = 8, the read must report 9.
            If (status <> (readOctets + 1)) Then
                Log("Read octets did not match expected")
                IncrementFailures()
            Else
                ' Only indexes 0 to 3 are compared, and bytes 4 to 7 are only logged below. The
                ' first mismatch counts one failure and returns 0.
                For i = 0 To 3
                    If transferData(i) <> expectedData(i) Then
                        Log("Read octets did not match expected")
                        IncrementFailures()
                        Exit Function
                    End If
                Next

                ' Logs the first readOctets (8) bytes of transferData.
                For i = 0 To (readOctets - 1)
                    Log("Read byte: 0x" & transferData(i).ToString("X2"))
                Next
                ' The pass value is reached only after both status checks and the byte comparison
                ' have succeeded.
                TestPlanBccmdI2CTransfer = 1
            End If

        End If

    End Function
    ''' <summary>
    ''' Reads identity, version, firmware-check, clock, PIO, AIO, ADC and Vref values from the
    ''' master and logs them; some reads depend on chip version, chip type or fwRev. It then sets
    ''' outputs, provokes fault 5 and, with HQ support, reads the fault reports back. The result is
    ''' never assigned before an Exit Function, so any failed step returns 0, and only the final
    ''' Return gives 1.
    ''' </summary>
    Private Function TestBccmd() As Integer

        ' status and auxStatus3 are reused as outputs across many calls. Each is logged right
        ' after the call that fills it, before the next call overwrites it.
        Dim status As UShort
        Dim auxStatus As Byte
        Dim auxStatus2 As Byte
        Dim auxStatus3 As Byte
        Dim pioValue As UShort
        Dim faultCount As UShort
        Dim faultCodes As UShort()
        Dim faultTimestamps As UInteger()
        Dim faultRepeats As UShort()
        Const maxFaults As UShort = 10
        Dim sb As System.Text.StringBuilder


        If (RunTestBccmd(master.Handle, bccmdGetBuildId(master.Handle, status), 1, "bccmdGetBuildId") <> 1) Then
            Exit Function
        End If
        Log("Build ID = " + CStr(status))

        If (RunTestBccmd(master.Handle, bccmdGetChipVersion(master.Handle, status), 1, "bccmdGetChipVersion") <> 1) Then
            Exit Function
        End If
        Log("Chip Version = " + CStr(status))

        ' The chip revision is read only when ChipVer is below 7. For example, ChipVer 7 skips
        ' straight to the analogue version read.
        If (master.ChipVer < 7) Then
            'bluespeed or bluecore2
            If (RunTestBccmd(master.Handle, bccmdGetChipRevision(master.Handle, status), 1, "bccmdGetChipRevision") <> 1) Then
                Exit Function
            End If
            Log("Chip Revision = " + CStr(status))
        End If

        If (RunTestBccmd(master.Handle, bccmdGetChipAnaVer(master.Handle, auxStatus, auxStatus2, auxStatus3), 1, "bccmdGetChipAnaVer") <> 1) Then
            Exit Function
        End If
        Log("Chip Analogue Major Version = 0x" + Hex(auxStatus))
        Log("Chip Analogue Minor Version = 0x" + Hex(auxStatus2))
        Log("Chip Analogue Variant = 0x" + Hex(auxStatus3))

        If (RunTestBccmd(master.Handle, bccmdGetFirmwareCheckMask(master.Handle, status), 1, "bccmdGetFirmwareCheckMask") <> 1) Then
            Exit Function
        End If
        Log("Firmware Check Mask = " + CStr(status))

        If (RunTestBccmd(master.Handle, bccmdGetFirmwareCheck(master.Handle, status), 1, "bccmdGetFirmwareCheck") <> 1) Then
            Exit Function
        End If
        Log("Firmware Check = " + CStr(status))

        If (RunTestBccmd(master.Handle, bccmdGetExternalClockPeriod(master.Handle, status), 1, "bccmdGetExternalClockPeriod") <> 1) Then
            Exit Function
        End If
        Log("External clock period = " + CStr(status))

        ' pioValue keeps the PIO value read here. It is written back after the all-0xFF check below.
        If (RunTestBccmd(master.Handle, bccmdGetPio(master.Handle, 0, pioValue), 1, "bccmdGetPio") <> 1) Then
            Exit Function
        End If
        Log("PIO = 0x" + Hex(pioValue))

        If (RunTestBccmd(master.Handle, bccmdGetAio(master.Handle, 1, status, auxStatus3), 1, "bccmdGetAio") <> 1) Then
            Exit Function
        End If
        Log("AIO1 value = " + CStr(status) + ", " + CStr(auxStatus3) + " bit result")

        ' The ADC read here and the Vref constant read further down both require fwRev at x6 or
        ' later.
        If (fwRev >= FWRevisions.x6) Then
            If (RunTestBccmd(master.Handle, bccmdGetAdc(master.Handle, 1, status), 1, "bccmdGetAdc") <> 1) Then
                Exit Function
            End If
            Log("ADC1 value = " + CStr(status))
        End If

        ' VB Or evaluates all three comparisons, and the LED calls run for any one of the three
        ' listed chip types.
        If (master.ChipType = BCTypes.BC5MM Or master.ChipType = BCTypes.BC4AudioFlash Or master.ChipType = BCTypes.BC4AudioROM) Then
            If (RunTestBccmd(master.Handle, bccmdLed0(master.Handle, 0), 1, "bccmdLed0") <> 1) Then
                Exit Function
            End If
            If (RunTestBccmd(master.Handle, bccmdLed1(master.Handle, 0), 1, "bccmdLed1") <> 1) Then
                Exit Function
            End If
        End If
        If ChipHasAuxDac(master.ChipType) Then
            If (RunTestBccmd(master.Handle, bccmdSetAuxDac(master.Handle, 0, 0), 1, "bccmdSetAuxDac") <> 1) Then
                Exit Function
            End If
        End If
        ' The CHECK PIO PINS log line is written while this setting is in effect, between this
        ' call and the call that restores the saved pioValue.
        If (RunTestBccmd(master.Handle, bccmdSetPio(master.Handle, &HFF, &HFF), 1, "bccmdSetPio") <> 1) Then
            Exit Function
        End If
        Log("CHECK PIO PINS")

        If (RunTestBccmd(master.Handle, bccmdSetPio(master.Handle, &HFF, pioValue), 1, "bccmdSetPio") <> 1) Then
            Exit Function
        End If
        If (RunTestBccmd(master.Handle, bccmdGetVrefAdc(master.Handle, status, auxStatus3), 1, "bccmdGetVrefAdc") <> 1) Then
            Exit Function
        End If
        Log("Vref ADC reading = " + CStr(status) + ", " + CStr(auxStatus3) + " bit result")

        If (fwRev >= FWRevisions.x6) Then
            If (RunTestBccmd(master.Handle, bccmdGetVrefConstant(master.Handle, status), 1, "bccmdGetVrefConstant") <> 1) Then
                Exit Function
            End If
            Log("Vref constant = " + CStr(status) + "mV")
        End If


        If (master.ChipType = BCTypes.BC5MM) Then
            If (RunTestBccmd(master.Handle, bccmdBC5MMGetBatteryVoltage(master.Handle, status), 1, "bccmdBC5MMGetBatteryVoltage") <> 1) Then
                Exit Function
            Else
                Log("Batt Volts = " + CStr(status) + "mV")
            End If
        End If

        If (RunTestBccmd(master.Handle, bccmdEnableDeviceUnderTestMode(master.Handle), 1, "bccmdEnableDeviceUnderTestMode") <> 1) Then
            Exit Function
        End If

        ' Fault 5 is provoked only after device-under-test mode is enabled. The fault reports read
        ' below are logged but never compared with 5.
        If (RunTestBccmd(master.Handle, bccmdProvokeFault(master.Handle, 5), 1, "bccmdProvokeFault") <> 1) Then
            Exit Function
        Else
            Log("Provoked fault code 0x" & 5UI)
        End If
        'Only if we have HQ support, because the construct is returned by value, and a driver crash will result...
        If (master.HQSupported) Then

            ' Each ReDim to maxFaults gives 11 elements (0 to 10), one more than the count passed to
            ' the call.
            ReDim faultCodes(maxFaults), faultTimestamps(maxFaults), faultRepeats(maxFaults)

            If (RunTest(hqGetFaultReports(master.Handle, maxFaults, faultCodes, faultTimestamps, faultRepeats, faultCount, 3000), 1, "hqGetFaultReports") <> 1) Then
                Exit Function
            End If

            ' faultCount is the number of reports returned. Only the first is logged, and more than
            ' one only raises a warning.
            If (faultCount > 0) Then
                Log("Received fault code = 0x" + Hex(faultCodes(0)))
                Log("Received fault timestamp = " + CStr(faultTimestamps(0)))
                Log("Received fault repeats = " + CStr(faultRepeats(0)))

                ' The buffer starts with a capacity of 128 characters, and teGetFaultDesc fills it
                ' with the description text.
                sb = New System.Text.StringBuilder(128)

                If (RunTest(teGetFaultDesc(master.Handle, faultCodes(0), sb), 1, "teGetFaultDesc") <> 1) Then
                    Exit Function
                End If

                Log("Received fault description: " + sb.ToString)
            End If
            If (faultCount > 1) Then
                Log("WARNING: More faults than expected were found")
            End If
        End If
        Return 1
    End Function

    ''' <summary>
    ''' The master transmits with radiotestTxdata1 while the slave runs radiotestBer1 with the same
    ''' first argument, and then hqGetBer is polled for the slave's reports. Without HQ support on
    ''' the slave, the test counts a failure and returns 0 without touching either radio.
    ''' </summary>
    Private Function TestBer1() As Integer

        Dim i, j As Integer
        Dim data As UInteger()

        TestBer1 = 0
        If (Not slave.HQSupported) Then
            Log("ERROR: HQ support is required for this test")
            IncrementFailures()
        Else

            If (RunTest(radiotestTxdata1(master.Handle, 2441, 0, 0), 1, "radiotestTxdata1") <> 1) Then
                Exit Function
            End If

            If (RunTest(radiotestBer1(slave.Handle, 2441, 0, 0, 10000), 1, "radiotestBer1") <> 1) Then
                Exit Function
            End If
            j = 0
            i = 0
            ReDim data(9)
            ' i counts every hqGetBer call and j counts the reports that returned 1, and the loop
            ' exits after two such reports. A 0 is retried only while i is below 10, so a 0 on the
            ' tenth call, or any other result, counts a failure and returns 0. For example,
            ' results 0, 1, 0, 1 give i = 4 and j = 2, and the loop exits normally.
            While (1)
                i = i + 1
                ' The function result doubles as the hqGetBer status, so it holds 1 when the loop
                ' exits normally.
                TestBer1 = hqGetBer(slave.Handle, 1000, data)
                If TestBer1 = 0 And i < 10 Then
                    Continue While
                ElseIf TestBer1 = 1 Then
                    Log("------------------")
                    ' data has 10 elements (ReDim 9), and the fields logged are at indexes 0, 1
                    ' and 3 to 8.
                    Log("Bit count = " + CStr(data(0)))
                    Log("Bit errors = " + CStr(data(1)))
                    Log("Received packets = " + CStr(data(3)))
                    Log("Expected packets = " + CStr(data(4)))
                    Log("Header errors = " + CStr(data(5)))
                    Log("CRC errors = " + CStr(data(6)))
                    Log("Uncorrected errors = " + CStr(data(7)))
                    Log("Sync errors = " + CStr(data(8)))

                Else
                    TestBer1 = 0
                    IncrementFailures()
                    Exit Function
                End If
                j = j + 1
                If j >= 2 Then
                    Exit While
                End If
            End While

            ' The warm resets run only after the BER loop ends normally, slave first and then
            ' master.
            If (RunTestBccmd(slave.Handle, bccmdSetWarmReset(slave.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1) Then
                Exit Function
            End If

            If (RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1) Then
                Exit Function
            End If
            TestBer1 = 1
        End If

    End Function

    '**************************************************************************************
    Private Function TestRxstart1() As Integer

        ' The slave transmits with radiotestTxstart while the master runs radiotestRxstart1 with
        ' the same first argument, and then both are warm-reset, slave first. The function returns
        ' 0 at the first step that does not yield 1.
        TestRxstart1 = 0
        If (RunTest(radiotestTxstart(slave.Handle, 2441, 50, 0, 0), 1, "radiotestTxstart") <> 1) Then
            Exit Function
        End If
        ' The two FTRIM settings are applied only to chips without an xtal offset, 30 first and
        ' then 40. The second is sent only after the first succeeds.
        If Not (ChipHasXtalOffset(slave.ChipType)) Then
            'FTRIM clean
            If (RunTest(radiotestCfgXtalFtrim(slave.Handle, 30), 1, "radiotestCfgXtalFtrim") <> 1) Then
                Exit Function
            Else
                If (RunTest(radiotestCfgXtalFtrim(slave.Handle, 40), 1, "radiotestCfgXtalFtrim") <> 1) Then
                    Exit Function
                End If

            End If
        End If

        If (RunTest(radiotestRxstart1(master.Handle, 2441, 0, 0), 1, "radiotestRxstart1") <> 1) Then
            Exit Function
        End If

        'Cleanup
        If (RunTestBccmd(slave.Handle, bccmdSetWarmReset(slave.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1) Then
            Exit Function
        End If

        If (RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1) Then
            Exit Function
        End If
        TestRxstart1 = 1
    End Function

    '**************************************************************************************
    Private Function TestBer2() As Integer

        ' Has the same shape as TestBer1 but uses radiotestTxdata2 and radiotestBer2, with
        ' different arguments from the first BER test.
        Dim i, j As Integer
        Dim data As UInteger()

        TestBer2 = 0
        If (Not slave.HQSupported) Then
            Log("ERROR: HQ support is required for this test")
            IncrementFailures()
        Else

            If (RunTest(radiotestTxdata2(master.Handle, 0, 10, 0), 1, "radiotestTxdata2") <> 1) Then
                Exit Function
            End If

            If (RunTest(radiotestBer2(slave.Handle, 0, 0, 0, 10000), 1, "radiotestBer2") <> 1) Then
                Exit Function
            End If
            j = 0
            i = 0
            ReDim data(9)
            ' The loop needs two reports of 1. A 0 is retried on calls 1 to 9, and a 0 on the
            ' tenth call or any other result ends the test as a failure.
            While (1)
                i = i + 1
                TestBer2 = hqGetBer(slave.Handle, 1000, data)
                If TestBer2 = 0 And i < 10 Then
                    Continue While
                ElseIf TestBer2 = 1 Then
                    Log("------------------")
                    Log("Bit count = " + CStr(data(0)))
                    Log("Bit errors = " + CStr(data(1)))
                    Log("Received packets = " + CStr(data(3)))
                    Log("Expected packets = " + CStr(data(4)))
                    Log("Header errors = " + CStr(data(5)))
                    Log("CRC errors = " + CStr(data(6)))
                    Log("Uncorrected errors = " + CStr(data(7)))
                    Log("Sync errors = " + CStr(data(8)))

                Else
                    TestBer2 = 0
                    IncrementFailures()
                    Exit Function
                End If
                j = j + 1
                If j >= 2 Then
                    Exit While
                End If
            End While

            ' As in TestBer1, the slave is reset before the master, and only once the polling has
            ' produced its two reports.
            If (RunTestBccmd(slave.Handle, bccmdSetWarmReset(slave.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1) Then
                Exit Function
            End If

            If (RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1) Then
                Exit Function
            End If
            TestBer2 = 1
        End If

    End Function

End Class
