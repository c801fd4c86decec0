' Tests the HidDfu DLL's connect, disconnect, backup, upgrade, reset and custom command calls
' against a device found by vendor and product ID. The constructor registers four test plans,
' which the base class then lists and runs. Each plan chains its checks so that once one fails the
' later ones are skipped. Disconnect calls still run in every case to release the device, and a
' failed disconnect fails the plan. Backup and upgrade calls are started, probed with calls that
' must return a busy code while the transfer runs, and then polled through WaitForCompletion. Test
' files live in a HidDfu subfolder of the base test files folder.
Imports System.Runtime.InteropServices
Imports System.Threading

Friend Class Test_HidDfu
    Inherits Test

    ''' <summary>
    ''' IDs used to find the device in DFU mode. SendCommand opens the device with the same vendor
    ''' ID but product ID &amp;H1001 instead.
    ''' </summary>
    Private Const DFU_MODE_VID As UInt16 = &HA12
    Private Const DFU_MODE_PID As UInt16 = &HFFFE
    Private Const DFU_MODE_USAGE As UInt16 = &H1
    Private Const DFU_MODE_USAGE_PAGE As UInt16 = &HFF00

    ''' <summary>
    ''' DeleteTestFiles removes the other two files before each backup run, but never readonly.dfu.
    ''' </summary>
    Private Const FNAME_BACKUP_READ_ONLY As String = "readonly.dfu"
    Private Const FNAME_BACKUP As String = "backup.dfu"
    Private Const FNAME_BACKUP_POST_UPGRADE As String = "backup_post_upgrade.dfu"

    Public Overrides ReadOnly Property SubjectDllName() As String
        Get
            SubjectDllName = "HidDfu"
        End Get
    End Property

    ''' <summary>
    ''' Nothing to release here, because each plan disconnects the device itself.
    ''' </summary>
    Public Overrides Sub Close()

    End Sub

    ''' <summary>
    ''' The return code and outputs are ignored; only whether the DLL loads and the call is found
    ''' matters.
    ''' </summary>
    Public Overrides Sub DllsExistTestFunc()
        Dim major, minor, release, build As UInt16

        HidDfu.hidDfuGetVersion(major, minor, release, build)
    End Sub

    ''' <summary>
    ''' Registration order sets the order of TestPlans, and every plan passes 1 for both connection
    ''' flags.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        AddTestPlan("Versions", New TestPlanFunc(AddressOf TestPlan_Versions), _
            1, 1, _
            "This tests version related functions.")

        AddTestPlan("ConnectDisconnect", New TestPlanFunc(AddressOf TestPlan_ConnectDisconnect), _
            1, 1, _
            "This tests connection and disconnection functions using " _
            & "Gordon/Elvis hardware and firmware as mentioned in TOOL-240. " & vbCrLf _
            & "The device must be in DFU mode prior to testing (""btcli USB"", ""rawbcset 37"", ""quit""). " & vbCrLf _
            & "The device is not reset after this test.")

        AddTestPlan("BackupUpgrade", New TestPlanFunc(AddressOf TestPlan_BackupUpgrade), _
            1, 1, _
            "This tests backup and upgrade functions using " _
            & "Gordon/Elvis hardware and firmware as mentioned in TOOL-240. " & vbCrLf _
            & "The device must be in DFU mode prior to testing (""btcli USB"", ""rawbcset 37"", ""quit""). " & vbCrLf _
            & "The device not reset after this test, and therefore should be put in DFU mode " & _
            "prior to each test run.")

        AddTestPlan("SendCommand", New TestPlanFunc(AddressOf TestPlan_SendCommand), _
            1, 1, _
            "This tests sending custom commands using Gordon hardware." & vbCrLf _
            & "The firmware attached to B-135239 must be running (and device reset) prior to running this test.")
    End Sub

    ''' <summary>
    ''' Hides the base GetTestFilePath within this class and adds the DLL name as a subfolder:
    ''' "tests\" and "backup.dfu" give "tests\HidDfu\backup.dfu".
    ''' </summary>
    Private Function GetTestFilePath(ByRef fileName As String) As String
        GetTestFilePath = TestFilesFolder & SubjectDllName & "\" & fileName
    End Function

    ''' <summary>
    ''' No SPI ports apply here: count is set to zero, the builders are left untouched and True is
    ''' returned.
    ''' </summary>
    Public Overrides Function GetCurrentSpiPorts(ByRef ports As System.Text.StringBuilder, _
        ByRef trans As System.Text.StringBuilder, ByRef count As UInt16) As Boolean
        count = Nothing
        GetCurrentSpiPorts = True
    End Function

    Public Overrides ReadOnly Property SupportsSPIUnlocking() As Boolean
        Get
            SupportsSPIUnlocking = False
        End Get
    End Property


    ''' <summary>
    ''' Adds the DLL's last-error text to the base result line. Test.FAIL is 0, so both checks
    ''' amount to a nonzero return code. A nonzero code other than the expected one logs "Error =",
    ''' a nonzero code that was expected logs "Expected error, detail =", and a zero code logs
    ''' nothing extra. Example: when &amp;HFFFFFFFE is both expected and returned, the detail line
    ''' is logged and PASS is returned.
    ''' </summary>
    Private Overloads Function RunTest(ByVal startTick As Int32, ByVal result As Int32, ByVal expected As Int32, ByRef Name As String) As Int32
        RunTest = MyBase.RunTest(startTick, result, expected, Name)
        If result <> expected AndAlso result <> Test.FAIL Then
            Log(vbTab & "Error = " & Marshal.PtrToStringAnsi(HidDfu.hidDfuGetLastError))
        ElseIf result <> Test.FAIL Then
            Log(vbTab & "Expected error, detail = " & Marshal.PtrToStringAnsi(HidDfu.hidDfuGetLastError))
        End If
    End Function

    Private Function TestPlan_Versions() As Int32
        Dim major, minor, release, build As UInt16
        TestPlan_Versions = Test.FAIL

        ' The four outputs are logged only when the call returns 0.
        If RunTest(HidDfu.hidDfuGetVersion(major, minor, release, build), 0, "hidDfuGetVersion") <> Test.PASS Then
            Exit Function
        End If
        Log("Version number:")
        Log(vbTab & "Major = " & major)
        Log(vbTab & "Minor = " & minor)
        Log(vbTab & "Release = " & release)
        Log(vbTab & "Build = " & build)

        TestPlan_Versions = Test.PASS
    End Function

    ''' <summary>
    ''' Polls every 500ms and logs each reading. Only a reading of exactly 100 ends the loop, and
    ''' the DLL's result code then becomes the return value, which callers compare like any other
    ''' call result.
    ''' </summary>
    Private Function WaitForCompletion() As Int32
        Dim progress As Byte
        Do
            progress = HidDfu.hidDfuGetProgress()
            Log("Progress = " & progress & "%")
            Thread.Sleep(500)
        Loop While progress <> 100
        WaitForCompletion = HidDfu.hidDfuGetResult
    End Function

    ''' <summary>
    ''' File.Delete does nothing for a missing file but throws for a missing folder. That case is
    ''' caught, and skipping the second delete then loses nothing, because both files share the
    ''' folder.
    ''' </summary>
    Private Sub DeleteTestFiles()
        Try
            IO.File.Delete(GetTestFilePath(FNAME_BACKUP))
            IO.File.Delete(GetTestFilePath(FNAME_BACKUP_POST_UPGRADE))
        Catch ex As IO.DirectoryNotFoundException
            Exit Sub
        End Try
    End Sub

    Private Function TestPlan_ConnectDisconnect() As Int32
        Dim result As Int32
        TestPlan_ConnectDisconnect = Test.FAIL

        ' Disconnecting without an open connection is expected to return 0, not an error code.
        result = RunTest(GetTick(), HidDfu.hidDfuDisconnect(), 0, _
            "hidDfuDisconnect (not opened)")
        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuConnect(DFU_MODE_VID, DFU_MODE_PID, 0, 0), _
                0, "hidDfuConnect (ingore usage params)")
        End If

        ' Runs whatever the earlier outcome, so a connection made above is always closed; a failed
        ' disconnect still fails the plan.
        If RunTest(GetTick(), HidDfu.hidDfuDisconnect(), 0, _
            "hidDfuDisconnect") <> Test.PASS Then result = Test.FAIL

        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuConnect(DFU_MODE_VID, DFU_MODE_PID, DFU_MODE_USAGE, DFU_MODE_USAGE_PAGE), _
                0, "hidDfuConnect (with usage params)")
        End If

        If result = Test.PASS Then
            ' A second connect while already connected must return &HFFFFFFFE rather than 0.
            result = RunTest(GetTick(), HidDfu.hidDfuConnect(DFU_MODE_VID, DFU_MODE_PID, DFU_MODE_USAGE, DFU_MODE_USAGE_PAGE), _
                &HFFFFFFFE, "hidDfuConnect (2nd time)")
        End If

        If RunTest(GetTick(), HidDfu.hidDfuDisconnect(), 0, _
            "hidDfuDisconnect") <> Test.PASS Then result = Test.FAIL

        If result = Test.PASS Then
            ' A repeated disconnect is expected to return 0 like the first one.
            result = RunTest(GetTick(), HidDfu.hidDfuDisconnect(), 0, _
                "hidDfuDisconnect (Again after disconnect)")
        End If

        If result = Test.PASS Then
            ' Zero vendor and product IDs are expected to return &HFFFFFFFE.
            result = RunTest(GetTick(), HidDfu.hidDfuConnect(0, 0, 0, 0), _
                &HFFFFFFFE, "hidDfuConnect (bad params)")
        End If

        TestPlan_ConnectDisconnect = result
    End Function

    Private Function TestPlan_BackupUpgrade() As Int32
        Dim result As Int32
        TestPlan_BackupUpgrade = Test.FAIL

        ' Clears earlier output, so the backup writes fresh files and the comparison below cannot
        ' pass on stale data.
        DeleteTestFiles()

        result = RunTest(GetTick(), HidDfu.hidDfuConnect(DFU_MODE_VID, DFU_MODE_PID, 0, 0), _
            0, "hidDfuConnect")

        If result = Test.PASS Then
            ' An empty file name is expected to return &HFFFFFFF5 at once, so no transfer starts
            ' and no wait follows.
            result = RunTest(GetTick(), HidDfu.hidDfuBackup(""), _
                &HFFFFFFF5, "hidDfuBackup (invalid file name)")
        End If

        If result = Test.PASS Then
            ' Here the start call must return 0, and the failure must surface only from
            ' WaitForCompletion as &HFFFFFFFD, so both steps are needed.
            result = RunTest(GetTick(), HidDfu.hidDfuBackup(GetTestFilePath(FNAME_BACKUP_READ_ONLY)), _
                0, "hidDfuBackup (read-only file)")
        End If
        If result = Test.PASS Then
            result = RunTest(GetTick(), WaitForCompletion(), &HFFFFFFFD, _
                "WaitForCompletion (backup, read-only file)")
        End If

        'Do backup
        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuBackup(GetTestFilePath(FNAME_BACKUP)), _
                0, "hidDfuBackup")
        End If
        'Repeat backup
        If result = Test.PASS Then
            ' While the backup runs, a second backup, an upgrade, a reset and a disconnect must
            ' each return &HFFFFFFF2. These probes must stay between the start call and
            ' WaitForCompletion, or the device would already be idle.
            result = RunTest(GetTick(), HidDfu.hidDfuBackup(GetTestFilePath(FNAME_BACKUP)), _
                &HFFFFFFF2, "hidDfuBackup (while backup running)")
        End If
        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuUpgrade(GetTestFilePath(FNAME_BACKUP)), _
                &HFFFFFFF2, "hidDfuUpgrade (while backup running)")
        End If
        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuResetDevice(), &HFFFFFFF2, _
                "hidDfuResetDevice (while backup running)")
        End If
        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuDisconnect(), _
                &HFFFFFFF2, "hidDfuDisconnect (while backup running)")
        End If
        If result = Test.PASS Then
            result = RunTest(GetTick(), WaitForCompletion(), 0, _
                "WaitForCompletion (backup)")
        End If

        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuUpgrade(""), &HFFFFFFF5, _
                "hidDfuUpgrade (invalid file name)")
        End If

        'Upgrade device
        If result = Test.PASS Then
            ' Writes back the backup just taken, so the post-upgrade backup below is expected to
            ' match it byte for byte.
            result = RunTest(GetTick(), HidDfu.hidDfuUpgrade(GetTestFilePath(FNAME_BACKUP)), 0, _
                "hidDfuUpgrade")
        End If
        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuUpgrade(GetTestFilePath(FNAME_BACKUP)), _
                &HFFFFFFF2, "hidDfuUpgrade (while upgrade running)")
        End If
        'Repeat backup
        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuBackup(GetTestFilePath(FNAME_BACKUP)), _
                &HFFFFFFF2, "hidDfuBackup (while upgrade running)")
        End If
        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuResetDevice(), &HFFFFFFF2, _
                "hidDfuResetDevice (while upgrade running)")
        End If
        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuDisconnect(), &HFFFFFFF2, _
                "hidDfuDisconnect (while upgrade running)")
        End If
        If result = Test.PASS Then
            result = RunTest(GetTick(), WaitForCompletion(), 0, _
                "WaitForCompletion (upgrade)")
        End If

        'Backup and compare with backup file
        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuBackup(GetTestFilePath(FNAME_BACKUP_POST_UPGRADE)), _
                0, "hidDfuBackup (post upgrade)")
        End If
        If result = Test.PASS Then
            result = RunTest(GetTick(), WaitForCompletion(), 0, _
                "WaitForCompletion (backup, post upgrade)")
        End If
        If result = Test.PASS Then
            ' FilesMatch bypasses RunTest, so a mismatch is logged and counted here by hand.
            result = FilesMatch(GetTestFilePath(FNAME_BACKUP), GetTestFilePath(FNAME_BACKUP_POST_UPGRADE))
            If result <> Test.PASS Then
                Log("ERROR: DFU files don't match (" & GetTestFilePath(FNAME_BACKUP) & ", " & GetTestFilePath(FNAME_BACKUP_POST_UPGRADE) & ")")
                IncrementFailures()
            End If
        End If

        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuResetDevice(), _
                0, "hidDfuResetDevice")
        End If

        If result = Test.PASS Then
            ' After a successful reset, a second reset and the upgrade and backup calls below are
            ' each expected to return -1.
            result = RunTest(GetTick(), HidDfu.hidDfuResetDevice(), _
                -1, "hidDfuResetDevice (2nd call)")
        End If

        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuUpgrade(GetTestFilePath(FNAME_BACKUP)), _
                -1, "hidDfuUpgrade (after reset)")
        End If
        If result = Test.PASS Then
            result = RunTest(GetTick(), HidDfu.hidDfuBackup(GetTestFilePath(FNAME_BACKUP)), _
                -1, "hidDfuBackup (after reset)")
        End If

        ' Runs whatever the earlier outcome, as in the connect test, so the device is released.
        If RunTest(GetTick(), HidDfu.hidDfuDisconnect(), 0, _
            "hidDfuDisconnect") <> Test.PASS Then result = Test.FAIL

        If result = Test.PASS Then
            Log("Waiting for " & 3000 & "ms for re-enumeration")
            ' The 3000ms pause gives the device time to re-enumerate after the reset. Connecting
            ' with the DFU-mode IDs is then expected to return &HFFFFFFFE.
            Thread.Sleep(3000)

            result = RunTest(GetTick(), HidDfu.hidDfuConnect(DFU_MODE_VID, DFU_MODE_PID, 0, 0), _
                &HFFFFFFFE, "hidDfuConnect (after reset)")
        End If

        TestPlan_BackupUpgrade = result
    End Function

    Private Function TestPlan_SendCommand() As Int32
        ' Three-byte command buffer: the first two bytes stay zero and the third carries the
        ' opcode. The connect below uses product ID &H1001 rather than DFU_MODE_PID.
        Dim pluginCmds(2) As Byte
        Dim result As Int32
        TestPlan_SendCommand = Test.FAIL
        'Open device (uses usage params to select in case other processes are using the same device)
        result = RunTest(GetTick(), HidDfu.hidDfuConnect(DFU_MODE_VID, &H1001S, _
            DFU_MODE_USAGE, DFU_MODE_USAGE_PAGE), 0, _
            "hidDfuConnect")
        'Turn LED on
        pluginCmds(0) = &H0
        If result = Test.PASS Then
            pluginCmds(1) = &H0
            pluginCmds(2) = &H1 'OPCODE 1
            ' pluginCmds(0) and the array length 3 are passed. The LED is held on for 3000ms only
            ' when the command returned 0.
            result = RunTest(GetTick(), HidDfu.hidDfuSendCommand(pluginCmds(0), pluginCmds.Length), 0, _
                "hidDfuSendCommand (LED0 on)")
            If result = Test.PASS Then
                Log("LED0 on for " & 3000.ToString & "ms")
                Thread.Sleep(3000)
            End If
        End If
        'Turn LED off
        If result = Test.PASS Then
            pluginCmds(1) = &H0
            pluginCmds(2) = &H2 'OPCODE 2
            ' Opcode 2 overwrites opcode 1 in the same buffer. The pause after a successful off
            ' command runs before the disconnect below.
            result = RunTest(GetTick(), HidDfu.hidDfuSendCommand(pluginCmds(0), pluginCmds.Length), 0, _
                "hidDfuSendCommand (LED0 off)")
            If result = Test.PASS Then
                Log("LED0 now off")
                Thread.Sleep(3000)
            End If
        End If
        'Close device
        If RunTest(GetTick(), HidDfu.hidDfuDisconnect(), 0, _
            "hidDfuDisconnect") <> Test.PASS Then result = Test.FAIL

        TestPlan_SendCommand = result
    End Function

End Class
