Imports System.Reflection

''' <summary>
''' Drives the real MainWindow as a user does: the program's own Main runs on a UI thread of its own, and
''' each step is done on that thread through the window's controls.
''' </summary>
Friend Module Harness

    Public ReadOnly BinFolder As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
    Public ReadOnly RepoRoot As String = Path.GetFullPath(Path.Combine(BinFolder, "../../../.."))
    Public ReadOnly TestFilesFolder As String = Path.Combine(RepoRoot, "devHost/ProdTest/TrueTestTester/TestFiles")
    Public HardwareFile As String = Path.Combine(Path.GetTempPath(), "hardware-" & Process.GetCurrentProcess().Id & ".txt")
    Private uiThread As Thread

    ''' <summary>
    ''' Writes the simulated hardware the next steps use, as a user sets the boards up.
    ''' </summary>
    Public Sub UseHardware(ByVal text As String)
        File.WriteAllText(HardwareFile, text)
        Environment.SetEnvironmentVariable("SIMULATED_HARDWARE", HardwareFile)
    End Sub

    ''' <summary>
    ''' Replaces "key = old" with "key = new" in the hardware file, as a user handles a board.
    ''' </summary>
    Public Sub EditHardware(ByVal oldLine As String, ByVal newLine As String)
        File.WriteAllText(HardwareFile, File.ReadAllText(HardwareFile).Replace(oldLine, newLine))
    End Sub

    ''' <summary>
    ''' The window, started the way the program starts when none is open.
    ''' </summary>
    Public Function Window() As MainWindow
        If uiThread Is Nothing OrElse Not uiThread.IsAlive Then
            Environment.CurrentDirectory = BinFolder
            ' A new start, as a new process of the program would make it.
            MainWindow.DefInstance = Nothing
            uiThread = New Thread(AddressOf MainWindow.Main)
            uiThread.SetApartmentState(ApartmentState.STA)
            uiThread.IsBackground = True
            uiThread.Start()
        End If
        Dim w As MainWindow = Nothing
        For i As Integer = 0 To 600
            w = Application.OpenForms.OfType(Of MainWindow)().FirstOrDefault()
            If w IsNot Nothing AndAlso w.IsHandleCreated AndAlso w.DllSel.Items.Count > 0 Then Exit For
            Thread.Sleep(50)
        Next
        Return w
    End Function

    Public Sub OnUi(ByVal action As Action)
        Dim w As MainWindow = Window()
        w.Invoke(action)
    End Sub

    ''' <summary>
    ''' Closes the window through File > Exit and waits until the program's Main has returned.
    ''' </summary>
    Public Sub ExitProgram()
        OnUi(Sub() Window().MenuItem2.PerformClick())
        uiThread.Join(30000)
    End Sub

    ''' <summary>
    ''' The test files folder box, which the window keeps private; Browse fills it.
    ''' </summary>
    Public Function FolderBox() As TextBox
        Return CType(GetType(MainWindow).GetProperty("TestFilesFolderEdit", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Window()), TextBox)
    End Function

    Public Function LogText() As String
        Dim text As String = Nothing
        OnUi(Sub() text = Window().EditLog.Text)
        Return text
    End Function

    Public Sub WaitForLog(ByVal text As String)
        For i As Integer = 1 To 600
            If LogText().Contains(text) Then Return
            Thread.Sleep(100)
        Next
    End Sub

    Public Sub SelectDll(ByVal dll As String)
        OnUi(Sub() Window().DllSel.SelectedItem = dll)
    End Sub

    Private Sub Choose(ByVal combo As ComboBox, ByVal text As String)
        If text Is Nothing Then Return
        For Each item As Object In combo.Items
            If item.ToString() = text Then
                combo.SelectedItem = item
                Return
            End If
        Next
        Throw New ArgumentException("'" & text & "' is not offered in " & combo.Name)
    End Sub

    ''' <summary>
    ''' Presses a toolbar button, as a click on it does.
    ''' </summary>
    Public Sub Press(ByVal button As ToolBarButton)
        OnUi(Sub() GetType(ToolBar).GetMethod("OnButtonClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Window().ToolBar1, New Object() {New ToolBarButtonClickEventArgs(button)}))
    End Sub

    ''' <summary>
    ''' Sets up a run in the window as a user would, presses Run and waits for the run to end. Message boxes the
    ''' plan shows are handed to answer (True for OK or Yes); the window's log is returned. With wait False it returns
    ''' once Run is pressed.
    ''' </summary>
    Public Function RunPlan(ByVal dll As String, ByVal plan As String, Optional ByVal master As String = "NONE", _
            Optional ByVal masterPort As String = Nothing, Optional ByVal slave As String = "NONE", _
            Optional ByVal slavePort As String = Nothing, Optional ByVal option1 As String = Nothing, _
            Optional ByVal eeSize As String = Nothing, Optional ByVal unlockKey As String = Nothing, _
            Optional ByVal runs As Integer = 1, Optional ByVal answer As Func(Of String, Boolean) = Nothing, _
            Optional ByVal timeoutSeconds As Integer = 120, Optional ByVal wait As Boolean = True) As String
        Dim w As MainWindow = Window()
        OnUi(Sub()
                 ' Chosen again, so that the port lists show the hardware as it is now.
                 w.DllSel.SelectedIndex = 0
                 Choose(w.DllSel, dll)
                 Choose(w.TestPlanSelector, plan)
                 Choose(w.ConnMaster, master)
                 Choose(w.MasterPortCombo, masterPort)
                 Choose(w.ConnSlave, slave)
                 Choose(w.SlavePortCombo, slavePort)
                 Choose(w.TestOpt1Combo, option1)
                 Choose(w.EESizeCombo, eeSize)
                 w.CheckBoxSPIUnlock.Checked = unlockKey IsNot Nothing
                 If unlockKey IsNot Nothing Then w.TextBoxSPIUnlockKey.Text = unlockKey
                 w.NumTests.Text = runs.ToString()
                 FolderBox().Text = TestFilesFolder
             End Sub)
        Press(w.RunTests)
        If Not wait Then Return Nothing
        Dim testThread As FieldInfo = GetType(MainWindow).GetField("testThread", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim deadline As Date = Now.AddSeconds(timeoutSeconds)
        Thread.Sleep(200)
        Do
            Dim t As Thread = CType(testThread.GetValue(w), Thread)
            If t Is Nothing OrElse Not t.IsAlive Then Exit Do
            If Now > deadline Then
                Press(w.StopTest)
                Throw New TimeoutException(plan & " still running after " & timeoutSeconds & " s:" & vbLf & LogText())
            End If
            AnswerMessageBoxes(answer)
            Thread.Sleep(100)
        Loop
        Return LogText()
    End Function

    ''' <summary>
    ''' Answers each open message box: its text goes to answer, and the box's OK/Yes (True) or Cancel/No (False)
    ''' button is clicked.
    ''' </summary>
    Private Sub AnswerMessageBoxes(ByVal answer As Func(Of String, Boolean))
        For Each box As Form In Application.OpenForms.OfType(Of Form)().ToArray()
            If TypeOf box Is MainWindow OrElse Not box.Visible Then Continue For
            Dim textField As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim text As String = If(textField Is Nothing, box.Text, CStr(textField.GetValue(box)))
            Dim yes As Boolean = answer Is Nothing OrElse answer(text)
            box.Invoke(Sub()
                           For Each b As Button In box.Controls.OfType(Of Button)()
                               ' Mono's message box buttons carry no DialogResult: their text tells them apart.
                               Dim t As String = b.Text.Replace("&", "")
                               If (yes AndAlso (b.DialogResult = DialogResult.OK OrElse b.DialogResult = DialogResult.Yes OrElse t = "OK" OrElse t = "Yes")) OrElse _
                                  (Not yes AndAlso (b.DialogResult = DialogResult.Cancel OrElse b.DialogResult = DialogResult.No OrElse t = "Cancel" OrElse t = "No")) Then
                                   b.PerformClick()
                                   Return
                               End If
                           Next
                       End Sub)
        Next
    End Sub

End Module
