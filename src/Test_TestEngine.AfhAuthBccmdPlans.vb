' Holds the test plans for a master device and, in some plans, a slave device, which are driven
' through HCI, persistent-store and chip-command calls. Most public wrappers open the device
' connections with NewConnection, log a separator and run a private plan. They then close the
' connections, and a failed close forces the result to 0. Each private plan chains calls through
' RunTest or RunTestBccmd and compares each call with its expected value. The first mismatch jumps
' to exit_function with return_value still 0. The plans share the master and slave objects, their
' BtAddr fields read back from the chips, and the aclConn0 connection handle.
Option Strict Off
Option Explicit On

Imports System.Threading.Thread

Partial Friend Class Test_TestEngine
    Inherits Test

#Region "Members"
#End Region

#Region "Test Plan Wrappers"
    ''' <summary>
    ''' Opens the master and then the slave, runs the plan, and closes the slave before the master.
    ''' The result is the plan's value unless either close fails, which forces it to 0.
    ''' </summary>
    Function TestPlanHciSetAfhClassWrapper() As Integer

        ' Exit Function before any assignment returns the Integer default of 0, and nothing has
        ' been opened yet that needs closing.
        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then Exit Function

        If RunTest(NewConnection(slave), 1, "initTestEngine", False) <> 1 Then
            ' The master is already open, so it is released before leaving; its close result is
            ' ignored because the wrapper already returns 0.
            CloseConnection(master)
            Exit Function
        End If

        TestPlanHciSetAfhClassWrapper = TestPlanHciSetAfhClass()

        ' Both closes run even when the plan failed, so the connections are always released once
        ' both were opened.
        If RunTest(CloseConnection(slave), 1, "closeTestEngine", False) <> 1 Then TestPlanHciSetAfhClassWrapper = 0
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanHciSetAfhClassWrapper = 0

    End Function
    ''' <summary>
    ''' Writes a host channel classification on the master, connects to the slave and reads back the
    ''' channel map of that link. The plan passes when every call succeeds; the mode and map bytes
    ''' read back are only logged, never compared with writeMap.
    ''' </summary>
    Private Function TestPlanHciSetAfhClass() As Integer

        Dim mode As Byte
        ' An upper bound of 10 gives eleven elements, but only indices 0 through 9 are filled and
        ' logged, and index 10 stays 0.
        Dim writeMap(10) As Byte
        Dim readMap(10) As Byte
        Dim return_value As Integer = 0
        Dim index As Byte

        ' The outer bytes 0 and 9 are cleared and bytes 1 through 8 are all ones, so the logged
        ' readback shows how this pattern appears in the link's map.
        writeMap(0) = &H0
        writeMap(1) = &HFF
        writeMap(2) = &HFF
        writeMap(3) = &HFF
        writeMap(4) = &HFF
        writeMap(5) = &HFF
        writeMap(6) = &HFF
        writeMap(7) = &HFF
        writeMap(8) = &HFF
        writeMap(9) = &H0

        ' This fails before anything else has been set up, so leaving directly returns the same 0
        ' that exit_function would.
        If RunTest(hciSetAfhHostChannelClass(master.Handle, writeMap), 1, "hciSetAfhHostChannelClass", False) <> 1 Then Exit Function
        ' The slave address read here is the target of the connection created two steps later.
        If RunTest(psReadBdAddr(slave.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap), 1, "psReadBdAddr", False) <> 1 Then GoTo exit_function 'get slave BDADDR
        If RunTest(hciSlave(slave.Handle), 1, "hciSlave", False) <> 1 Then GoTo exit_function
        ' The new connection handle lands in the shared aclConn0 field, which the map read and the
        ' disconnect below use.
        If RunTest(hciCreateConnectionNoInquiry(master.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap, HCI_ALL_ACL_PKTS, 1, 0, slave.ClockOffset, 1, aclConn0), 1, "hciCreateConnectionNoInquiry", False) <> 1 Then GoTo exit_function
        If RunTest(hciReadAfhChannelMap(master.Handle, aclConn0, mode, readMap), 1, "hciReadAfhChannelMap", False) <> 1 Then GoTo exit_function
        ' Hex drops leading zeros, so a byte of 5 is logged as 0x5 rather than 0x05.
        Log("Mode = 0x" & Hex(mode))
        For index = 0 To 9
            Log("Map(" & index & ") = 0x" & Hex(readMap(index)))
        Next
        If RunTest(hciDisconnect(master.Handle, aclConn0), 1, "hciDisconnect", False) <> 1 Then GoTo exit_function

        return_value = 1


exit_function:

        TestPlanHciSetAfhClass = return_value
    End Function
    ''' <summary>
    ''' Uses the same open, run and close pattern as the channel-class wrapper, with a separator
    ''' logged before the plan.
    ''' </summary>
    Function TestPlanAuthenticationWrapper() As Integer


        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then Exit Function

        If RunTest(NewConnection(slave), 1, "initTestEngine", False) <> 1 Then
            CloseConnection(master)
            Exit Function
        End If

        Log(STR_SEPARATOR)

        TestPlanAuthenticationWrapper = TestPlanAuthentication()

        If RunTest(CloseConnection(slave), 1, "closeTestEngine", False) <> 1 Then TestPlanAuthenticationWrapper = 0
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanAuthenticationWrapper = 0


    End Function
    ''' <summary>
    ''' Pairs the master with the slave by PIN and then encrypts the link. Authentication is enabled
    ''' and the connection is started without waiting. The stored link key is refused so that both
    ''' sides ask for a PIN, and each side replies with the same five-byte PIN. After the connection
    ''' completes, encryption must be reported as enabled on both ends before a file is sent and the
    ''' link is torn down.
    ''' </summary>
    Private Function TestPlanAuthentication() As Integer
        Dim encEnable As Byte
        Dim pinCode() As Byte
        ' Reused as the output of every wait step, so each check compares only the address
        ' reported by the most recent event.
        Dim address As New BdAddr(0, 0, 0)
        Dim return_value As Integer = 0


        ' ReDim with bound 5 gives six elements, and the PIN is the byte values 1 to 5. Only five
        ' bytes are sent because the replies pass a length of 5, so the sixth element is never
        ' used.
        ReDim pinCode(5)
        pinCode(0) = 1
        pinCode(1) = 2
        pinCode(2) = 3
        pinCode(3) = 4
        pinCode(4) = 5

        If RunTest(psReadBdAddr(master.Handle, master.BtAddr.lap, master.BtAddr.uap, master.BtAddr.nap), 1, "psReadBdAddr", False) <> 1 Then GoTo exit_function 'get master BDADDR
        If RunTest(psReadBdAddr(slave.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap), 1, "psReadBdAddr", False) <> 1 Then GoTo exit_function 'get slave BDADDR
        If RunTest(hciSlave(slave.Handle), 1, "hciSlave", False) <> 1 Then GoTo exit_function
        If RunTest(hciWriteAuthenticationEnable(master.Handle, 1), 1, "hciWriteAuthenticationEnable", False) <> 1 Then GoTo exit_function
        ' The NoWait form returns before the link is up, so the link key and PIN events below can
        ' be answered; completion is awaited later with hciWaitForConnectionComplete.
        If RunTest(hciCreateConnectionNoWait(master.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap, HCI_ALL_ACL_PKTS, 1, 0, 0, 1), 1, "hciCreateConnectionNoWait", False) <> 1 Then GoTo exit_function 'initiate connection setup
        If RunTest(hciWaitForLinkKeyRequest(master.Handle, address.lap, address.uap, address.nap), 1, "hciWaitForLinkKeyRequest", False) <> 1 Then GoTo exit_function
        ' A wrong peer address is not a failed call, so RunTest would not count it;
        ' IncrementFailures records it explicitly before leaving.
        If (address.nap <> slave.BtAddr.nap) Or (address.uap <> slave.BtAddr.uap) Or (address.lap <> slave.BtAddr.lap) Then
            Log("Unexpected Address: " & Hex(address.nap) & "-" & Hex(address.uap) & "-" & Hex(address.lap))
            IncrementFailures()
            GoTo exit_function
        End If
        ' Refusing the link key forces the master to raise a PIN code request next, which the
        ' following wait expects.
        If RunTest(hciLinkKeyRequestNegativeReply(master.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap), 1, "hciLinkKeyRequestNegativeReply", False) <> 1 Then GoTo exit_function
        If RunTest(hciWaitForPinCodeRequest(master.Handle, address.lap, address.uap, address.nap), 1, "hciWaitForPinCodeRequest", False) <> 1 Then GoTo exit_function
        If (address.nap <> slave.BtAddr.nap) Or (address.uap <> slave.BtAddr.uap) Or (address.lap <> slave.BtAddr.lap) Then
            Log("Unexpected Address: " & Hex(address.nap) & "-" & Hex(address.uap) & "-" & Hex(address.lap))
            IncrementFailures()
            GoTo exit_function
        End If
        If RunTest(hciPinCodeRequestReply(master.Handle, slave.BtAddr.lap, slave.BtAddr.uap, slave.BtAddr.nap, 5, pinCode), 1, "hciPinCodeRequestReply", False) <> 1 Then GoTo exit_function
        ' The slave must also ask for a PIN, naming the master's address, and it receives the same
        ' pinCode array so that both ends enter identical PINs.
        If RunTest(hciWaitForPinCodeRequest(slave.Handle, address.lap, address.uap, address.nap), 1, "hciWaitForPinCodeRequest", False) <> 1 Then GoTo exit_function
        If (address.nap <> master.BtAddr.nap) Or (address.uap <> master.BtAddr.uap) Or (address.lap <> master.BtAddr.lap) Then
            Log("Unexpected Address: " & Hex(address.nap) & "-" & Hex(address.uap) & "-" & Hex(address.lap))
            IncrementFailures()
            GoTo exit_function
        End If
        If RunTest(hciPinCodeRequestReply(slave.Handle, master.BtAddr.lap, master.BtAddr.uap, master.BtAddr.nap, 5, pinCode), 1, "hciPinCodeRequestReply", False) <> 1 Then GoTo exit_function
        If RunTest(hciWaitForConnectionComplete(master.Handle, aclConn0), 1, "hciWaitForConnectionComplete", False) <> 1 Then
            ' The last error code is logged only to help diagnose the failure; the result stays 0.
            Log("Last error = 0x" & Hex(teGetLastError(master.Handle)))
            GoTo exit_function
        End If
        If RunTest(hciSetConnectionEncryption(master.Handle, aclConn0, 1), 1, "hciSetConnectionEncryption", False) <> 1 Then GoTo exit_function
        ' The master and then the slave must each report an encryption change with enable equal to
        ' 1; encEnable is reused for both reads.
        If RunTest(hciWaitForEncryptionChange(master.Handle, encEnable), 1, "hciWaitForEncryptionChange", False) <> 1 Then GoTo exit_function
        If encEnable <> 1 Then
            Log("Unexpected Enable: " & encEnable)
            IncrementFailures()
            GoTo exit_function
        End If
        If RunTest(hciWaitForEncryptionChange(slave.Handle, encEnable), 1, "hciWaitForEncryptionChange", False) <> 1 Then GoTo exit_function
        If encEnable <> 1 Then
            Log("Unexpected Enable: " & encEnable)
            IncrementFailures()
            GoTo exit_function
        End If
        ' The data transfer happens only after encryption has been confirmed on both devices.
        If RunTest(TransmitFile(GetTestFilePath("SmallFile.txt")), 1, "TransmitFile", False) <> 1 Then GoTo exit_function
        If RunTest(hciDisconnect(master.Handle, aclConn0), 1, "hciDisconnect", False) <> 1 Then GoTo exit_function 'disconnect ACL
        ' Authentication is set back to 0 on the master; this step is reached only when every
        ' earlier step passed.
        If RunTest(hciWriteAuthenticationEnable(master.Handle, 0), 1, "hciWriteAuthenticationEnable", False) <> 1 Then GoTo exit_function


        return_value = 1
