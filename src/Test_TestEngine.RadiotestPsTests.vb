' Runs radio and persistent-store checks against a master and a slave device, logging what each
' device reports. Every test method returns 1 on success and 0 on failure. Each device call goes
' through RunTest or RunTestBccmd, and the method returns at the first step that does not report
' 1. The radio tests start a transmit or loopback mode on the master and a matching receive mode
' on the slave, poll the slave for results, then warm reset the devices they used. The store tests
' work on the master alone; two of them write a random value to a key, read it back, and then
' clear the key or put back the saved original.
Partial Friend Class Test_TestEngine
    Inherits Test

#Region "Constants"

    ''' <summary>
    ''' Store key number used by TestPSClear for its write, read and clear round trip.
    ''' </summary>
    Private Const PSKEY_USR0 As UInt32 = 650

#End Region

#Region "Member Variables"

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Puts the master in loopback and the slave in BER loopback on channel 2441 with the same
    ''' packet settings, then reads two bit-error reports from the slave. Needs HQ support on the
    ''' slave; without it a failure is counted and 0 is returned.
    ''' </summary>
    Private Function TestBerLoopback() As Integer
        Dim counter As Integer
        Dim loop1 As Integer
        Dim packetInterval As UInt16 = 200
        Dim berBuff(9) As UInt32
        Dim hciRet As Integer = 0

        If Not (slave.HQSupported) Then
            Log("ERROR: HQ support is required for this test")
            IncrementFailures()
            Return hciRet
        End If

        ' A slave with connection type 16 over LPT SPI gets 800 instead of 200 as the interval
        ' passed to radiotestCfgFreqMs below; nothing else changes.
        If (GetConn(ConnTarget.SLAVE).connType = 16 _
        And GetConn(ConnTarget.SLAVE).SpiType = Transports.SpiTypes.LPT_SPI) Then
            packetInterval = 800
        End If

        ' Each setting goes to the master first, then the slave. Any step not returning 1 makes
        ' the method return 0 without a warm reset, and no extra failure is counted here.
        If RunTest(radiotestCfgFreq(master.Handle, 37500, 9375, 1), 1, "radiotestCfgFreq", False) <> 1 Then Return hciRet
        If RunTest(radiotestCfgFreq(slave.Handle, 37500, 9375, 1), 1, "radiotestCfgFreq", False) <> 1 Then Return hciRet

        ' The interval variant is sent only when the firmware revision is at least RADIOTEST_FW;
        ' older firmware keeps the settings from the calls above.
        If fwRev >= FWRevisions.RADIOTEST_FW Then
            If RunTest(radiotestCfgFreqMs(master.Handle, 37500, 9375, packetInterval), 1, "radiotestCfgFreq", False) <> 1 Then Return hciRet
            If RunTest(radiotestCfgFreqMs(slave.Handle, 37500, 9375, packetInterval), 1, "radiotestCfgFreq", False) <> 1 Then Return hciRet
        End If

        If RunTest(radiotestCfgPkt(master.Handle, 15, 339), 1, "radiotestCfgPkt", False) <> 1 Then Return hciRet
        If RunTest(radiotestCfgPkt(slave.Handle, 15, 339), 1, "radiotestCfgPkt", False) <> 1 Then Return hciRet

        ' The master loopback is started before the slave's BER loopback, and both use the same
        ' channel and packet arguments.
        If RunTest(radiotestLoopback(master.Handle, 2441, 25 * 2, 0), 1, "radiotestLoopback", False) <> 1 Then Return hciRet
        If RunTest(radiotestBerLoopback(slave.Handle, 2441, 25 * 2, 0, 10000), 1, "radiotestBerLoopback", False) <> 1 Then Return hciRet


        ' Two reports are collected, and each is polled up to ten times, stopping at the first
        ' non-zero return. Only a return of exactly 1 counts: ten zero returns, or any other
        ' non-zero value, counts a failure and returns 0.
        For loop1 = 0 To 1

            For counter = 1 To 10
                hciRet = hqGetBer(slave.Handle, 1000, berBuff)
                If (hciRet <> 0) Then Exit For
            Next

            If hciRet = 1 Then
                Log("------------------")
                ' Entries are logged by their position in hqGetBer's buffer; entry 2 is not
                ' logged.
                Log("Bit count = " & berBuff(0))
                Log("Bit errors = " & berBuff(1))
                Log("Received packets = " & berBuff(3))
                Log("Expected packets = " & berBuff(4))
                Log("Header errors = " & berBuff(5))
                Log("CRC errors = " & berBuff(6))
                Log("Uncorrected errors = " & berBuff(7))
                Log("Sync errors = " & berBuff(8))
            Else
                hciRet = 0
                IncrementFailures()
                Return hciRet
            End If
        Next

        ' The slave is reset and then the master, and only after both reports succeed. A failed
        ' reset returns 0.
        If RunTestBccmd(slave.Handle, bccmdSetWarmReset(slave.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1 Then Return 0
        If RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1 Then Return 0

        hciRet = 1
        Return hciRet

    End Function

    ''' <summary>
    ''' Follows the same flow as TestBerLoopback: the master transmits with Txdata1 and the slave
    ''' receives with Rxdata1 at 2441, then two receive-data reports are read from the slave.
    ''' </summary>
    Private Function TestRxData1() As Integer
        Dim counter As Integer
        Dim loop1 As Integer
        Dim rxDataBuff(5) As UInt16
        Dim hciRet As Integer = 0

        If Not (slave.HQSupported) Then
            Log("ERROR: HQ support is required for this test")
            IncrementFailures()
            Return hciRet
        End If

        If RunTest(radiotestTxdata1(master.Handle, 2441, 0, 0), 1, "radiotestTxdata1", False) <> 1 Then Return hciRet
        If RunTest(radiotestRxdata1(slave.Handle, 2441, 0, 0), 1, "radiotestRxdata1", False) <> 1 Then Return hciRet

        ' Each of the two reports is retried up to ten times. A final return other than 1 counts a
        ' failure and ends the test before any reset.
        For loop1 = 0 To 1
            For counter = 1 To 10
                hciRet = hqGetRxdata(slave.Handle, RSSI_TIMEOUT, rxDataBuff)
                If (hciRet <> 0) Then Exit For
            Next
            If hciRet = 1 Then
                Log("------------------")
                ' Entry 2 of the receive-data buffer is not logged.
                Log("Packets received = " & rxDataBuff(0))
                Log("Good packets = " & rxDataBuff(1))
                Log("Corrected packets = " & rxDataBuff(3))
                Log("RSSI value = " & rxDataBuff(4))
                Log("RSSI valid = " & rxDataBuff(5))
            Else
                hciRet = 0
                IncrementFailures()
                Return hciRet
            End If
        Next

        If RunTestBccmd(slave.Handle, bccmdSetWarmReset(slave.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1 Then Return 0
        If RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1 Then Return 0

        hciRet = 1
        Return hciRet

    End Function

    ''' <summary>
    ''' Differs from TestRxData1 only in using Txdata2 and Rxdata2 with all-zero arguments; the
    ''' polling, logging and resets are the same.
    ''' </summary>
    Private Function TestRxData2() As Integer
        Dim counter As Integer
        Dim loop1 As Integer
        Dim rxDataBuff(5) As UInt16
        Dim hciRet As Integer = 0

        If Not (slave.HQSupported) Then
            Log("ERROR: HQ support is required for this test")
            IncrementFailures()
            Return hciRet
        End If

        If RunTest(radiotestTxdata2(master.Handle, 0, 0, 0), 1, "radiotestTxdata2", False) <> 1 Then Return hciRet
        If RunTest(radiotestRxdata2(slave.Handle, 0, 0, 0), 1, "radiotestRxdata2", False) <> 1 Then Return hciRet

        For loop1 = 0 To 1
            For counter = 1 To 10
                hciRet = hqGetRxdata(slave.Handle, RSSI_TIMEOUT, rxDataBuff)
                If (hciRet <> 0) Then
                    Exit For
                End If
            Next
            If hciRet = 1 Then
                Log("------------------")
                Log("Packets received = " & rxDataBuff(0))
                Log("Good packets = " & rxDataBuff(1))
                Log("Corrected packets = " & rxDataBuff(3))
                Log("RSSI value = " & rxDataBuff(4))
                Log("RSSI valid = " & rxDataBuff(5))
            Else
                hciRet = 0
                IncrementFailures()
                Return hciRet
            End If
        Next

        If RunTestBccmd(slave.Handle, bccmdSetWarmReset(slave.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1 Then Return 0
        If RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1 Then Return 0

        hciRet = 1
        Return hciRet

    End Function

    ''' <summary>
    ''' Master transmits at 2441 while the slave collects RSSI_SAMPLE_SIZE signal-strength samples.
    ''' Unlike the data tests, it reads once rather than twice and leaves the warm resets to its
    ''' caller.
    ''' </summary>
    Private Function RunOutputPowerTest() As Integer
        Dim counter As Integer
        ' VB array bounds are inclusive, so the buffer holds RSSI_MAX_SAMPLE_SIZE + 1 entries.
        Dim rssiBuff(RSSI_MAX_SAMPLE_SIZE) As UInt16
        Dim loopCount As Integer
        ' hciRet defaults to 0, so ten zero returns from hqGetRssi reach the failure branch.
        Dim hciRet As Integer
        Dim result As Integer = 0

        If Not (slave.HQSupported) Then
            Log("ERROR: HQ support is required for this test")
            IncrementFailures()
            Return result
        End If

        If RunTest(radiotestTxstart(master.Handle, 2441, 25 * 2, 0, 0), 1, "radiotestTxstart", False) <> 1 Then Return result
        If RunTest(radiotestRxstart2(slave.Handle, 2441, 0, 0, RSSI_SAMPLE_SIZE), 1, "radiotestRxstart2", False) <> 1 Then Return result

        For counter = 1 To 10
            hciRet = hqGetRssi(slave.Handle, RSSI_TIMEOUT, RSSI_SAMPLE_SIZE, rssiBuff)
            If (hciRet <> 0) Then
                Exit For
            End If
        Next

        If hciRet = 1 Then
            ' Only samples 0 to 9 are logged, whatever RSSI_SAMPLE_SIZE is.
            For loopCount = 0 To 9
                Log("RSSI(" & loopCount & ") = " & rssiBuff(loopCount))
            Next
        Else
            IncrementFailures()
            Return result
        End If
        result = 1
        Return result
    End Function


    ''' <summary>
    ''' Sets the master's transmit power, runs RunOutputPowerTest, then resets both devices. Power
    ''' setting and measurement happen only when the firmware is at least RADIOTEST_FW; on older
    ''' firmware the method goes straight to the resets and can return 1 without measuring.
    ''' </summary>
    Private Function TestOutputPower() As Integer
        Dim result As Integer = 0

        If (fwRev >= FWRevisions.RADIOTEST_FW) Then
            If RunTest(radiotestCfgTxPower(master.Handle, -10), 1, "radiotestCfgTxPower", False) <> 1 Then Return result
        End If

        If (fwRev >= FWRevisions.RADIOTEST_FW) Then
            ' This second power setting replaces the first one before the measurement runs.
            If RunTest(radiotestCfgTxPower(master.Handle, -8529), 1, "radiotestCfgTxPower", False) <> 1 Then Return result
            ' The empty Then branch lets a result of 1 fall through to the resets; anything else
            ' returns 0. RunOutputPowerTest itself counts the failure for missing HQ support or a
            ' missing RSSI reading.
            If RunOutputPowerTest() = 1 Then
            Else
                Return result
            End If
        End If

        If RunTestBccmd(slave.Handle, bccmdSetWarmReset(slave.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1 Then Return result
        If RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1 Then Return result

        result = 1
        Return result

    End Function

    ''' <summary>
    ''' Configures frequency and packet settings on the master only, loads a five-entry hopping
    ''' configuration, starts Txdata2 transmission and warm resets the master.
    ''' </summary>
    Private Function TestCfgHoppingSeq() As Integer
        Dim result As Integer = 0
        Dim configs() As UInt16

        If RunTest(radiotestCfgFreq(master.Handle, 37500, 9375, 1), 1, "radiotestCfgFreq", False) <> 1 Then Return result

        If RunTest(radiotestCfgPkt(master.Handle, 15, 339), 1, "radiotestCfgPkt", False) <> 1 Then Return result

        ' configs(1) repeats the 15 passed to radiotestCfgPkt above, and entries 2 to 4 are zero.
        ReDim configs(0 To 4)
        configs(0) = ACL_DATA_SIZE
        configs(1) = 15
        configs(2) = 0
        configs(3) = 0
        configs(4) = 0

        If RunTest(radiotestCfgHoppingSeq(master.Handle, configs), 1, "radiotestCfgHoppingSeq", False) <> 1 Then Return result
        If RunTest(radiotestTxdata2(master.Handle, 0, 25 * 2, 0), 1, "radiotestTxdata2", False) <> 1 Then Return result

        If RunTestBccmd(master.Handle, bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1 Then Return result
        result = 1
        Return result
    End Function

    ''' <summary>
    ''' Reads and logs a series of store values from the master, writes one user value and reads the
    ''' user values back, returning 0 at the first step that does not report 1.
    ''' </summary>
    Private Function TestPSInfo() As Integer
        Dim vmDisable As Byte
        Dim usrLength As UInt16
        Dim pioMask As UInt16
        Dim radioTestTime As UInt32
        Dim powertable(16) As Byte
        Dim powertableExt(16) As Byte
        Dim powerTablePower(16) As Int32
        Dim usrValues(16) As UInt16
        Dim hostInterface As UInt16
        Dim xtalFtrim As UInt16
        Dim xtalOffset As Int16
        Dim result As Integer = 0
        Dim counter As Integer
        Dim powertableLength As Integer
        Dim writeData(1) As UInt16

        ' psReadBdAddr fills the fields of master.BtAddr, which are then logged in hex in
        ' nap-uap-lap order.
        If RunTest(psReadBdAddr(master.Handle, master.BtAddr.lap, master.BtAddr.uap, master.BtAddr.nap), 1, "psReadBdAddr", False) <> 1 Then Return result
        Log("Bluetooth Address = " & Hex(master.BtAddr.nap) & "-" & Hex(master.BtAddr.uap) & "-" & Hex(master.BtAddr.lap))

        If RunTest(psReadHostInterface(master.Handle, hostInterface), 1, "psReadHostInterface", False) <> 1 Then Return result
        Log("Host Interface = " & hostInterface)

        ' radioTestTime is reused for the module ID and both trim times, and each value is logged
        ' before the next read overwrites it. pioMask and xtalOffset are reused the same way
        ' below.
        If RunTest(psReadModuleId(master.Handle, radioTestTime), 1, "psReadModuleId", False) <> 1 Then Return result
        Log("Module ID = " & radioTestTime)

        If RunTest(psReadRadiotestFirstTrimTime(master.Handle, radioTestTime), 1, "psReadRadiotestFirstTrimTime", False) <> 1 Then Return result
        Log("Radio Test First Trim Time = " & radioTestTime)

        If RunTest(psReadRadiotestSubsequentTrimTime(master.Handle, radioTestTime), 1, "psReadRadiotestSubsequentTrimTime", False) <> 1 Then Return result
        Log("Radio Test Subsequent Trim Time = " & radioTestTime)

        If RunTest(psReadPioProtectMask(master.Handle, pioMask), 1, "psReadPioProtectMask", False) <> 1 Then Return result
        Log("PIO Protect Mask = " & Hex(pioMask))

        If RunTest(psReadTxOffsetHalfMhz(master.Handle, xtalOffset), 1, "psReadTxOffsetHalfMhz", False) <> 1 Then Return result
        Log("Tx Offset Half MHz = " & xtalOffset)

        If RunTest(psReadRadiotestLoLvlTrimEnable(master.Handle, pioMask), 1, "psReadRadiotestLoLvlTrimEnable", False) <> 1 Then Return result
        Log("Lo Lvl Trim Enable = " & pioMask)

        ' The power table is read only for chip types ordered before BC3_EXT, with at most 16
        ' entries; powertableLength sets how many rows are logged.
        If (master.ChipType < BCTypes.BC3_EXT) Then
            If RunTest(psReadPowerTable(master.Handle, 16, powertableLength, powertable, powertableExt, powerTablePower), 1, "psReadPowerTable", False) <> 1 Then Return result
            For counter = 0 To powertableLength - 1
                Log(counter & ": IntPA = " & powertable(counter) & ", ExtPA = " & powertableExt(counter) & ", Power = " & powerTablePower(counter))
            Next
        End If

        usrValues(0) = Int(256 * Rnd())
        ' The value logged and written is pioMask, which at this point holds the Lo Lvl Trim
        ' Enable result.
        Log("Writing Value To PSKEY_USR0 : " & pioMask)
        writeData(0) = pioMask
        If RunTest(psWriteUsrValue(master.Handle, 0, 1, writeData), 1, "psWriteUsrValue", False) <> 1 Then Return result
        ' Zeroed so that the entry logged after the read comes from the device.
        usrValues(0) = 0

        ' usrLength receives the number of values read, up to 16. When it is 0, the loop logs
        ' nothing.
        If RunTest(psReadUsrValue(master.Handle, 0, 16, usrLength, usrValues), 1, "psReadUsrValue", False) <> 1 Then Return result
        For counter = 0 To usrLength - 1
            Log(counter & ": Usr = " & usrValues(counter))
        Next

        ' GEMINI chips skip the VM disable read.
        If (master.ChipType <> BCTypes.GEMINI) Then
            If RunTest(psReadVmDisable(master.Handle, vmDisable), 1, "psReadVmDisable", False) <> 1 Then Return result
            Log("VM Disable = " & vmDisable)
        End If

        ' Chips for which ChipHasXtalOffset holds report the xtal offset; the others report Xtal
        ' Ftrim instead.
        If (ChipHasXtalOffset(master.ChipType)) Then
            If RunTest(psReadXtalOffset(master.Handle, xtalOffset), 1, "psReadXtalOffset", False) <> 1 Then Return result
            Log("Read Offset = " & xtalOffset)
        Else
            If RunTest(psReadXtalFtrim(master.Handle, xtalFtrim), 1, "psReadXtalFtrim", False) <> 1 Then Return result
            Log("Xtal Ftrim = " & xtalFtrim)
        End If

        result = 1
        Return result

    End Function


    Private Function TestPSClear() As Integer
        Dim writeData(16) As UInt16
        Dim result As Integer
        Dim dataLength As UInt16

        Randomize()
        ' Rnd is below 1, so Int(256 * Rnd()) gives 0 to 255; for example, a Rnd of 0.5 gives 128.
        writeData(0) = Int(256 * Rnd())
        Log("Writing " & writeData(0) & " to PSKEY_USR0")

        result = 0

        If RunTest(psWriteVerify(master.Handle, PSKEY_USR0, PS_STORES_I, 1, writeData), 1, "psWriteVerify", False) <> 1 Then Return result

        ' Zeroing the word before the read means the logged value comes from the device.
        writeData(0) = 0

        If RunTest(psRead(master.Handle, PSKEY_USR0, PS_STORES_IFR, 1, writeData, dataLength), 1, "psRead", False) <> 1 Then Return result
        Log("Read " & writeData(0))

        If RunTest(psClear(master.Handle, PSKEY_USR0, PS_STORES_I), 1, "psClear", False) <> 1 Then Return result

        If RunTest(psRead(master.Handle, PSKEY_USR0, PS_STORES_IFR, 1, writeData, dataLength), 0, "psRead", False) <> 1 Then Return result

        If RunTest(psFactorySet(master.Handle), 1, "psFactorySet", False) <> 1 Then Return result

        result = 1
        Return result
    End Function

    ''' <summary>
    ''' Overwrites the Bluetooth address key with a test value and then writes the original back.
    ''' The key must be exactly 4 words; any other size counts a failure and returns 0 before
    ''' anything is written.
    ''' </summary>
    Private Function TestPSWrite() As Integer
        ' writeData has five entries, but only the first four are written. Entries 1 to 3 stay 0,
        ' so the test value looks like {200, 0, 0, 0}.
        Dim writeData(4) As UInt16
        Dim readData(4) As UInt16
        Dim keySize As UInt16
        Dim dataLength As UInt16
        Dim result As Integer = 0

        Randomize()
        writeData(0) = Int(256 * Rnd())

        If RunTest(psSize(master.Handle, PSKEY_BDADDR, PS_STORES_IFR, keySize), 1, "psSize", False) <> 1 Then Return result

        If (keySize <> 4) Then
            Log("ERROR: Incorrect size read")
            IncrementFailures()
            Return result
        End If

        ' readData keeps the original address for the restoring write at the end.
        If RunTest(psRead(master.Handle, PSKEY_BDADDR, PS_STORES_IFR, 4, readData, dataLength), 1, "psRead", False) <> 1 Then Return result

        Log("Writing value : " & writeData(0).ToString())

        If RunTest(psWriteVerify(master.Handle, PSKEY_BDADDR, PS_STORES_I, 4, writeData), 1, "psWriteVerify", False) <> 1 Then Return result

        writeData(0) = 0

        ' The read goes into writeData after its first word was zeroed, so the logged value is the
        ' one the device returns.
        If RunTest(psRead(master.Handle, PSKEY_BDADDR, PS_STORES_IFR, 4, writeData, dataLength), 1, "psRead", False) <> 1 Then Return result

        Log("Read value : " & writeData(0))

        ' keySize is the size returned by psSize, which was already checked to be 4.
        If RunTest(psWrite(master.Handle, PSKEY_BDADDR, PS_STORES_I, keySize, readData), 1, "psWrite", False) <> 1 Then Return result

        result = 1
        Return result

    End Function


#End Region


End Class
