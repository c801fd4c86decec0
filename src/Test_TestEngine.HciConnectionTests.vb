' Runs Bluetooth test cases against two devices, master and slave, through the TestEngine API.
' Each case returns 1 on success and 0 otherwise. Every step is wrapped in RunTest or
' RunTestBccmd, and a case returns at the first step whose result is not 1, so later steps assume
' all earlier ones succeeded. The inquiry cases read the slave's address and store the clock
' offset that the master sees in slave.ClockOffset; the no-inquiry connection cases pass that
' offset back when connecting. Connection handles live in the shared aclConn0 and scoConn0, and
' the ACL data case drives TransmitFile, which polls the slave until a file arrives and compares
' it with the one sent.
Partial Friend Class Test_TestEngine
    Inherits Test


    '---------------- Private Member Variables -------------------

    Private Function TestDMDutMode() As Integer
        Dim linkCount As UInt16
        Dim linkHandle(1) As UInt16

        ' The result starts at 0 so that every early Exit Function reports failure; only reaching
        ' the last line sets it to 1. The same pattern holds in every case below.
        TestDMDutMode = 0

        ' Set E&M destination to dm
        linkCount = 1
        ' psWrite is given linkCount = 1, so only element 0 of the two-element linkHandle array is
        ' written. Value 1 here and value 0 in the inquiry cases give the two destinations that
        ' the comments name.
        linkHandle(0) = 1
        If RunTest(TestEngine.psWrite(master.Handle, PSKEY_ONCHIP_HCI_CLIENT, PS_STORES_I, linkCount, linkHandle), 1, "psWrite", False) <> 1 Then
            Exit Function
        End If

        ' Use BCCMD to cold reset device
        If RunTestBccmd(master.Handle, TestEngine.bccmdSetColdReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetColdReset") <> 1 Then
            Exit Function
        End If

        ' Register the registered DM client
        If RunTest(TestEngine.dmRegisterReq(master.Handle), 1, "dmRegisterReq", False) <> 1 Then
            Exit Function
        End If

        ' Set the radio into slave mode
        If RunTest(TestEngine.dmSlave(master.Handle), 1, "dmSlave", False) <> 1 Then
            Exit Function
        End If

        ' Set the radio into device under test mode.  Once the following
        '  call is made, the radio will not respond to any further
        '  commands until it is reset.
        If RunTest(TestEngine.dmEnableDeviceUnderTestMode(master.Handle), 1, "dmEnableDeviceUnderTestMode", False) <> 1 Then
            Exit Function
        End If

        ' Use BCCMD to cold reset device
        If RunTestBccmd(master.Handle, TestEngine.bccmdSetColdReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetColdReset") <> 1 Then
            Exit Function
        End If

        ' The case checks only that each command is accepted; nothing is sent to the radio while
        ' it is in device under test mode apart from the final reset.
        TestDMDutMode = 1
    End Function

    ''' <summary>
    ''' Configures the slave under DM control to scan and auto-accept connections, routes the master
    ''' to HCI, then has the master run up to five inquiries looking for the slave's own address. On
    ''' a match it stores the slave's clock offset for later connections.
    ''' </summary>
    Private Function TestDMInquiry() As Integer

        Dim i As Integer
        ' A VB bound of MAX_INQUIRY_RESULTS gives one element more than the limit passed to
        ' hciGetInquiryResults.
        Dim inquiryLap(MAX_INQUIRY_RESULTS) As UInt32
        Dim inquiryUap(MAX_INQUIRY_RESULTS) As Byte
        Dim inquiryNap(MAX_INQUIRY_RESULTS) As UInt16
        Dim numResps As UInt32
        Dim foundIt As Integer
        Dim linkCount As UInt16
        Dim linkHandle(1) As UInt16
        Dim clockOffset(MAX_INQUIRY_RESULTS) As UInt16
        Dim count As Integer

        TestDMInquiry = 0

        ' Get the BT address
        If RunTest(TestEngine.psReadBdAddr(slave.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap), 1, "psReadBdAddr", False) <> 1 Then
            Exit Function
        End If

        ' Set E&M destination to dm
        linkCount = 1
        ' The slave's PS key is written before its cold reset, and the DM registration and scan
        ' settings are sent only after that reset succeeds.
        linkHandle(0) = 1
        If RunTest(TestEngine.psWrite(slave.Handle, PSKEY_ONCHIP_HCI_CLIENT, PS_STORES_I, linkCount, linkHandle), 1, "psWrite", False) <> 1 Then
            Exit Function
        End If

        ' Use BCCMD to cold reset device
        If RunTestBccmd(slave.Handle, TestEngine.bccmdSetColdReset(slave.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetColdReset") <> 1 Then
            Exit Function
        End If

        ' Register the registered DM client
        If RunTest(TestEngine.dmRegisterReq(slave.Handle), 1, "dmRegisterReq", False) <> 1 Then
            Exit Function
        End If

        ' Configure device to accept connections
        If RunTest(TestEngine.dmSetEventFilterAutoacceptConnection(slave.Handle), 1, "dmSetEventFilterAutoacceptConnection", False) <> 1 Then
            Exit Function
        End If

        ' Write scan enable
        If RunTest(TestEngine.dmWriteScanEnable(slave.Handle, 3), 1, "dmWriteScanEnable", False) <> 1 Then
            Exit Function
        End If

        ' Set the inquiry scan activity
        If RunTest(TestEngine.dmWriteInquiryScanActivity(slave.Handle, 4096, 18), 1, "dmWriteInquiryScanActivity", False) <> 1 Then
            Exit Function
        End If

        ' Set the page scan activity
        If RunTest(TestEngine.dmWritePageScanActivity(slave.Handle, 2048, 18), 1, "dmWritePageScanActivity", False) <> 1 Then
            Exit Function
        End If

        ' Set E&M destination to hci for master
        linkCount = 1
        ' Only element 0 changes here; linkCount stays 1 from the slave write above.
        linkHandle(0) = 0
        If RunTest(TestEngine.psWrite(master.Handle, PSKEY_ONCHIP_HCI_CLIENT, PS_STORES_I, linkCount, linkHandle), 1, "psWrite", False) <> 1 Then
            Exit Function
        End If

        ' Use BCCMD to cold reset device
        If RunTestBccmd(master.Handle, TestEngine.bccmdSetColdReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetColdReset") <> 1 Then
            Exit Function
        End If

        ' Inquiry to determine if other device is responding
        foundIt = -1
        ' foundIt of -1 means no match yet, and count bounds the number of inquiry rounds.
        count = 0
        ' The condition is always true, so the loop ends only through Exit Do on a match, Exit Do
        ' after the fifth unmatched round, or Exit Function when an inquiry call fails. For
        ' example, no match in rounds 1 to 5 leaves count at 5 and foundIt at -1.
        Do While (1)

            Log("Inquiring...")

            ' Start an inquiry
            If RunTest(TestEngine.hciInquiry(master.Handle, 10, 0, GIAC), 1, "hciInquiry", False) <> 1 Then
                Exit Function
            End If

            ' Get the results
            If RunTest(TestEngine.hciGetInquiryResults(master.Handle, inquiryLap, inquiryUap, inquiryNap, clockOffset, MAX_INQUIRY_RESULTS, numResps), 1, "hciGetInquiryResults", False) <> 1 Then
                Exit Function
            End If

            ' Determine if we found our device
            For i = 0 To numResps - 1

                ' numResps is UInt32 and 1 is Integer, so numResps - 1 is computed as Long; with
                ' zero responses the bound is -1 and the body is skipped instead of overflowing. A
                ' result matches only when lap, uap and nap all equal the slave's.
                If inquiryLap(i) = slave.BtAddr.lap And inquiryUap(i) = slave.BtAddr.uap And inquiryNap(i) = slave.BtAddr.nap Then
                    foundIt = i
                    slave.ClockOffset = clockOffset(i)
                    ' Exit Do leaves both the For and the Do loop, so foundIt stays a valid index
                    ' into result arrays that are not written again.
                    Exit Do
                End If
            Next i

            ' Increment our retry counter
            count = count + 1

            ' Break if we make many attempts without success
            If count >= 5 Then
                Exit Do
            End If
        Loop

        ' Determine if we found our device
        If foundIt >= 0 Then
            ' The address is logged as nap-uap-lap, most significant part first, from the matching
            ' inquiry result.
            Log("Found Device : " & Hex(inquiryNap(foundIt)) & "-" & _
                Hex(inquiryUap(foundIt)) & "-" & _
                Hex(inquiryLap(foundIt)))

            Log("Clock Offset : " & clockOffset(foundIt))

            TestDMInquiry = 1
        Else
            Log("Failed To Find Device : " & Hex(slave.BtAddr.nap) & "-" & _
                Hex(slave.BtAddr.uap) & "-" & _
                Hex(slave.BtAddr.lap))

            ' Only a miss after all five rounds calls IncrementFailures here; a failed RunTest
            ' step above returns 0 without this call.
            IncrementFailures()
        End If

    End Function


    ''' <summary>
    ''' Uses the same discovery loop as TestDMInquiry, but both devices are routed to HCI and warm
    ''' reset instead of cold reset. The slave is made discoverable with hciSlave rather than with
    ''' individual DM scan settings.
    ''' </summary>
    Private Function TestHCIInquiry() As Integer

        Dim i As Integer
        Dim inquiryLap(MAX_INQUIRY_RESULTS) As UInt32
        Dim inquiryUap(MAX_INQUIRY_RESULTS) As Byte
        Dim inquiryNap(MAX_INQUIRY_RESULTS) As UInt16
        Dim numResps As UInt32
        Dim foundIt As Integer
        Dim linkCount As UInt16
        Dim linkHandle(1) As UInt16
        Dim clockOffset(MAX_INQUIRY_RESULTS) As UInt16
        Dim count As Integer

        TestHCIInquiry = 0

        ' Get the BT address
        If RunTest(TestEngine.psReadBdAddr(slave.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap), 1, "psReadBdAddr", False) <> 1 Then
            Exit Function
        End If

        ' Set E&M destination to hci for master
        linkCount = 1
        ' linkCount and linkHandle are reused unchanged for the slave write that follows, so both
        ' devices receive the same value 0.
        linkHandle(0) = 0
        If RunTest(TestEngine.psWrite(master.Handle, PSKEY_ONCHIP_HCI_CLIENT, PS_STORES_I, linkCount, linkHandle), 1, "psWrite", False) <> 1 Then
            Exit Function
        End If

        ' Set E&M destination to hci for slave
        If RunTest(TestEngine.psWrite(slave.Handle, PSKEY_ONCHIP_HCI_CLIENT, PS_STORES_I, linkCount, linkHandle), 1, "psWrite", False) <> 1 Then
            Exit Function
        End If

        ' Use BCCMD to warm reset device
        If RunTestBccmd(master.Handle, TestEngine.bccmdSetWarmReset(master.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1 Then
            Exit Function
        End If

        ' Use BCCMD to warm reset device
        If RunTestBccmd(slave.Handle, TestEngine.bccmdSetWarmReset(slave.Handle, TEST_WARM_RESET_TIMEOUT), 1, "bccmdSetWarmReset") <> 1 Then
            Exit Function
        End If
        ' Both warm resets are issued before this 5000 ms pause, and the first command to the
        ' slave, hciSlave, comes only after it.
        Threading.Thread.Sleep(5000)

        ' Set the radio into slave mode
        If RunTest(TestEngine.hciSlave(slave.Handle), 1, "hciSlave", False) <> 1 Then
            Exit Function
        End If

        ' Inquiry to determine if other device is responding
        foundIt = -1
        count = 0
        ' The loop, its five-round bound and the match test are identical to those in
        ' TestDMInquiry, and a match again sets slave.ClockOffset.
        Do While (1)

            Log("Inquiring...")

            ' Start an inquiry
            If RunTest(TestEngine.hciInquiry(master.Handle, 10, 0, GIAC), 1, "hciInquiry", False) <> 1 Then
                Exit Function
            End If

            ' Get the results
            If RunTest(TestEngine.hciGetInquiryResults(master.Handle, inquiryLap, inquiryUap, inquiryNap, clockOffset, MAX_INQUIRY_RESULTS, numResps), 1, "hciGetInquiryResults", False) <> 1 Then
                Exit Function
            End If

            ' Determine if we found our device
            For i = 0 To numResps - 1

                If inquiryLap(i) = slave.BtAddr.lap And inquiryUap(i) = slave.BtAddr.uap And inquiryNap(i) = slave.BtAddr.nap Then
                    foundIt = i
                    slave.ClockOffset = clockOffset(i)
                    Exit Do
                End If
            Next i

            ' Increment our retry counter
            count = count + 1

            ' Break if we make many attempts without success
            If count >= 5 Then
                Exit Do
            End If
        Loop

        ' Determine if we found our device
        If foundIt >= 0 Then
            Log("Found Device : " & Hex(inquiryNap(foundIt)) & "-" & _
                Hex(inquiryUap(foundIt)) & "-" & _
                Hex(inquiryLap(foundIt)))

            Log("Clock Offset : " & clockOffset(foundIt))

            TestHCIInquiry = 1
        Else
            Log("Failed To Find Device : " & Hex(slave.BtAddr.nap) & "-" & _
                Hex(slave.BtAddr.uap) & "-" & _
                Hex(slave.BtAddr.lap))

            IncrementFailures()
        End If

    End Function


    '---------------- HCI With Events ----------------

    Private Function TestHCIConnection() As Integer
        ' Bound 4 gives five elements; only indices 0 to 3 are logged after the version read.
        Dim linkVersion(4) As UInt32
        Dim linkQuality As Byte

        ' Connects by slave.BtAddr without an inquiry of its own, so the address must already be
        ' set, as the inquiry cases set it.
        TestHCIConnection = 0

        ' ---------------- Create Connection ----------------
        If RunTest(TestEngine.hciCreateConnection(master.Handle, _
                                           slave.BtAddr.lap, _
                                           slave.BtAddr.uap, _
                                           slave.BtAddr.nap, _
                                           HCI_ALL_ACL_PKTS, _
                                           aclConn0), 1, "hciCreateConnection", False) <> 1 Then
            Exit Function
        End If
        ' aclConn0 and scoConn0 are class fields rather than locals, so the handles from this case
        ' remain after it returns and the next connection case overwrites them. The version,
        ' status, quality and SCO calls all use aclConn0.
        Log("Connection handle = " & (aclConn0))

        ' ---------------- Version Information ----------------
        If RunTest(TestEngine.hciReadRemoteVersionInformation(master.Handle, _
                                                       aclConn0, _
                                                       linkVersion), 1, "hciReadRemoteVersionInformation", False) <> 1 Then
            Exit Function
        End If
        ' Index 0 is logged as a connection handle, and indices 1 to 3 as LMP version,
        ' manufacturer and LMP sub version.
        Log("Connection Handle = " & (linkVersion(0)))
        Log("LMP Version = " & CStr(linkVersion(1)))
        Log("Manufacturer = " & CStr(linkVersion(2)))
        Log("LMP Sub Version = " & CStr(linkVersion(3)))

        ' ---------------- Check Connection Status ----------------
        If RunTest(TestEngine.hciConnectionStatus(master.Handle, aclConn0), 1, "hciConnectionStatus", False) <> 1 Then
            Exit Function
        End If

        ' ---------------- Get Link Quality ----------------
        If RunTest(TestEngine.hciGetLinkQuality(master.Handle, aclConn0, linkQuality), 1, "hciGetLinkQuality", False) <> 1 Then
            Exit Function
        End If
        Log("Link Quality = " & CStr(linkQuality))

        ' ---------------- Create Sco Connection ----------------
        ' Set the map sco PCM bccmd for master and slave
        If RunTestBccmd(master.Handle, TestEngine.bccmdSetMapScoPcm(master.Handle, 1), 1, "bccmdSetMapScoPcm") <> 1 Then
            Exit Function
        End If
        ' The PCM mapping is set on both devices before the SCO link is created over aclConn0.
        If RunTestBccmd(slave.Handle, TestEngine.bccmdSetMapScoPcm(slave.Handle, 1), 1, "bccmdSetMapScoPcm") <> 1 Then
            Exit Function
        End If

        ' Create sco connection for master
        If RunTest(TestEngine.hciCreateScoConnection(master.Handle, aclConn0, HCI_ADD_SCO_ALL_PKTS, scoConn0), 1, "hciCreateScoConnection", False) <> 1 Then
            Exit Function
        End If

        ' ---------------- Disconnect Sco ----------------
        If RunTest(TestEngine.hciDisconnect(master.Handle, scoConn0), 1, "hciDisconnect", False) <> 1 Then
            Exit Function
        End If

        ' ---------------- Disconnect ----------------
        If RunTest(TestEngine.hciDisconnect(master.Handle, aclConn0), 1, "hciDisconnect", False) <> 1 Then
            ' The ACL link is disconnected only after the SCO link created over it. Only this
            ' failure also logs the master's teGetLastError before returning.
            Log("Last error = 0x" & Hex(TestEngine.teGetLastError(master.Handle)))
            Exit Function
        End If

        TestHCIConnection = 1
    End Function
    Private Function TestHciEdrConnection() As Integer
        Dim linkVersion(4) As UInt32
        Dim linkQuality As Byte
        Dim voiceSetting As UInt16


        TestHciEdrConnection = 0

        ' The comparison relies on the ordering of BlueCoreChipType: both devices must be at or
        ' above ecmd_chip_version_bluecore4_rom_bc6. Otherwise the case counts a failure and
        ' returns 0 without creating any link.
        If master.ChipType < BlueCoreChipType.ecmd_chip_version_bluecore4_rom_bc6 Or slave.ChipType < BlueCoreChipType.ecmd_chip_version_bluecore4_rom_bc6 Then
            Log("ERROR: EDR Support is required for this test")
            IncrementFailures()

        Else

            ' ---------------- Create Connection ----------------
            If RunTest(TestEngine.hciCreateConnection(master.Handle, _
                                               slave.BtAddr.lap, _
                                               slave.BtAddr.uap, _
                                               slave.BtAddr.nap, _
                                               HCI_ALL_ACL_PKTS, _
                                               aclConn0), 1, "hciCreateConnection", False) <> 1 Then
                Exit Function
            End If
            Log("Connection handle = " & (aclConn0))

            ' ---------------- Version Information ----------------
            If RunTest(TestEngine.hciReadRemoteVersionInformation(master.Handle, _
                                                           aclConn0, _
                                                           linkVersion), 1, "hciReadRemoteVersionInformation", False) <> 1 Then
                Exit Function
            End If
            Log("Connection Handle = " & (linkVersion(0)))
            Log("LMP Version = " & CStr(linkVersion(1)))
            Log("Manufacturer = " & CStr(linkVersion(2)))
            Log("LMP Sub Version = " & CStr(linkVersion(3)))

            ' ---------------- Check Connection Status ----------------
            If RunTest(TestEngine.hciConnectionStatus(master.Handle, aclConn0), 1, "hciConnectionStatus", False) <> 1 Then
                Exit Function
            End If

            ' ---------------- Get Link Quality ----------------
            If RunTest(TestEngine.hciGetLinkQuality(master.Handle, aclConn0, linkQuality), 1, "hciGetLinkQuality", False) <> 1 Then
                Exit Function
            End If
            Log("Link Quality = " & CStr(linkQuality))

            ' ---------------- Create Synchronous Connection ----------------

            voiceSetting = 0
            ' The value read here is only logged; it is replaced by a fixed setting before the
            ' writes below.
            If RunTest(TestEngine.hciReadVoiceSetting(master.Handle, voiceSetting), 1, "hciReadVoiceSetting", False) <> 1 Then
                Exit Function
            End If
            Log("Original voice setting = 0x" & Hex(voiceSetting))

            voiceSetting = &H61S
            ' The same value is written to the master and then the slave before the synchronous
            ' link is set up, and it is passed again to hciSetupScoConnection.
            If RunTest(TestEngine.hciWriteVoiceSetting(master.Handle, voiceSetting), 1, "hciWriteVoiceSetting", False) <> 1 Then
                Exit Function
            End If

            If RunTest(TestEngine.hciWriteVoiceSetting(slave.Handle, voiceSetting), 1, "hciWriteVoiceSetting", False) <> 1 Then
                Exit Function
            End If
            Log("Updated voice setting = 0x" & Hex(voiceSetting))

            ' Set the map sco PCM bccmd for master and slave
            If RunTestBccmd(master.Handle, TestEngine.bccmdSetMapScoPcm(master.Handle, 1), 1, "bccmdSetMapScoPcm") <> 1 Then
                Exit Function
            End If
            If RunTestBccmd(slave.Handle, TestEngine.bccmdSetMapScoPcm(slave.Handle, 1), 1, "bccmdSetMapScoPcm") <> 1 Then
                Exit Function
            End If

            ' Uses hciSetupScoConnection over aclConn0 instead of hciCreateScoConnection. scoConn0
            ' is then disconnected before the ACL link, as in TestHCIConnection.
            If RunTest(TestEngine.hciSetupScoConnection(master.Handle, _
                                                 aclConn0, _
                                                 8000, _
                                                 8000, _
                                                 32, _
                                                 voiceSetting, _
                                                 0, _
                                                 HCI_SETUP_SCO_ALL_PKTS, _
                                                 scoConn0), 1, "hciSetupScoConnection", False) <> 1 Then
                Exit Function
            End If

            ' ---------------- Disconnect Sco ----------------
            If RunTest(TestEngine.hciDisconnect(master.Handle, scoConn0), 1, "hciDisconnect", False) <> 1 Then
                Exit Function
            End If

            ' ---------------- Disconnect ----------------
            If RunTest(TestEngine.hciDisconnect(master.Handle, aclConn0), 1, "hciDisconnect", False) <> 1 Then
                Log("Last error = 0x" & Hex(TestEngine.teGetLastError(master.Handle)))
                Exit Function
            End If

            TestHciEdrConnection = 1

        End If

    End Function

    ''' <summary>
    ''' Connects without an inquiry, so it depends on slave.BtAddr and slave.ClockOffset from an
    ''' earlier inquiry case. hciSlave is sent to the slave before the master connects.
    ''' </summary>
    Private Function TestHCIConnectionNoInq() As Integer

        TestHCIConnectionNoInq = 0

        ' ---------------- Set Slave ----------------
        If RunTest(TestEngine.hciSlave(slave.Handle), 1, "hciSlave", False) <> 1 Then
            Exit Function
        End If

        ' ---------------- Create Connection ----------------
        If RunTest(TestEngine.hciCreateConnectionNoInquiry(master.Handle, _
                                                    slave.BtAddr.lap, _
                                                    slave.BtAddr.uap, _
                                                    slave.BtAddr.nap, _
                                                    HCI_ALL_ACL_PKTS, _
                                                    1, _
                                                    0, _
                                                    slave.ClockOffset, _
                                                    1, _
                                                    aclConn0), 1, "hciCreateConnectionNoInquiry", False) <> 1 Then
            Exit Function
        End If

        ' ---------------- Disconnect ----------------
        If RunTest(TestEngine.hciDisconnect(master.Handle, aclConn0), 1, "hciDisconnect", False) <> 1 Then
            Exit Function
        End If

        TestHCIConnectionNoInq = 1

    End Function

    ''' <summary>
    ''' Opens one ACL connection without an inquiry and sends three files over it through
    ''' TransmitFile, in the order small, medium, large. The first failing transfer ends the case
    ''' before the disconnect.
    ''' </summary>
    Private Function TestHCISendACLData() As Integer

        TestHCISendACLData = 0

        ' ---------------- Set Slave ----------------
        If RunTest(TestEngine.hciSlave(slave.Handle), 1, "hciSlave", False) <> 1 Then
            Exit Function
        End If

        ' ---------------- Create Connection ----------------
        If RunTest(TestEngine.hciCreateConnectionNoInquiry(master.Handle, _
                                                    slave.BtAddr.lap, _
                                                    slave.BtAddr.uap, _
                                                    slave.BtAddr.nap, _
                                                    HCI_ALL_ACL_PKTS, _
                                                    1, _
                                                    0, _
                                                    slave.ClockOffset, _
                                                    1, _
                                                    aclConn0), 1, "hciCreateConnectionNoInquiry", False) <> 1 Then
            Exit Function
        End If

        ' If an acl file is open it must be closed
        If RunTest(TestEngine.hciSendAclFile(master.Handle, aclConn0, GetTestFilePath("emptyfile.txt")), 0, "hciSendAclFile", False) <> 1 Then
            Exit Function
        End If

        ' The emptyfile.txt call above is checked against 0 rather than 1, while each TransmitFile
        ' call below must return 1.
        If RunTest(TransmitFile(GetTestFilePath("smallfile.txt")), 1, "SmallFile", False) <> 1 Then
            Exit Function
        End If

        If RunTest(TransmitFile(GetTestFilePath("mediumfile.txt")), 1, "MediumFile", False) <> 1 Then
            Exit Function
        End If

        If RunTest(TransmitFile(GetTestFilePath("largefile.txt")), 1, "LargeFile", False) <> 1 Then
            Exit Function
        End If

        ' ---------------- Disconnect ----------------
        If RunTest(TestEngine.hciDisconnect(master.Handle, aclConn0), 1, "hciDisconnect", False) <> 1 Then
            Exit Function
        End If

        TestHCISendACLData = 1
    End Function

    ''' <summary>
    ''' Sends one file from master to slave on aclConn0. It returns 1 only if the slave reports
    ''' state 3 and the file that the slave names matches the original.
    ''' </summary>
    Private Function TransmitFile(ByVal OrigFileName As String) As Integer
        Dim state As Integer
        Dim FileNameSize As UInt32
        Dim bytesRead As UInt32
        Dim FileName As New System.Text.StringBuilder

        TransmitFile = 0

        ' put in to allow look at log files
        Log("---------" + OrigFileName + "---------------")
        ' The banner and the one-second pause mark each file's entries in the log before the
        ' slave's ACL state is reset and the send begins.
        Threading.Thread.Sleep(1000)

        ' To be sure . . .
        If RunTest(TestEngine.hciResetAclState(slave.Handle), 1, "hciResetAclState", False) <> 1 Then
            Exit Function
        End If
        ' ---------------- SEND A TEST FILE ON ACL -------------------
        If RunTest(TestEngine.hciSendAclFile(master.Handle, aclConn0, OrigFileName), 1, "hciSendAclFile", False) <> 1 Then
            Exit Function
        End If


        ' polls counts status checks. Because Do ... Loop While tests its condition after the
        ' body, at least one poll runs. The wait is bounded by roughly ACL_POLL_LIMIT times
        ' RSSI_TIMEOUT plus the time the calls take.
        Dim polls As Integer = 0
        Do
            ' Polls every RSSI_TIMEOUT (500 ms). The loop ends on state 3 or 4, a failed call, or
            ' after ACL_POLL_LIMIT polls.
            System.Threading.Thread.Sleep(RSSI_TIMEOUT)
            polls += 1

            ' ---------------- CHECK IF FILE IS BEING RECEIVED ----------------
            If RunTest(TestEngine.hciGetAclState(slave.Handle, state), 1, "hciGetAclState", False) <> 1 Then
                Exit Function
            End If

            ' ---------------- CHECK How many Bytes have been read ----------------
            If RunTest(TestEngine.hciGetAclBytesRead(slave.Handle, bytesRead), 1, "hciGetAclBytesRead", False) <> 1 Then
                Exit Function
            End If
            Log("Bytes read = " & bytesRead)

        Loop While (state <> 3) And _
                   (state <> 4) And polls < ACL_POLL_LIMIT

        ' ---------------- IS FILE TRANSMISSION DONE ----------------
        If (state = 3) Then

            ' ---------------- GET SIZE OF ACL FILE NAME ----------------
            If RunTest(TestEngine.hciGetAclFileName(slave.Handle, FileName, FileNameSize), 1, "hciGetAclFileName", False) <> 1 Then
                Exit Function
            End If
            ' The first hciGetAclFileName call is used only for FileNameSize. The buffer is grown
            ' to that size and the same call is repeated to read the name itself.
            FileName.EnsureCapacity(FileNameSize)

            ' ---------------- GET NAME OF ACL FILE TO BE CONSUMED ----------------
            If RunTest(TestEngine.hciGetAclFileName(slave.Handle, FileName, FileNameSize), 1, "hciGetAclFileName", False) <> 1 Then
                Exit Function
            End If
            Log("ACL File Name = " + FileName.ToString())

            ' Check that acl file transfer has been successful
            If RunTest(FilesMatch(OrigFileName, FileName.ToString()), 1, "FilesMatch", False) <> 1 Then
                Exit Function
            End If

            ' Only state 3 reaches this line. State 4, or reaching ACL_POLL_LIMIT, skips the
            ' block, and the function returns the 0 set at the start with no failure logged here.
            TransmitFile = 1
        End If

    End Function

    ''' <summary>
    ''' Reads the slave address, then repeats set-slave, connect without inquiry and disconnect on
    ''' aclConn0, using the stored slave.ClockOffset. Any failed step returns 0 at once.
    ''' </summary>
    Private Function TestHCIConnectionMultiple() As Integer

        Dim count As Integer

        TestHCIConnectionMultiple = 0
        count = 0

        ' Get the BT address
        If RunTest(TestEngine.psReadBdAddr(slave.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap), 1, "psReadBdAddr", False) <> 1 Then
            Exit Function
        End If

        ' Create and connect multiple times
        Do
            ' count runs from 0 to 9, so the banners read Connection 0 through Connection 9 over
            ' exactly ten cycles.
            Log("----Connection " + CStr(count) + "----")

            ' ---------------- Set Slave ----------------
            If RunTest(TestEngine.hciSlave(slave.Handle), 1, "hciSlave", False) <> 1 Then
                Exit Function
            End If

            ' ---------------- Create Connection ----------------
            If RunTest(TestEngine.hciCreateConnectionNoInquiry(master.Handle, _
                                                          slave.BtAddr.lap, _
                                                          slave.BtAddr.uap, _
                                                          slave.BtAddr.nap, _
                                                          HCI_ALL_ACL_PKTS, _
                                                          1, _
                                                          0, _
                                                          slave.ClockOffset, _
                                                          1, _
                                                          aclConn0), 1, "hciCreateConnectionNoInquiry", False) = 1 Then
                Log("Connection Handle = " & (aclConn0))

                ' ---------------- Disconnect ----------------
                If RunTest(TestEngine.hciDisconnect(master.Handle, aclConn0), 1, "hciDisconnect", False) <> 1 Then
                    Exit Function
                End If

            Else
                ' A failed connection ends the case immediately; no further cycles are attempted,
                ' and the earlier successful cycles do not change the 0 result.
                Exit Function
            End If
            count = count + 1
        Loop While (count < 10)

        TestHCIConnectionMultiple = 1
    End Function

End Class