exit_function:

        TestPlanAuthentication = return_value
    End Function
#End Region

#Region "BlueCore Command Test Plans"
    ''' <summary>
    ''' Runs its commands inline instead of through a private plan. The result starts at 0 and
    ''' becomes 1 only after the commands pass. Failures jump to exit_function, so the close still
    ''' runs, and a close failure sets the result back to 0.
    ''' </summary>
    Function TestPlanBccmdEnableDutModeWrapper() As Integer
        TestPlanBccmdEnableDutModeWrapper = 0
        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then Exit Function
        'run the test
        Log(STR_SEPARATOR)

        ' Firmware at revision V10 or later must first accept bccmdEnableDeviceConnect before the
        ' test-mode command is sent.
        If fwRev >= FWRevisions.V10 Then
            If RunTestBccmd(master.Handle, bccmdEnableDeviceConnect(master.Handle), 1, "bccmdEnableDeviceConnect") <> 1 Then GoTo exit_function
        End If

        If RunTestBccmd(master.Handle, bccmdEnableDeviceUnderTestMode(master.Handle), 1, "bccmdEnableDeviceUnderTestMode") <> 1 Then GoTo exit_function
        TestPlanBccmdEnableDutModeWrapper = 1
exit_function:
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanBccmdEnableDutModeWrapper = 0

    End Function
    ''' <summary>
    ''' Unlike the other wrappers, this one passes the plan's value through RunTest under the name
    ''' TestPlanBccmdMemory and uses that call's return as the result.
    ''' </summary>
    Function TestPlanBccmdMemoryWrapper() As Integer

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then Exit Function

        'run the tests
        TestPlanBccmdMemoryWrapper = RunTest(TestPlanBccmdMemory(), 1, "TestPlanBccmdMemory", False)
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanBccmdMemoryWrapper = 0


    End Function
    ''' <summary>
    ''' Performs a memory round trip on the master. It writes the pattern 0, 1, 2 and so on at a
    ''' chip-specific address, clears the buffer, reads the same range back into it, and requires
    ''' every word to match its index.
    ''' </summary>
    Private Function TestPlanBccmdMemory() As Integer
        Dim buf_size As UShort
        Dim return_value As Integer = 0
        Dim loop_counter As UShort
        Dim start_addr As UShort

        ' The defaults are address 0xF9ED and 48 words. For example, LEO uses 0xDFE4 with 10
        ' words, and BC7MM, GEMINI and BC7VUL use 0xB000 with 16 words.
        start_addr = &HF9ED
        buf_size = &H30
        If master.ChipType = BCTypes.LEO Then
            start_addr = &HDFE4
            buf_size = &HA
        ElseIf (master.ChipType = BCTypes.BC7MM) Or (master.ChipType = BCTypes.GEMINI) Or (master.ChipType = BCTypes.BC7VUL) Then
            start_addr = &HB000
            buf_size = &H10
        End If
        ' An upper bound of buf_size gives buf_size + 1 elements; for the default 0x30 the array
        ' has 49 words, of which words 0 to 47 are used.
        Dim data_to_write(buf_size) As UShort
        For loop_counter = 0 To buf_size - 1
            data_to_write(loop_counter) = loop_counter

        Next

        If RunTestBccmd(master.Handle, bccmdMemorySet(master.Handle, start_addr, buf_size, data_to_write), 1, "bccmdMemorySet") <> 1 Then GoTo exit_function

        ' The buffer is zeroed so that any word the read leaves untouched fails the compare; only
        ' word 0 cannot reveal this, because it is expected to be 0 anyway.
        For loop_counter = 0 To buf_size - 1
            data_to_write(loop_counter) = 0
        Next
        If RunTestBccmd(master.Handle, bccmdMemoryGet(master.Handle, start_addr, buf_size, data_to_write), 1, "bccmdMemoryGet") <> 1 Then GoTo exit_function

        For loop_counter = 0 To buf_size - 1
            ' The first mismatching word logs the error, counts one failure and ends the plan.
            If data_to_write(loop_counter) <> loop_counter Then
                Log("Data read does not match that which was written")
                IncrementFailures()
                GoTo exit_function
            End If
        Next

        return_value = 1
