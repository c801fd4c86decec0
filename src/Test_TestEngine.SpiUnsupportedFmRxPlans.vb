' Runs hardware test plans against the device reached through master, with slave supplying the
' peer's address and clock offset. TestSpiUnsupported drives a long list of dm, hci, hq and
' radiotest calls. It passes each result to RunTest with 2 as the second argument and stops with 0
' at the first call that RunTest does not report as 1. The two public wrappers open a connection
' on master, run one FM plan and then close the connection, whatever the plan returned.
' TestPlanFmRx powers the FM receiver, tunes it, logs signal readings, steps through seven audio
' set-ups and checks an RDS PI value, using the chip type to decide which extra steps run.
Option Strict Off
Option Explicit On

Imports TestEngine.StringTable
Imports TestEngine.Bccmd
Imports TestEngine.FileSystem
Imports TestEngine.Error_Manager

Partial Friend Class Test_TestEngine
	Inherits Test
	
	
	
	

    ''' <summary>
    ''' Returns 1 only when every call in the sequence gets 1 from RunTest, including the hq and
    ''' radiotest block when it runs; the first other result returns 0 at once and skips the rest.
    ''' Several locals are scratch buffers shared between calls: name, inquiryResultsSize and data
    ''' each feed more than one call.
    ''' </summary>
    Private Function TestSpiUnsupported() As Integer
        ' Stays 0 until the very end, so every early Return reports failure.
        Dim returnValue As Integer
        Dim data() As Byte
        Dim laps() As UInt32
        Dim aclState As Integer
        Dim clockOffsets() As UInt16
        Dim uaps() As Byte
        Dim naps() As UInt16
        Dim inquiryResultsSize As UInt32
        Dim linkQuality As Byte
        ' StringBuilder with an initial capacity of 128, passed to both hciReadRemoteNameRequest
        ' and hciGetAclFileName.
        Dim name As New System.Text.StringBuilder(128)

        ' ReDim with an upper bound gives bound+1 elements, so data holds 11 bytes (indices 0 to
        ' 10). That covers the length 10 passed to hciSendAclData and hciPinCodeRequestReply. Each
        ' inquiry array gets MAX_INQUIRY_RESULTS + 1 entries.
        ReDim data(10)
        ReDim laps(MAX_INQUIRY_RESULTS)
        ReDim uaps(MAX_INQUIRY_RESULTS)
        ReDim naps(MAX_INQUIRY_RESULTS)
        ReDim clockOffsets(MAX_INQUIRY_RESULTS)

        returnValue = 0

        ' Every step below has the same shape: the call runs first, then its result goes to
        ' RunTest with 2 as the second argument and False as the fourth, and any RunTest result
        ' other than 1 returns 0.
        If RunTest(dmEnableDeviceUnderTestMode(master.Handle), 2, "dmEnableDeviceUnderTestMode", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(dmRegisterReq(master.Handle), 2, "dmRegisterReq", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(dmSetEventFilterAutoacceptConnection(master.Handle), 2, "dmSetEventFilterAutoacceptConnection", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(dmSlave(master.Handle), 2, "dmSlave", False) <> 1 Then
            Return returnValue
        End If

        ' The dm and hci scan activity calls pass the same pair, 4096 and 18 for inquiry and 2048
        ' and 18 for page, and both scan-enable calls pass 3.
        If RunTest(dmWriteInquiryScanActivity(master.Handle, 4096, 18), 2, "dmWriteInquiryScanActivity", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(dmWritePageScanActivity(master.Handle, 2048, 18), 2, "dmWritePageScanActivity", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(dmWriteScanEnable(master.Handle, 3), 2, "dmWriteScanEnable", False) <> 1 Then
            Return returnValue
        End If

        ' aclConn0 is a class-level value reused by every connection-based call in this method,
        ' from here through the ACL, link policy and encryption calls further down.
        If RunTest(hciConnectionStatus(master.Handle, aclConn0), 2, "hciConnectionStatus", False) <> 1 Then
            Return returnValue
        End If

        ' The address is passed as three literals, 20752, 91 and 2, repeated unchanged in
        ' hciCreateConnectionNoInquiry, hciGetConnectionHandle, hciReadRemoteNameRequest and
        ' hciCreateConnectionNoWait, so a change must be made in all of them.
        If RunTest(hciCreateConnection(master.Handle, 20752, 91, 2, HCI_ALL_ACL_PKTS, aclConn0), 2, "hciCreateConnection", False) <> 1 Then
            Return returnValue
        End If

        ' Takes the clock offset from slave.ClockOffset rather than a literal.
        If RunTest(hciCreateConnectionNoInquiry(master.Handle, 20752, 91, 2, HCI_ALL_ACL_PKTS, 1, 0, slave.ClockOffset, 1, aclConn0), 2, "hciCreateConnectionNoInquiry", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciCreateScoConnection(master.Handle, aclConn0, HCI_ADD_SCO_ALL_PKTS, scoConn0), 2, "hciCreateScoConnection", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciDisconnect(master.Handle, aclConn0), 2, "hciDisconnect", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciEnableDeviceUnderTestMode(master.Handle), 2, "hciEnableDeviceUnderTestMode", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciExitSniff(master.Handle, aclConn0), 2, "hciExitSniff", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciGetConnectionHandle(master.Handle, 20752, 91, 2, aclConn0), 2, "hciGetConnectionHandle", False) <> 1 Then
            Return returnValue
        End If

        ' inquiryResultsSize is also passed to hciGetAclFileName and assigned in the hq block, so
        ' it is not a value owned by this call alone.
        If RunTest(hciGetInquiryResults(master.Handle, laps, uaps, naps, clockOffsets, 0, inquiryResultsSize), 2, "hciGetInquiryResults", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciGetLinkQuality(master.Handle, aclConn0, linkQuality), 2, "hciGetLinkQuality", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciInquiry(master.Handle, 10, 0, GIAC), 2, "hciInquiry", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciInquiryCancel(master.Handle), 2, "hciInquiryCancel", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciReadRemoteNameRequest(master.Handle, 20752, 91, 2, &H1, &H0, 0, name), 2, "hciReadRemoteNameRequest", False) <> 1 Then
            Return returnValue
        End If

        ' Declared here as two UInt32 entries (indices 0 and 1) because the hq block reuses it for
        ' hqGetBer.
        Dim versionInfo(1) As UInt32
        If RunTest(hciReadRemoteVersionInformation(master.Handle, aclConn0, versionInfo), 2, "hciReadRemoteVersionInformation", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciSetEventFilterAutoacceptConnection(master.Handle), 2, "hciSetEventFilterAutoacceptConnection", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciSlave(master.Handle), 2, "hciSlave", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciSniffMode(master.Handle, aclConn0, 5000, 1000, 0, 10000), 2, "hciSniffMode", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciWriteInquiryScanActivity(master.Handle, 4096, 18), 2, "hciWriteInquiryScanActivity", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciWriteLinkPolicySettings(master.Handle, aclConn0, 0), 2, "hciWriteLinkPolicySettings", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciWritePageScanActivity(master.Handle, 2048, 18), 2, "hciWritePageScanActivity", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciWriteScanEnable(master.Handle, 3), 2, "hciWriteScanEnable", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciResetAclState(master.Handle), 2, "hciResetAclState", False) <> 1 Then
            Return returnValue
        End If

        ' Reuses the name builder from hciReadRemoteNameRequest and the inquiryResultsSize
        ' variable from hciGetInquiryResults.
        If RunTest(hciGetAclFileName(master.Handle, name, inquiryResultsSize), 2, "hciGetAclFileName", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciSendAclData(master.Handle, aclConn0, data, 10), 2, "hciSendAclData", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciSendAclFile(master.Handle, aclConn0, "file.txt"), 2, "hciSendAclFile", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciGetAclState(master.Handle, aclState), 2, "hciGetAclState", False) <> 1 Then
            Return returnValue
        End If

        ' Authentication is enabled with 1 before the connection, link-key and PIN steps that
        ' follow.
        If RunTest(hciWriteAuthenticationEnable(master.Handle, 1), 2, "hciWriteAuthenticationEnable", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciCreateConnectionNoWait(master.Handle, 20752, 91, 2, HCI_ALL_ACL_PKTS, 1, 0, 0, 1), 2, "hciCreateConnectionNoWait", False) <> 1 Then
            Return returnValue
        End If

        ' From here the link-key and PIN steps take the peer's address from slave.BtAddr instead
        ' of the literal triplet used above.
        If RunTest(hciWaitForLinkKeyRequest(master.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap), 2, "hciWaitForLinkKeyRequest", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciLinkKeyRequestNegativeReply(master.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap), 2, "hciLinkKeyRequestNegativeReply", False) <> 1 Then
            Return returnValue
        End If


        If RunTest(hciWaitForPinCodeRequest(master.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap), 2, "hciWaitForPinCodeRequest", False) <> 1 Then
            Return returnValue
        End If

        ' Passes a length of 10 with the data buffer, which has 11 bytes, so the length fits.
        If RunTest(hciPinCodeRequestReply(master.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap, 10, data), 2, "hciPinCodeRequestReply", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciWaitForConnectionComplete(master.Handle, aclConn0), 2, "hciWaitForConnectionComplete", False) <> 1 Then
            Return returnValue
        End If

        If RunTest(hciSetConnectionEncryption(master.Handle, aclConn0, 1), 2, "hciSetConnectionEncryption", False) <> 1 Then
            Return returnValue
        End If

        ' Passes the first byte of the same data buffer used by the ACL and PIN calls.
        If RunTest(hciWaitForEncryptionChange(master.Handle, data(0)), 2, "hciWaitForEncryptionChange", False) <> 1 Then
            Return returnValue
        End If

        ' The hq and radiotest block runs only when master.HQSupported is not True. When it is
        ' True, these twelve calls are skipped and the method goes straight to returning 1.
        If master.HQSupported <> True Then

            If RunTest(hqGetBer(master.Handle, 5000, versionInfo), 2, "hqGetBer", False) <> 1 Then
                Return returnValue
            End If
            inquiryResultsSize = versionInfo(0)

            ' Two UInt16 entries shared by the four hq calls that follow.
            Dim radioStatArray(1) As UInt16
            If RunTest(hqGetRadioStatus(master.Handle, radioStatArray, 5000), 2, "hqGetRadioStatus", False) <> 1 Then
                Return returnValue
            End If

            If RunTest(hqGetRssi(master.Handle, 5000, 0, radioStatArray), 2, "hqGetRssi", False) <> 1 Then
                Return returnValue
            End If

            If RunTest(hqGetRxdata(master.Handle, 1000, radioStatArray), 2, "hqGetRxdata", False) <> 1 Then
                Return returnValue
            End If

            If RunTest(hqGetSettle(master.Handle, radioStatArray), 2, "hqGetSettle", False) <> 1 Then
                Return returnValue
            End If

            ' radiotestBer1, radiotestRxdata1 and radiotestRxstart2 pass 2441 as the second
            ' argument, where radiotestBer2, radiotestBerLoopback and radiotestRxdata2 pass 0.
            If RunTest(radiotestBer1(master.Handle, 2441, 0, 0, 10000), 2, "radiotestBer1", False) <> 1 Then
                Return returnValue
            End If

            If RunTest(radiotestBer2(master.Handle, 0, 0, 0, 10000), 2, "radiotestBer2", False) <> 1 Then
                Return returnValue
            End If

            If RunTest(radiotestBerLoopback(master.Handle, 0, 0, 0, 10000), 2, "radiotestBerLoopback", False) <> 1 Then
                Return returnValue
            End If

            If RunTest(radiotestRadioStatus(master.Handle), 2, "radiotestRadioStatus", False) <> 1 Then
                Return returnValue
            End If

            If RunTest(radiotestRxdata1(master.Handle, 2441, 0, 0), 2, "radiotestRxdata1", False) <> 1 Then
                Return returnValue
            End If

            If RunTest(radiotestRxdata2(master.Handle, 0, 0, 0), 2, "radiotestRxdata2", False) <> 1 Then
                Return returnValue
            End If

            If RunTest(radiotestRxstart2(master.Handle, 2441, 0, 0, 10), 2, "radiotestRxstart2", False) <> 1 Then
                Return returnValue
            End If

        End If

        ' Reached only when no step returned early.
        returnValue = 1
        Return returnValue

    End Function
    ''' <summary>
    ''' When the connection fails to open, neither the plan nor the close runs, and Exit Function
    ''' returns the Integer default 0 because returnValue is not the function's own return variable.
    ''' </summary>
    Public Function TestPlanBccmdFMWrapper() As Integer
        Dim returnValue As Integer = 0

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then
            Exit Function
        End If

        ' TestPlanFmRx is called before RunTest is entered, so the plan has already finished when
        ' RunTest receives its result; returnValue holds whatever RunTest returns for it.
        returnValue = RunTest(TestPlanFmRx, 1, "TestPlanFmRx", False)

        ' This step runs whatever TestPlanFmRx returned, so the connection opened above is closed
        ' even when the plan fails. A failed close fails the plan; a passed one keeps the plan's
        ' result held in returnValue.
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then returnValue = 0
        Return returnValue

    End Function
    ''' <summary>
    ''' Returns 1 only when every BCCMD step passes RunTestBccmd and the status check holds; each
    ''' Exit Function returns the Integer default 0. The RDS PI result at the end is logged but does
    ''' not change the return value. With every step passing, the fixed sleeps add up to 22 seconds:
    ''' 1 after tuning and 3 after each of the seven audio set-ups.
    ''' </summary>
    Private Function TestPlanFmRx() As Integer
        Dim returnValue As Integer = 0
        ' I2CData and I2CClk are read only on BC5FM chips, and they are logged, not checked.
        Dim I2CData, I2CClk As Byte
        Dim fmStat As Byte
        Dim fmRssi As SByte
        Dim fmSnr As Short
        Dim fmIfOffset As Short
        Dim rdsPiMatch As Byte

        'This test plan is expected to fail on chips that don't yet support
        'this functionality.  Add the chip name to this list when it DOES
        'start supporting it.
        If ChipHasFmRx(master.ChipType) = False Then
            ' Fails the plan through IncrementFailures and returns 0 before any BCCMD is sent to
            ' the device.
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            Exit Function
        End If

        'Each chip has its own audio configuration settings.  This boolean keeps
        'track of whether we have to call bccmdDisconnectAudio after changing them.
        'It will be changed to false if the chip automatically un-configures the
        'audio parameters when you change them (i.e. if during bccmdFmSetupAudio
        'the chip internally calls something similar to bccmdDisconnectAudio).
        Dim disconnectAudioRequired As Boolean = True
        If master.ChipType = BCTypes.BC5FM Then
            'The 'Disconnect Audio' BCCMD operation causes the EEPROM to get
            'read, and BC5 doesn't send the correct string back if it reads the 
            'EEPROM too late (i.e when we're expecting a response to the BCCMD
            'operation.  So we assume it unconfigures audio parameters
            'automatically when you change them during bccmdFmSetupAudio
            'Note: this was a problem in the Musketeer BC5 firmware, unlike the
            'newer VP09 firmware which would probably be O.K.
            disconnectAudioRequired = False
        End If

        If master.ChipType = BCTypes.BC5FM Then
            'This bit (USI0 in the SDC) is used to select between BD+ and and
            'BC4/5 controls I2C peripherals.
            'If this bit is high, then the I2C data and clock lines are
            'routed to port 2.  If the bit is low, the lines are routed to
            'the BD+ controller.
            If RunTestBccmd(master.Handle, bccmdBC5FMGetI2CState(master.Handle, I2CData, I2CClk), 1, "bccmdBC5FMGetI2CState") <> 1 Then
                Exit Function
            End If
            ' Values are logged in decimal through CStr; once the read itself passes, no value
            ' makes this step fail.
            Log("I2C_DATA = " & CStr(I2CData))
            Log("I2C_CLK = " & CStr(I2CClk))
        End If

        ' Runs before the status read, so the check below sees the state after this power-on
        ' request with argument 1.
        If RunTestBccmd(master.Handle, bccmdFmSwitchPower(master.Handle, 1), 1, "bccmdFmSwitchPower") <> 1 Then
            Exit Function
        End If

        If RunTestBccmd(master.Handle, bccmdFmGetStatus(master.Handle, fmStat), 1, "bccmdFmGetStatus") <> 1 Then
            Exit Function
        End If
        Log("Status = " & CStr(fmStat))
        ' Only the low three bits are compared. A status of &H09 masks to 1 and passes, while &H02
        ' masks to 2 and fails the plan through IncrementFailures.
        If (fmStat And &H7) <> 1 Then
            Log("Status should = 1 at this point")
            IncrementFailures()
            Exit Function
        End If

        ' 105600 is passed as the frequency, and the RSSI, SNR and IF offset reads that follow
        ' come after a 1-second pause.
        If RunTestBccmd(master.Handle, bccmdFmSetFreq(master.Handle, 105600), 1, "bccmdFmSetFreq") <> 1 Then
            Exit Function
        End If
        System.Threading.Thread.Sleep(1000)

        If RunTestBccmd(master.Handle, bccmdFmGetRssi(master.Handle, fmRssi), 1, "bccmdFmGetRssi") <> 1 Then
            Exit Function
        End If
        ' RSSI, SNR and IF offset are only logged, so their values never fail the plan. fmRssi is
        ' an SByte and the other two are Short, so negative readings log with a minus sign.
        Log("RSSI = " & CStr(fmRssi))

        If RunTestBccmd(master.Handle, bccmdFmGetSnr(master.Handle, fmSnr), 1, "bccmdFmGetSnr") <> 1 Then
            Exit Function
        End If
        Log("SNR = " & CStr(fmSnr))

        If RunTestBccmd(master.Handle, bccmdFmGetIfOffset(master.Handle, fmIfOffset), 1, "bccmdFmGetIfOffset") <> 1 Then
            Exit Function
        End If
        Log("IF Offset = " & CStr(fmIfOffset))

        ' Seven set-ups follow in this order, with arguments (0,&H10,0), (0,&H10,1), (0,&H10,2),
        ' (1,0,2), (2,0,2), (3,0,2) and (4,0,2). In each, a failed call returns 0. A passed call
        ' is followed by a 3-second sleep and, unless disconnectAudioRequired was cleared for
        ' BC5FM, by a bccmdDisconnectAudio call that must also pass.
        If RunTestBccmd(master.Handle, bccmdFmSetupAudio(master.Handle, 0, &H10, 0), 1, "bccmdFmSetupAudio") <> 1 Then
            Exit Function
        Else
            System.Threading.Thread.Sleep(3000)
            ' On BC5FM this branch is skipped, so consecutive set-ups run with no disconnect
            ' between them.
            If disconnectAudioRequired = True Then
                If RunTestBccmd(master.Handle, bccmdDisconnectAudio(master.Handle), 1, "bccmdDisconnectAudio") <> 1 Then
                    Exit Function
                End If
            End If
        End If
        ' Same pattern with the third argument set to 1. Only the arguments differ between these
        ' seven blocks, so a change to the pattern must be copied into all of them.
        If RunTestBccmd(master.Handle, bccmdFmSetupAudio(master.Handle, 0, &H10, 1), 1, "bccmdFmSetupAudio") <> 1 Then
            Exit Function
        Else
            System.Threading.Thread.Sleep(3000)
            If disconnectAudioRequired = True Then
                If RunTestBccmd(master.Handle, bccmdDisconnectAudio(master.Handle), 1, "bccmdDisconnectAudio") <> 1 Then
                    Exit Function
                End If
            End If
        End If

        If RunTestBccmd(master.Handle, bccmdFmSetupAudio(master.Handle, 0, &H10, 2), 1, "bccmdFmSetupAudio") <> 1 Then
            Exit Function
        Else
            System.Threading.Thread.Sleep(3000)
            If disconnectAudioRequired = True Then
                If RunTestBccmd(master.Handle, bccmdDisconnectAudio(master.Handle), 1, "bccmdDisconnectAudio") <> 1 Then
                    Exit Function
                End If
            End If
        End If

        ' From here the first argument steps from 1 to 4, with the second at 0 and the third fixed
        ' at 2.
        If RunTestBccmd(master.Handle, bccmdFmSetupAudio(master.Handle, 1, 0, 2), 1, "bccmdFmSetupAudio") <> 1 Then
            Exit Function
        Else
            System.Threading.Thread.Sleep(3000)
            If disconnectAudioRequired = True Then
                If RunTestBccmd(master.Handle, bccmdDisconnectAudio(master.Handle), 1, "bccmdDisconnectAudio") <> 1 Then
                    Exit Function
                End If
            End If
        End If

        If RunTestBccmd(master.Handle, bccmdFmSetupAudio(master.Handle, 2, 0, 2), 1, "bccmdFmSetupAudio") <> 1 Then
            Exit Function
        Else
            System.Threading.Thread.Sleep(3000)
            If disconnectAudioRequired = True Then
                If RunTestBccmd(master.Handle, bccmdDisconnectAudio(master.Handle), 1, "bccmdDisconnectAudio") <> 1 Then
                    Exit Function
                End If
            End If
        End If

        If RunTestBccmd(master.Handle, bccmdFmSetupAudio(master.Handle, 3, 0, 2), 1, "bccmdFmSetupAudio") <> 1 Then
            Exit Function
        Else
            System.Threading.Thread.Sleep(3000)
            If disconnectAudioRequired = True Then
                If RunTestBccmd(master.Handle, bccmdDisconnectAudio(master.Handle), 1, "bccmdDisconnectAudio") <> 1 Then
                    Exit Function
                End If
            End If
        End If

        If RunTestBccmd(master.Handle, bccmdFmSetupAudio(master.Handle, 4, 0, 2), 1, "bccmdFmSetupAudio") <> 1 Then
            Exit Function
        Else
            System.Threading.Thread.Sleep(3000)
            If disconnectAudioRequired = True Then
                If RunTestBccmd(master.Handle, bccmdDisconnectAudio(master.Handle), 1, "bccmdDisconnectAudio") <> 1 Then
                    Exit Function
                End If
            End If
        End If

        ' &HC3AC is the value passed for checking and 3000 the third argument. rdsPiMatch is only
        ' logged, so a mismatch still lets the plan return 1 as long as the command itself passes
        ' RunTestBccmd.
        If RunTestBccmd(master.Handle, bccmdFmVerifyRDSPi(master.Handle, &HC3AC, 3000, rdsPiMatch), 1, "bccmdFmVerifyRDSPi") <> 1 Then
            Exit Function
        Else
            If rdsPiMatch = 1 Then
                Log("PI value matched")
            Else
                Log("PI value did not match")
            End If
        End If

        ' Reached only after every step above passed.
        returnValue = 1
        Return returnValue

    End Function
    ''' <summary>
    ''' Uses the same open, run and close order as TestPlanBccmdFMWrapper, with TestPlanFmTx as the
    ''' plan, and returns the plan's result, or a failure when the close fails.
    ''' </summary>
    Public Function TestPlanBccmdFMTxWrapper() As Integer
        ' The early exit below does not return this variable; Exit Function returns the function's
        ' own Integer default 0.
        Dim returnValue As Integer = 0

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then
            Exit Function
        End If

        ' TestPlanFmTx runs before RunTest is entered, and the connection is closed below whatever
        ' it returned.
        returnValue = RunTest(TestPlanFmTx, 1, "TestPlanFmTx", False)

        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then returnValue = 0
        Return returnValue

    End Function

End Class
