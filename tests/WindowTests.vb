Imports Microsoft.Win32

''' <summary>
''' The window's own jobs: start and log file, choosing a library, runs, the checks on the run settings,
''' and the test files folder kept from one start to the next.
''' </summary>
Public Class WindowTests

    ''' <summary>
    ''' Every test in this class starts by loading the hardware description from the stubs folder
    ''' under the repository root, so settings one test edits are replaced before the next.
    ''' </summary>
    Public Sub New()
        UseHardware(File.ReadAllText(Path.Combine(RepoRoot, "stubs/hardware.txt")))
    End Sub

    <Fact>
    Public Sub StartWritesTheLogFileOfTheMinute()
        Window()
        Dim log As String = RunPlan("TestE2", "TestVersion")
        ExitProgram()
        ' The newest TestLog file in the working directory is picked by write time; the name must
        ' carry twelve digits, optionally followed by an underscore and a number.
        Dim logFile As String = Directory.GetFiles(Environment.CurrentDirectory, "TestLog*.txt").OrderBy(Function(f) File.GetLastWriteTime(f)).Last()
        Assert.Matches("TestLog\d{12}(_\d+)?\.txt$", logFile)
        Assert.Contains("* PLAN TestVersion PASSED", File.ReadAllText(logFile))
        ' The plan's result must appear both in the file left after exit and in the log text
        ' RunPlan returns.
        Assert.Contains("* PLAN TestVersion PASSED", log)
    End Sub

    <Fact>
    Public Sub ChoosingALibraryListsItsPlansAndSpiPorts()
        ' HidDfu skips the SPI checks inside the loop; only its plan count and Run button are
        ' checked.
        For Each dll As String In New String() {"TestEngine", "TestFlash", "TestE2", "HidDfu"}
            SelectDll(dll)
            OnUi(Sub()
                     Dim w As MainWindow = Window()
                     ' Passing dll as the message names the library whose plan list came up short.
                     Assert.True(w.TestPlanSelector.Items.Count > 3, dll)
                     Assert.True(w.RunTests.Enabled)
                     If dll <> "HidDfu" Then
                         ' Plans are stepped through until one offers SPI as a master connection,
                         ' since only such a plan lists SPI ports.
                         While Not w.ConnMaster.Items.Contains("SPI")
                             w.TestPlanSelector.SelectedIndex += 1
                         End While
                         w.ConnMaster.SelectedItem = "SPI"
                         ' Combo items are compared through ToString, so the check holds whatever
                         ' object type the combo stores.
                         Assert.Contains("USB SPI 0", w.MasterPortCombo.Items.Cast(Of Object).Select(Function(i) i.ToString()))
                     End If
                 End Sub)
        Next
    End Sub

    ''' <summary>
    ''' Run on its own process first: a library that loaded once stays loaded.
    ''' </summary>
    <Fact>
    Public Sub ALibraryThatCannotBeLoadedIsReported()
        ' The library is moved aside and moved back in Finally, so the bin folder is restored even
        ' when SelectDll throws.
        Dim library As String = Path.Combine(BinFolder, "libHidDfu.so")
        File.Move(library, library & ".away")
        Try
            SelectDll("HidDfu")
        Finally
            File.Move(library & ".away", library)
        End Try
        Assert.Contains("HidDfu.dll or one of its dependencies could not be found.", LogText())
        OnUi(Sub() Assert.Equal("Select a DLL...", Window().DllSel.Text))
    End Sub

    ''' <summary>
    ''' The status shows the attempt, set on the window's own thread: the check for controls touched from another
    ''' thread is on.
    ''' </summary>
    <Fact>
    Public Sub VersionPlanRunsTheNumberOfTimesGiven()
        ' With this check on, touching a control from the run's thread throws, so the later status
        ' check would fail; Finally turns it off again for the other tests.
        Control.CheckForIllegalCrossThreadCalls = True
        Try
            Dim log As String = RunPlan("TestFlash", "TestFlashVersion", runs:=2)
            Assert.Contains("ATTEMPT 2/2", log)
            Assert.Contains("* 2 of 2 TESTS COMPLETED WITH A TOTAL OF 0 FAILURE(S)", log)
            OnUi(Sub() Assert.Equal("2/2", Window().TestStatus.Text))
        Finally
            Control.CheckForIllegalCrossThreadCalls = False
        End Try
    End Sub

    <Fact>
    Public Sub NumberOfTestsTakesDigitsOnlyAndAtLeastOne()
        OnUi(Sub()
                 Dim w As MainWindow = Window()
                 Dim key As New KeyPressEventArgs("x"c)
                 ' OnKeyPress is protected on Control, so it is raised through reflection; Handled
                 ' being True means the letter is dropped.
                 GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(w.NumTests, New Object() {key})
                 Assert.True(key.Handled)
                 ' Both an empty box and zero end up as 1, and stop-on-fail is disabled at 1 run
                 ' but enabled at 3.
                 w.NumTests.Text = ""
                 Assert.Equal("1", w.NumTests.Text)
                 w.NumTests.Text = "0"
                 Assert.Equal("1", w.NumTests.Text)
                 Assert.False(w.StopOnFailChkBox.Enabled)
                 w.NumTests.Text = "3"
                 Assert.True(w.StopOnFailChkBox.Enabled)
             End Sub)
    End Sub

    <Fact>
    Public Sub MasterAndSlaveOnTheSamePortAreRefused()
        ' Master and slave both ask for BCSP on the same port; the missing TESTS STARTING line
        ' shows the refusal comes before the run begins.
        Dim log As String = RunPlan("TestEngine", "TestPlanHCI", "BCSP", "/dev/ttyUSB0", "BCSP", "/dev/ttyUSB0")
        Assert.Contains("ERROR: Can't use the same ports for Master and Slave", log)
        Assert.DoesNotContain("TESTS STARTING", log)
    End Sub

    <Fact>
    Public Sub StopAbortsTheRunningPlan()
        ' Two seconds is too short for five runs, so RunPlan throws; the log read afterwards must
        ' show the run aborted rather than completed.
        Assert.Throws(Of TimeoutException)(Function() RunPlan("TestEngine", "TestPlanMultiple", "BCSP", "/dev/ttyUSB0", "H4", "/dev/ttyUSB1", runs:=5, timeoutSeconds:=2))
        Dim log As String = LogText()
        Assert.Contains("* TESTS ABORTED *", log)
        Assert.DoesNotContain("TESTS COMPLETED", log)
    End Sub

    ''' <summary>
    ''' Run pressed again while a plan runs is refused; the running plan goes on to its end.
    ''' </summary>
    <Fact>
    Public Sub RunDuringARunIsRefused()
        ' The second Run press comes from another thread once attempt 1 is logged, because RunPlan
        ' blocks this one until the plan ends.
        Dim user As New Thread(Sub()
                                   WaitForLog("ATTEMPT 1/2")
                                   Press(Window().RunTests)
                               End Sub)
        user.Start()
        Dim log As String = RunPlan("TestEngine", "TestPlanMultiple", "BCSP", "/dev/ttyUSB0", "H4", "/dev/ttyUSB1", runs:=2)
        ' Join makes sure the press has happened before the log is checked.
        user.Join()
        Assert.Contains("ERROR: Tests are already running", log)
        Assert.Contains("* 2 of 2 TESTS COMPLETED WITH A TOTAL OF 0 FAILURE(S)", log)
    End Sub

    ''' <summary>
    ''' File > Exit while a plan runs aborts the run, so the program ends.
    ''' </summary>
    <Fact>
    Public Sub ExitDuringARunAbortsIt()
        ' With wait set to False the call returns at once, so the private testThread field can be
        ' read while the plan runs.
        RunPlan("TestEngine", "TestPlanMultiple", "BCSP", "/dev/ttyUSB0", "H4", "/dev/ttyUSB1", runs:=5, wait:=False)
        Dim run As Thread = CType(GetType(MainWindow).GetField("testThread", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Window()), Thread)
        WaitForLog("ATTEMPT 1/5")
        ExitProgram()
        ' Join returns False if the run thread is still alive after ten seconds, failing the test.
        Assert.True(run.Join(10000))
    End Sub

    <Fact>
    Public Sub ExitSavesTheTestFilesFolderForTheNextStart()
        ' The trailing slash is trimmed so the stored value and the box text compare equal.
        Dim folder As String = Path.GetTempPath().TrimEnd("/"c)
        OnUi(Sub() FolderBox().Text = folder)
        ExitProgram()
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\ZalriDor\Internal Test Tools\TrueTestTester")
            Assert.Equal(folder, key.GetValue("Test Files Folder"))
        End Using
        OnUi(Sub() Assert.Equal(folder, FolderBox().Text))
        ' The whole tree is deleted afterwards; False means no exception if it is already gone.
        Registry.CurrentUser.DeleteSubKeyTree("Software\ZalriDor", False)
    End Sub

End Class