exit_function:

        TestPlanBccmdMemory = return_value
    End Function
    Function TestPlanBccmdRouteClockWrapper() As Integer
        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then Exit Function

        'run the test
        Log(STR_SEPARATOR)
        TestPlanBccmdRouteClockWrapper = TestPlanBccmdRouteClock()
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanBccmdRouteClockWrapper = 0
    End Function
    ''' <summary>
    ''' Rejects BC7MM and GEMINI chips with a logged error and a counted failure, returning 0
    ''' without sending the command. Every other chip passes only if bccmdRouteClock succeeds.
    ''' </summary>
    Private Function TestPlanBccmdRouteClock() As Integer
        Dim return_value As Integer = 0

        If (master.ChipType = BCTypes.BC7MM) Or (master.ChipType = BCTypes.GEMINI) Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            If RunTestBccmd(master.Handle, bccmdRouteClock(master.Handle), 1, "bccmdRouteClock") <> 1 Then GoTo exit_function
            return_value = 1
        End If

exit_function:

        TestPlanBccmdRouteClock = return_value
    End Function
    Function TestPlanBc3PsuWrapper() As Integer
        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then Exit Function

        'run the test
        Log(STR_SEPARATOR)
        TestPlanBc3PsuWrapper = TestPlanBccmdBc3Psu()

        'log
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanBc3PsuWrapper = 0

    End Function
    ''' <summary>
    ''' Sends five chip commands, each with argument 0, in a fixed order; the first failure skips
    ''' the remaining commands.
    ''' </summary>
    Private Function TestPlanBccmdBc3Psu() As Integer
        Dim return_value As Integer = 0

        Log(STR_SEPARATOR)

        If RunTestBccmd(master.Handle, bccmdBc3PsuTrim(master.Handle, 0), 1, "bccmdBc3PsuTrim") <> 1 Then GoTo exit_function
        If RunTestBccmd(master.Handle, bccmdBc3BuckReg(master.Handle, 0), 1, "bccmdBc3BuckReg") <> 1 Then GoTo exit_function
        If RunTestBccmd(master.Handle, bccmdBc3MicEn(master.Handle, 0), 1, "bccmdBc3MicEn") <> 1 Then GoTo exit_function
        If RunTestBccmd(master.Handle, bccmdBc3Led0(master.Handle, 0), 1, "bccmdBc3Led0") <> 1 Then GoTo exit_function
        If RunTestBccmd(master.Handle, bccmdBc3Led1(master.Handle, 0), 1, "bccmdBc3Led1") <> 1 Then GoTo exit_function

        return_value = 1
