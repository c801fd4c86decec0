Imports Microsoft.Win32

''' <summary>
''' The window's own jobs: start and log file, choosing a library, runs, the checks on the run settings,
''' and the test files folder kept from one start to the next.
''' </summary>
Public Class WindowTests

    Public Sub New()
        UseHardware(File.ReadAllText(Path.Combine(RepoRoot, "stubs/hardware.txt")))
    End Sub

    <Fact>
    Public Sub StartWritesTheLogFileOfTheMinute()
        Window()
        Dim log As String = RunPlan("TestE2", "TestVersion")
        ExitProgram()
        Dim logFile As String = Directory.GetFiles(Environment.CurrentDirectory, "TestLog*.txt").OrderBy(Function(f) File.GetLastWriteTime(f)).Last()
        Assert.Matches("TestLog\d{12}(_\d+)?\.txt$", logFile)
        Assert.Contains("* PLAN TestVersion PASSED", File.ReadAllText(logFile))
        Assert.Contains("* PLAN TestVersion PASSED", log)
    End Sub

    <Fact>
    Public Sub ChoosingALibraryListsItsPlansAndSpiPorts()
        For Each dll As String In New String() {"TestEngine", "TestFlash", "TestE2", "HidDfu"}
            SelectDll(dll)
            OnUi(Sub()
                     Dim w As MainWindow = Window()
                     Assert.True(w.TestPlanSelector.Items.Count > 3, dll)
                     Assert.True(w.RunTests.Enabled)
                     If dll <> "HidDfu" Then
                         While Not w.ConnMaster.Items.Contains("SPI")
                             w.TestPlanSelector.SelectedIndex += 1
                         End While
                         w.ConnMaster.SelectedItem = "SPI"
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

    <Fact>
    Public Sub VersionPlanRunsTheNumberOfTimesGiven()
        Dim log As String = RunPlan("TestFlash", "TestFlashVersion", runs:=2)
        Assert.Contains("ATTEMPT 2/2", log)
        Assert.Contains("* 2 of 2 TESTS COMPLETED WITH A TOTAL OF 0 FAILURE(S)", log)
    End Sub

    <Fact>
    Public Sub NumberOfTestsTakesDigitsOnlyAndAtLeastOne()
        OnUi(Sub()
                 Dim w As MainWindow = Window()
                 Dim key As New KeyPressEventArgs("x"c)
                 GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(w.NumTests, New Object() {key})
                 Assert.True(key.Handled)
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
        Dim log As String = RunPlan("TestEngine", "TestPlanHCI", "BCSP", "/dev/ttyUSB0", "BCSP", "/dev/ttyUSB0")
        Assert.Contains("ERROR: Can't use the same ports for Master and Slave", log)
        Assert.DoesNotContain("TESTS STARTING", log)
    End Sub

    <Fact>
    Public Sub StopAbortsTheRunningPlan()
        Assert.Throws(Of TimeoutException)(Function() RunPlan("TestEngine", "TestPlanMultiple", "BCSP", "/dev/ttyUSB0", "H4", "/dev/ttyUSB1", runs:=5, timeoutSeconds:=2))
        Dim log As String = LogText()
        Assert.Contains("* TESTS ABORTED *", log)
        Assert.DoesNotContain("TESTS COMPLETED", log)
    End Sub

    <Fact>
    Public Sub ExitSavesTheTestFilesFolderForTheNextStart()
        Dim folder As String = Path.GetTempPath().TrimEnd("/"c)
        OnUi(Sub() FolderBox().Text = folder)
        ExitProgram()
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\ZalriDor\Internal Test Tools\TrueTestTester")
            Assert.Equal(folder, key.GetValue("Test Files Folder"))
        End Using
        OnUi(Sub() Assert.Equal(folder, FolderBox().Text))
        Registry.CurrentUser.DeleteSubKeyTree("Software\ZalriDor", False)
    End Sub

End Class
