Imports System.Threading

Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Reflection

Friend Class MainWindow
    Inherits System.Windows.Forms.Form

    Private Shared m_vb6FormDefInstance As MainWindow
    Private Shared m_InitializingDefInstance As Boolean

    Private Const APP_TOP_REG_KEY_PATH As String = "Software\ZalriDor\Internal Test Tools\TrueTestTester"
    Private Const TEST_FILES_FOLDER_REG_VALUE_NAME As String = "Test Files Folder"
    Public Const DEFAULT_REL_PATH_TO_TEST_FILES As String = "..\..\..\..\devHost\ProdTest\TrueTestTester\TestFiles"

    <STAThread()> _
    Public Shared Sub Main()

        Application.Run(My.Forms.MainWindow)

    End Sub

    Public Sub New()
        MyBase.New()
        ' The start-up form becomes the default instance, so DefInstance, used by Log and the
        ' handlers, points at the visible window. If Main moves to another class, DefInstance
        ' builds a separate form instead.
        If m_vb6FormDefInstance Is Nothing Then
            If m_InitializingDefInstance Then
                m_vb6FormDefInstance = Me
            Else
                ' Any failure reading the entry point is swallowed and leaves no default instance.
                Try
                    'For the start-up form, the first instance created is the default instance.
                    If Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
                        m_vb6FormDefInstance = Me
                    End If
                Catch
                End Try
            End If
        End If
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Public Shared Property DefInstance() As MainWindow
        Get
            ' A disposed form is replaced, so after the window closes this returns a new form
            ' whose Load has not run.
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New MainWindow()
                m_InitializingDefInstance = False
            End If
            DefInstance = m_vb6FormDefInstance
        End Get
        Set(ByVal Value As MainWindow)
            m_vb6FormDefInstance = Value
        End Set
    End Property

    Private Delegate Sub SetTextCallback(ByVal [text] As String)
    ''' <summary>
    ''' Callable from the test thread: there the call goes through Invoke and waits for the UI
    ''' thread. Writes to logFile, so it must not run before MainWindow_Load opens the file.
    ''' </summary>
    Public Sub Log(ByVal [text] As String)

        If EditLog.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf Log)
            DefInstance.Invoke(d, New Object() {[text]})
        Else
            DefInstance.EditLog.Text = DefInstance.EditLog.Text & [text] & vbCrLf
            DefInstance.EditLog.SelectionStart = Len(EditLog.Text)
            DefInstance.EditLog.SelectionLength = 0
            DefInstance.EditLog.ScrollToCaret()
			DefInstance.Refresh()
			DefInstance.logFile.WriteLine([text])
        End If
    End Sub

    ''' <summary>
    ''' Late-bound FileSystemObject text stream: Nothing until MainWindow_Load creates it, closed in
    ''' MainWindow_Closed.
    ''' </summary>
    Private logFile

    Private Delegate Sub ClrTextCallback()
    Private Sub ClearMessages()
        If EditLog.InvokeRequired Then
            Dim d As New ClrTextCallback(AddressOf ClearMessages)
            DefInstance.Invoke(d, New Object() {})
        Else
            DefInstance.EditLog.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Plans of the selected DLL, in the same order as the TestPlanSelector items; TestIndex relies
    ''' on that.
    ''' </summary>
    Private testPlans As System.Collections.Generic.List(Of Test.TestPlan)
    Private currentTestObj As Test
    Private testFlashTester As New Test_TestFlash
    Private testEngineTester As New Test_TestEngine
    Private testE2Tester As New Test_TestE2
    Private testHidDfu As New Test_HidDfu
    Private testThread As Thread

    ' Config settings for a test run
    Private Structure TestConfig
        Dim Name As String ' Name of the test plan
        Dim ConnMaster As TransportConfig
        Dim ConnSlave As TransportConfig
        Dim Desc As String ' Description of the test plan
        Dim TestIndex As Integer ' Identifies the index of the test that was selected by user
        Dim EESize As UInteger ' Size of the attached EEPROM
        Dim Option1 As String ' Option #1 for the selected test
        Dim TestFilesFolder As String ' Where we'll find the hex & ini files
    End Structure

    ''' <summary>
    ''' Filled on the UI thread when Run is clicked and read by the test thread.
    ''' </summary>
    Private testCfg As New TestConfig
    Private availableTransports As New Transports


    Private Sub MainWindow_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim rk As RegistryKey ' Used for any Registry access we have to do below

        Show()

		' Start up the log file
		Dim logFilename As String = ".\TestLog" & Format(Now, "yyyyMMddHHmm")
		Dim logFilePath As String = logFilename & ".txt"
		Dim fso As Object = CreateObject("Scripting.FileSystemObject")
		Dim Count As UInteger = 1
		' At most 100 names per minute: the base name, then _1 to _99. When _99 already exists the
		' loop ends with Count at 101 without checking _100, and startup stops.
		While fso.FileExists(logFilePath) AndAlso Count <= 100
			logFilePath = logFilename & "_" & Count.ToString & ".txt"
			Count += 1
		End While

		If Count > 100 Then
			MessageBox.Show("Unable to create log file. Click OK to exit.", "Application Limitation", MessageBoxButtons.OK, MessageBoxIcon.Error)
			' Application.Exit returns, so Load goes on to read the registry; the DLL list stays
			' empty.
			Application.Exit()
		Else
			' AddTestTargets runs only after the file exists, since Log writes to it.
			logFile = fso.CreateTextFile(logFilePath, True)
			AddTestTargets()
		End If

        'get the test files folder from the registry rather than from this source file as it saves a pointless release to the tested build being used.

        'open our registry location
        rk = Registry.CurrentUser.OpenSubKey(APP_TOP_REG_KEY_PATH)

        If Not rk Is Nothing Then
            'read the folder setting

            TestFilesFolderEdit.Text = rk.GetValue(TEST_FILES_FOLDER_REG_VALUE_NAME, DEFAULT_REL_PATH_TO_TEST_FILES).ToString
            rk.Close()
        Else
            'it must be the first time this has been run on this machine, therefore use our default relative path
            TestFilesFolderEdit.Text = DEFAULT_REL_PATH_TO_TEST_FILES
        End If

        'display the absolute path of the folder
        TestFilesFolderEdit.Text = IO.Path.GetFullPath(TestFilesFolderEdit.Text)

    End Sub

    Private Sub RunTestFunc()
        Dim attemptCount As UInteger

        currentTestObj.Close()

		' NumTests_TextChanged keeps this text a UInteger of at least 1.
		Dim tot As UInteger = CUInt(DefInstance.NumTests.Text)

        currentTestObj.NumFailures = 0

        currentTestObj.TestFilesFolder = testCfg.TestFilesFolder

        ClearMessages()

		' Set required parameters
		If currentTestObj.Equals(testE2Tester) Then
			testE2Tester.E2Size = testCfg.EESize
			testE2Tester.SetChipFamily(testCfg.Option1)
		ElseIf currentTestObj.Equals(testFlashTester) Then
			testFlashTester.SetChipFamily(testCfg.Option1)
		ElseIf currentTestObj.Equals(testEngineTester) Then
			testEngineTester.SetFWRevision(testCfg.Option1)
		End If

		' Ports are compared only when neither side is type 1, the type given to a side with no
		' selection. Example: both sides on the same port with types 2 and 4 is refused; type 1 on
		' either side skips the check.
		Dim errDuplicatePort As Boolean = (Not testCfg.ConnMaster.connType = 1UI) And (Not testCfg.ConnSlave.connType = 1UI) And (testCfg.ConnMaster.port = testCfg.ConnSlave.port)
		If (errDuplicatePort) Then
			Log("ERROR: Can't use the same ports for Master and Slave")
			Exit Sub
		End If

		currentTestObj.SetConn(Test.ConnTarget.MASTER, testCfg.ConnMaster)
		currentTestObj.SetConn(Test.ConnTarget.SLAVE, testCfg.ConnSlave)

		Log("***********************************************************")
		Log("* TESTS STARTING")
		Log("* SUBJECT = " & currentTestObj.SubjectDllName)
		Log("* PLAN = " & testCfg.Name)
		Log("* MASTER = " & CStr(testCfg.ConnMaster.connType) & ", " & testCfg.ConnMaster.port)
		Log("* SLAVE  = " & CStr(testCfg.ConnSlave.connType) & ", " & testCfg.ConnSlave.port)
		Log("* " & testCfg.Desc)
		Log("***********************************************************")

		' Test loop
		Dim testResult As Integer = Test.PASS
		attemptCount = 1
		' testResult starts at PASS, so the first attempt runs whenever tot is at least 1. After
		' that, with Stop on Failure ticked, any result other than PASS ends the loop.
		While ((attemptCount <= tot) And (testResult = Test.PASS OrElse Not StopOnFailChkBox.Checked))

			Log("***********************************************************")
			Log("ATTEMPT " & CStr(attemptCount) & "/" & CStr(tot))
			Log("***********************************************************")

			logFile.Write("ATTEMPT " & attemptCount & "/" & tot & vbCrLf)

			' The status label belongs to the UI thread, so it is set there.
			DefInstance.Invoke(New MethodInvoker(Sub() DefInstance.TestStatus.Text = attemptCount & "/" & tot))

			' Run current test
			Dim timeNow As Integer = Environment.TickCount
			testResult = testPlans(testCfg.TestIndex).Func.Invoke()
			' TickCount is in milliseconds: 2500 ms gives 2.5, logged as 2.50s.
			Dim timeTaken As Double = (Environment.TickCount - timeNow) / 1000

			Log("***********************************************************")
			If (testResult = Test.PASS) Then
				Log("* PLAN " & testCfg.Name & " PASSED in " & String.Format("{0:F}", timeTaken) & "s")
			Else
				Log("* PLAN " & testCfg.Name & " FAILED in " & String.Format("{0:F}", timeTaken) & "s")

			End If
			attemptCount += 1
		End While

        ' The loop leaves attemptCount one past the last attempt: with tot 5 and a failure on the
        ' third, it ends at 4 and becomes 3.
        attemptCount = attemptCount - 1 ' number of tests run

		Log("***********************************************************")
		Log("* " & CStr(attemptCount) & " of " & CStr(tot) & " TESTS COMPLETED WITH A TOTAL OF " & CStr(currentTestObj.NumFailures) & " FAILURE(S)")
        ' A failure on the last attempt does not print this, since no attempts were skipped.
        If StopOnFailChkBox.Checked AndAlso attemptCount < tot Then
            Log("* Stop on fail option prevented further tests")
        End If
		Log("***********************************************************")


	End Sub

	' Set valid connection options
	Private Sub SetTransportOptions(ByRef connTypeCombo As ComboBox, ByVal connFlags As Integer, ByVal portCombo As ComboBox)
		Dim previousConnType As String = connTypeCombo.Text
		' Both texts are read before the list is touched. Reselecting a connection type fires its
		' SelectedIndexChanged, which runs SetPorts and rebuilds the port list with the first
		' entry selected.
		Dim previousPort As String = portCombo.Text

		connTypeCombo.Items.Clear()

		If (connFlags And 1L) Then
			connTypeCombo.Items.Add(Transports.GetConnTypeString(1UI))
		End If

		If (connFlags And 2L) Then
			connTypeCombo.Items.Add(Transports.GetConnTypeString(2UI))
		End If

		If (connFlags And 8L) Then
			connTypeCombo.Items.Add(Transports.GetConnTypeString(8UI))
		End If

		If (connFlags And 4L) Then
			connTypeCombo.Items.Add(Transports.GetConnTypeString(4UI))
		End If

		If (connFlags And 32L) Then
			connTypeCombo.Items.Add(Transports.GetConnTypeString(32UI))
		End If

		If (connFlags And 64L) Then
			connTypeCombo.Items.Add(Transports.GetConnTypeString(64UI))
		End If

		If (connFlags And 16L) Then
			connTypeCombo.Items.Add(Transports.GetConnTypeString(16UI))
		End If


		' Set conn type to previously selected option if possible, otherwise go for first in list
		If (connTypeCombo.Items.Contains(previousConnType)) Then
			connTypeCombo.SelectedItem = previousConnType
		ElseIf (connTypeCombo.Items.Count > 0) Then
			connTypeCombo.SelectedIndex = 0
		End If

		' Since transport ACH can never have more than one option, it guarantees that we'll always
		' push to its ACH as soon as we select the test
		If (connTypeCombo.Items.Count = 0 OrElse ((connTypeCombo.Items.Count = 1) And connTypeCombo.Items(0).ToString = Transports.GetConnTypeString(1UI))) Then
			connTypeCombo.Enabled = False
		Else
			connTypeCombo.Enabled = True
		End If

		' Set port conn to previously selected option if possible, otherwise go for first in list
		If (portCombo.Items.Contains(previousPort)) Then
			portCombo.SelectedItem = previousPort
		ElseIf (portCombo.Items.Count > 0) Then
			portCombo.SelectedIndex = 0
		End If


		' The port list stays disabled while the connection type is locked, even when ports exist.
		If portCombo.Items.Count = 0 OrElse connTypeCombo.Enabled = False Then
			portCombo.Enabled = False
		Else
			portCombo.Enabled = True
		End If

	End Sub


	Private Sub MainWindow_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Closed
        Dim rk As RegistryKey

		' A run still going is aborted as Stop aborts it, before the log it writes to is closed.
		If (Not testThread Is Nothing AndAlso testThread.IsAlive) Then
			testThread.Abort()
			currentTestObj.Close()
		End If

		If logFile IsNot Nothing Then logFile.Close()

        'save the path to our tested builds from the user's point of view - ie relative or absolute they will know what it is but
        'a developer may have an executable based in a different location in his path due to his standard development arrangements.

        'attach or create the folder in the registry
        rk = Registry.CurrentUser.CreateSubKey(APP_TOP_REG_KEY_PATH)

        If Not rk Is Nothing Then
            'label describes the value content in a way meaningful to a user.
            rk.SetValue(TEST_FILES_FOLDER_REG_VALUE_NAME, TestFilesFolderEdit.Text)
            rk.Close()
        End If
    End Sub

    Private Sub ToolBar1_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick

		' The button is recognised by its caption; any button not captioned Run takes the Stop
		' path.
		If e.Button.Text = "Run" Then
			' Check we've got everything before we hit the run button
			If (Not testThread Is Nothing AndAlso testThread.IsAlive) Then
				' The running plan keeps its thread, test object and settings until it ends or Stop ends it.
				Log("ERROR: Tests are already running")
			ElseIf DefInstance.ConnMaster.Text <> "NONE" AndAlso (DefInstance.ConnMaster.SelectedIndex < 0 OrElse DefInstance.MasterPortCombo.SelectedIndex < 0) Then
				Log("ERROR: Required transports are not defined")
			ElseIf DefInstance.ConnSlave.Text = "NONE" OrElse (DefInstance.ConnSlave.SelectedIndex >= 0 AndAlso DefInstance.SlavePortCombo.SelectedIndex >= 0) Then
				testCfg.Name = testPlans.Item(TestPlanSelector.SelectedIndex).Name

				If (DefInstance.ConnMaster.SelectedIndex >= 0 AndAlso DefInstance.MasterPortCombo.SelectedIndex >= 0) Then
					Dim transOpts As String = Nothing
					If Transports.GetConnType(DefInstance.ConnMaster.Text) = 16UI Then
						' spiTransOpts is indexed by the position in the port combo, so it must
						' stay in the same order as spiPortNames, which SetPorts loads into that
						' combo.
						transOpts = availableTransports.spiTransOpts(DefInstance.MasterPortCombo.SelectedIndex)
					End If
					testCfg.ConnMaster = New TransportConfig(Transports.GetConnType(DefInstance.ConnMaster.Text), DefInstance.MasterPortCombo.Text, transOpts)
				Else
					' Type 1 with no port marks an unused side; the duplicate-port check skips it.
					testCfg.ConnMaster = New TransportConfig(1UI, Nothing, Nothing)
				End If

				If (DefInstance.ConnSlave.SelectedIndex >= 0 AndAlso DefInstance.SlavePortCombo.SelectedIndex >= 0) Then
					Dim transOpts As String = Nothing
					If Transports.GetConnType(DefInstance.ConnSlave.Text) = 16UI Then
						transOpts = availableTransports.spiTransOpts(DefInstance.SlavePortCombo.SelectedIndex)
					End If
					testCfg.ConnSlave = New TransportConfig(Transports.GetConnType(DefInstance.ConnSlave.Text), DefInstance.SlavePortCombo.Text, transOpts)
				Else
					testCfg.ConnSlave = New TransportConfig(1UI, Nothing, Nothing)
				End If

				testCfg.Desc = testPlans.Item(TestPlanSelector.SelectedIndex).Desc
				testCfg.TestIndex = TestPlanSelector.SelectedIndex

				If EESizeCombo.Text <> "" Then
					' An empty combo gives a size of 0.
					testCfg.EESize = CUInt(EESizeCombo.Text)
				Else
					testCfg.EESize = 0
				End If
				testCfg.Option1 = TestOpt1Combo.Text

				testCfg.TestFilesFolder = TestFilesFolderEdit.Text & "\"

				testThread = New Thread(AddressOf RunTestFunc)
				testThread.Start()
			Else
				Log("ERROR: Required transports are not defined")
			End If
		Else
			If (Not testThread Is Nothing AndAlso testThread.IsAlive) Then
				' Only a running thread is aborted; Close then runs on the UI thread.
				testThread.Abort()
                currentTestObj.Close()
                Log("***********************************************************")
				Log("* TESTS ABORTED *")
				Log("***********************************************************")
			End If
		End If
	End Sub

	Private Sub TestPlanSelector_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestPlanSelector.SelectedIndexChanged
		DefInstance.Description.Text = testPlans.Item(TestPlanSelector.SelectedIndex).Desc
        SetTransportOptions(ConnMaster, testPlans.Item(TestPlanSelector.SelectedIndex).Master, MasterPortCombo)
        SetTransportOptions(ConnSlave, testPlans.Item(TestPlanSelector.SelectedIndex).Slave, SlavePortCombo)

    End Sub

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        DefInstance.Close()
    End Sub

    Private Sub AddTestTargets()
        'Set DLL list
        DllSel.Items.Add("Select a DLL...")
        DllSel.Items.Add(testEngineTester.SubjectDllName)
        DllSel.Items.Add(testFlashTester.SubjectDllName)
        DllSel.Items.Add(testE2Tester.SubjectDllName)
        DllSel.Items.Add(testHidDfu.SubjectDllName)
        DllSel.SelectedIndex = 0
    End Sub

    Private Sub DllSel_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DllSel.SelectedIndexChanged
        Dim fwrevision, chipfamily As String
		TestPlanSelector.Items.Clear()
		TestPlanSelector.Text = ""
		TestPlanSelector.Enabled = False
		' Index 0 is the placeholder and leaves Run and Stop disabled.
		If DllSel.SelectedIndex > 0 Then
			If DllSel.SelectedItem.ToString = testEngineTester.SubjectDllName Then
				currentTestObj = testEngineTester
			ElseIf DllSel.SelectedItem.ToString = testFlashTester.SubjectDllName Then
				currentTestObj = testFlashTester
			ElseIf DllSel.SelectedItem.ToString = testE2Tester.SubjectDllName Then
				currentTestObj = testE2Tester
			ElseIf DllSel.SelectedItem.ToString = testHidDfu.SubjectDllName Then
				currentTestObj = testHidDfu
			End If
			If Not currentTestObj.TargetDllsExist() Then
				Log(currentTestObj.SubjectDllName & ".dll or one of its dependencies could not be found.")
				' Going back to the placeholder re-enters this handler, which clears the plan list
				' and disables Run and Stop.
				DllSel.SelectedIndex = 0
				Exit Sub
			End If

			availableTransports.GetAvailablePorts(currentTestObj)

			testPlans = currentTestObj.TestPlans

			For Each plan As Test.TestPlan In testPlans
				TestPlanSelector.Items.Add(plan.Name)
			Next
			If TestPlanSelector.Items.Count > 0 Then
				TestPlanSelector.Enabled = True
				' Selecting a plan fills the transport combos from availableTransports, so
				' GetAvailablePorts must run before this line.
				TestPlanSelector.SelectedIndex = 0
			End If

			' Load primary selection list if applicable
			If currentTestObj.Equals(testE2Tester) Then
				AddE2Devices(testE2Tester.GetE2DeviceSizes)
				EnableEEPROMSelection()
			Else
				DisableEEPROMSelection()
			End If

			TestOpt1Combo.Items.Clear()

			If currentTestObj.Equals(testEngineTester) Then
				TestOpt1Label.Text = "Firmware:"
				For Each fwrevision In testEngineTester.GetFWRevisions
					TestOpt1Combo.Items.Add(fwrevision)
				Next
				' Firmware defaults to the last revision listed, chip family to the first.
				TestOpt1Combo.SelectedIndex = TestOpt1Combo.Items.Count - 1
				EnableTestOpt1()
			ElseIf currentTestObj.Equals(testE2Tester) OrElse currentTestObj.Equals(testFlashTester) Then
				TestOpt1Label.Text = "Chip Family:"
				For Each chipfamily In currentTestObj.GetChipFamilies()
					TestOpt1Combo.Items.Add(chipfamily)
				Next
				TestOpt1Combo.SelectedIndex = 0
				EnableTestOpt1()
			Else
				DisableTestOpt1()
			End If

			RunTests.Enabled = True
			StopTest.Enabled = True
		Else
			RunTests.Enabled = False
			StopTest.Enabled = False
		End If

	End Sub

	Private Sub EnableTestOpt1()
		TestOpt1Label.Enabled = True
		TestOpt1Combo.Enabled = True
	End Sub

	Private Sub DisableTestOpt1()
		TestOpt1Label.Enabled = False
		TestOpt1Combo.Enabled = False
	End Sub

    ''' <summary>
    ''' devices must not be empty: SelectedIndex 0 on an empty list throws.
    ''' </summary>
    Private Sub AddE2Devices(ByRef devices As System.Collections.ArrayList)
        Dim device

        EESizeCombo.Items.Clear()
        For Each device In devices
            EESizeCombo.Items.Add(device)
        Next
        EESizeCombo.SelectedIndex = 0

    End Sub

    Private Sub EnableEEPROMSelection()
        EESizeLbl.Enabled = True
        EESizeCombo.Enabled = True
    End Sub


    Private Sub DisableEEPROMSelection()
        EESizeLbl.Enabled = False
        EESizeCombo.Enabled = False
    End Sub


    Private Sub SetPorts(ByRef connTypeCombo As ComboBox, ByRef portCombo As ComboBox)

        portCombo.Items.Clear()
		' Type 16 lists SPI ports, type 8 USB devices, and every other type, including 1, the COM
		' ports.
		If connTypeCombo.Text = Transports.GetConnTypeString(16UI) Then
			portCombo.Items.AddRange(availableTransports.spiPortNames.ToArray())
		ElseIf connTypeCombo.Text = Transports.GetConnTypeString(8UI) Then
            portCombo.Items.AddRange(availableTransports.usbDevs.ToArray)
        Else
            portCombo.Items.AddRange(availableTransports.comPorts.ToArray)
        End If

        If portCombo.Items.Count > 0 Then
            portCombo.SelectedIndex = 0
        End If
    End Sub


	Private Sub ConnMaster_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnMaster.SelectedIndexChanged
		SetPorts(ConnMaster, MasterPortCombo)
		EnableSPIUnlock()
	End Sub

	Private Sub ConnSlave_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnSlave.SelectedIndexChanged
		SetPorts(ConnSlave, SlavePortCombo)
		EnableSPIUnlock()
	End Sub


	''' <summary>
	''' Every non-digit is rejected, Backspace included. Pasted text gets past this, so
	''' NumTests_TextChanged does the real check.
	''' </summary>
	Private Sub NumTests_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles NumTests.KeyPress
		If Not Char.IsDigit(e.KeyChar) Then
			e.Handled = True
		End If
	End Sub

	Private Sub NumTests_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles NumTests.TextChanged
		Dim tot As UInteger = 1
		' Validate entry. TextChanged event is called often. Key press event and main windows load event
		' will error if they call text changed event and there are validation errors.
		Try
			' Empty text, non-digits and values above UInteger.MaxValue all throw and reset the
			' box to 1. Setting Text re-enters this handler once with a valid value.
			tot = CUInt(NumTests.Text)
		Catch ex As System.Exception
			NumTests.Text = tot.ToString
		End Try

		If tot = 0 Then
			tot = 1
			NumTests.Text = tot.ToString
		End If

		' Stop on Failure only has an effect with more than one run.
		StopOnFailChkBox.Enabled = (tot > 1)
	End Sub


	Private Sub EnableSPIUnlock()
		' Reads currentTestObj, so this must run only after a DLL has been chosen.
		CheckBoxSPIUnlock.Enabled = currentTestObj.SupportsSPIUnlocking() AndAlso (ConnMaster.SelectedItem = "SPI" OrElse ConnSlave.SelectedItem = "SPI")
	End Sub

	Private Sub CheckBoxSPIUnlock_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxSPIUnlock.CheckedChanged
		TextBoxSPIUnlockKey.Enabled = CheckBoxSPIUnlock.Checked And CheckBoxSPIUnlock.Enabled

		If TextBoxSPIUnlockKey.Enabled Then
			TextBoxSPIUnlockKey.Focus()
		End If
	End Sub

    Private Sub CheckBoxSPIUnlock_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxSPIUnlock.EnabledChanged
        ' Keeps the key box in step when the check box is disabled while still checked; Checked
        ' itself is not cleared.
        TextBoxSPIUnlockKey.Enabled = CheckBoxSPIUnlock.Checked And CheckBoxSPIUnlock.Enabled

    End Sub

    Private Sub TestFilesBrowseBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestFilesBrowseBtn.Click
        'if the path user gave is valid then use it as the starting point else use '\devhost\prodtest\truetesttester\testFiles'.

        If IO.Directory.Exists(TestFilesFolderEdit.Text) Then
            FolderBrowserDlg.SelectedPath = TestFilesFolderEdit.Text
        Else
            FolderBrowserDlg.SelectedPath = IO.Path.GetFullPath(DEFAULT_REL_PATH_TO_TEST_FILES)
        End If

        If (FolderBrowserDlg.ShowDialog() = DialogResult.OK) Then
            TestFilesFolderEdit.Text = FolderBrowserDlg.SelectedPath
        End If
    End Sub

End Class