exit_function:
        TestPlanBccmdBc3Psu = return_value

    End Function
#End Region

#Region "Misc Test Plans"
    Function TestPlanIterationsWrapper() As Integer
        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then Exit Function
        'run the test
        Log(STR_SEPARATOR)
        TestPlanIterationsWrapper = TestPlanIterations()
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanIterationsWrapper = 0

    End Function
    ''' <summary>
    ''' Reads the master's address and logs it as nap-uap-lap in hex; Hex drops leading zeros in
    ''' each part.
    ''' </summary>
    Private Function TestPlanIterations() As Integer

        Dim return_value As Integer = 0

        Log(STR_SEPARATOR)
        If RunTest(psReadBdAddr(master.Handle, master.BtAddr.lap, master.BtAddr.uap, master.BtAddr.nap), 1, "psReadBdAddr", False) <> 1 Then GoTo exit_function 'read BD ADDR
        Log("Bluetooth Address = " & Hex(master.BtAddr.nap) & "-" & Hex(master.BtAddr.uap) & "-" & Hex(master.BtAddr.lap)) 'log BD ADDR

        return_value = 1
exit_function:
        TestPlanIterations = return_value
    End Function
    ''' <summary>
    ''' Opens both devices like the other two-device wrappers, and a failed open of the slave closes
    ''' the master without checking the result.
    ''' </summary>
    Function TestPlanSoakWrapper() As Integer

        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then Exit Function

        If RunTest(NewConnection(slave), 1, "initTestEngine", False) <> 1 Then
            CloseConnection(master)
            Exit Function
        End If

        Log(STR_SEPARATOR)
        TestPlanSoakWrapper = TestPlanSoak()

        If RunTest(CloseConnection(slave), 1, "closeTestEngine", False) <> 1 Then TestPlanSoakWrapper = 0
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanSoakWrapper = 0


    End Function
    Private Function TestPlanSoak() As Integer
        Dim return_value As Integer = 0

        Log(STR_SEPARATOR)
        ' Both tests always run, whatever the first one returns, and the plan passes only when
        ' both pass.
        return_value = RunTest(TestHCIInquiry(), 1, "TestHCIInquiry", True)
        If RunTest(TestHCIConnection(), 1, "TestHCIConnection", True) <> 1 Then return_value = 0

        TestPlanSoak = return_value
    End Function
    ''' <summary>
    ''' Closes the master before the slave, the opposite order to the other two-device wrappers.
    ''' </summary>
    Function TestPlanSpiWrapper() As Integer
        'connect to the master and the slave
        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then Exit Function
        If RunTest(NewConnection(slave), 1, "initTestEngine", False) <> 1 Then
            CloseConnection(master)
            Exit Function
        End If
        'run the test
        Log(STR_SEPARATOR)
        TestPlanSpiWrapper = TestPlanSpi()
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanSpiWrapper = 0
        If RunTest(CloseConnection(slave), 1, "closeTestEngine", False) <> 1 Then TestPlanSpiWrapper = 0
    End Function
    Private Function TestPlanSpi() As Integer
        Dim return_value As Integer = 0

        Log(STR_SEPARATOR)
        ' All four tests run regardless of earlier failures, and the plan passes only when all
        ' four pass.
        return_value = RunTest(TestPlanRadiotest(), 1, "TestPlanRadiotest", True)
        If RunTest(TestPlanPSKey(), 1, "TestPlanPSKey", True) <> 1 Then return_value = 0
        If RunTest(TestBccmd(), 1, "TestBccmd", True) <> 1 Then return_value = 0
        If RunTest(TestSpiUnsupported(), 1, "TestSpiUnsupported", True) <> 1 Then return_value = 0

        TestPlanSpi = return_value
    End Function

    'Dissassemble circuit so that the return value is silently incorrect and read the command by having no master spi cables connected
    Function TestPlanBccmdFailWrapper() As Integer
        'connect to the master
        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then Exit Function

        'run the test
        Log(STR_SEPARATOR)
        TestPlanBccmdFailWrapper = TestPlanBccmdFail()
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanBccmdFailWrapper = 0

    End Function
    ''' <summary>
    ''' Gives the operator five seconds to disconnect SPI, then sends a radio test command that is
    ''' expected to fail. The expected value passed to RunTest is 0, so the plan passes only when
    ''' RunTest reports the failure as the expected outcome.
    ''' </summary>
    Private Function TestPlanBccmdFail() As Integer

        Dim return_value As Integer = 0


        Log("Please remove the SPI connection now")
        Sleep(5000)
        If RunTest(radiotestTxstart(master.Handle, 2441, 50, 0, 0), 0, "radiotestTxstart", False) <> 1 Then
            GoTo exit_function
        Else
            return_value = 1
        End If


exit_function:

        TestPlanBccmdFail = return_value
    End Function
#End Region

#Region "Test Plans - Crystal Tests"
    Function TestPlanXtalWrapper() As Integer

        'connect to the chip
        If RunTest(NewConnection(master), 1, "initTestEngine", False) <> 1 Then Exit Function

        'run the test
        Log(STR_SEPARATOR)
        TestPlanXtalWrapper = TestPlanXtal()

        'log
        If RunTest(CloseConnection(master), 1, "closeTestEngine", False) <> 1 Then TestPlanXtalWrapper = 0

    End Function
    ''' <summary>
    ''' Picks the crystal tests by chip type. Chips with a crystal offset run only
    ''' TestPlanXtalOffset, and other chips run the command plan and then the trim-key plan. Any
    ''' failure exits with the 0 set at the start, and the result becomes 1 only after the selected
    ''' plans pass.
    ''' </summary>
    Function TestPlanXtal() As Integer
        TestPlanXtal = 0

        'Check if XTAL_OFFSET_CORRECTION_RANGE is set
        If ChipHasXtalOffset(master.ChipType) Then
            ' Passing True as the last RunTest argument here matches the soak and SPI plans, which
            ' run nested test plans.
            If RunTest(TestPlanXtalOffset(), 1, "TestPlanXtalOffset", True) <> 1 Then Exit Function
            'Chip does not have XTAL_OFFSET_CORRECTION_RANGE so run the older tests

        Else
            'Next 2 tests only useful for BC3 and BC3-Mx
            If RunTest(TestPlanXtalBccmds(), 1, "TestPlanXtalBccmds", True) <> 1 Then Exit Function
            If RunTest(TestPlanXtalTrimPsKeys(), 1, "TestPlanXtalTrimPsKeys", True) <> 1 Then Exit Function

        End If

        'Return Pass when it is determined that test has passed
        TestPlanXtal = 1
    End Function
#End Region

End Class
