''' <summary>
''' Provides the shared base for DLL test suites. Derived classes register named test plans through
''' AddTestPlan, and callers run each plan's delegate. Each plan reports its individual checks
''' through RunTest, which compares a returned code with the expected one, logs a PASSED or FAILED
''' line to the main window and counts failures in a shared counter that callers read or reset
''' through NumFailures. The class also holds the master and slave transport settings, the selected
''' chip family, the SPI port lists and the test files folder, which must be set before any test
''' that builds file paths runs. TargetDllsExist relies on the derived DllsExistTestFunc calling
''' into the DLL under test.
''' </summary>
Friend MustInherit Class Test

    Public Const WRONG_UNLOCK_KEY As String = "85636fea7dab7993"
    Public Const INVALID_FORMAT_UNLOCK_KEY As String = "j"

    ''' <summary>
    ''' Both transports start as TransportConfig(1, Nothing, Nothing), which is also the value
    ''' GetConn returns for an unrecognised target.
    ''' </summary>
    Private masterConnType As New TransportConfig(1, Nothing, Nothing)
    Private slaveConnType As New TransportConfig(1, Nothing, Nothing)
    Private mTestFilesFolder As String 'Set before running any tests to the folder containing test files (including a trailing backslash)
    ''' <summary>
    ''' Incremented by every failing RunTest and by IncrementFailures; a caller resets it through
    ''' NumFailures between runs.
    ''' </summary>
    Private numTestFailures As UInt32 = 0

    Protected Const STR_SEPARATOR As String = "======================================================"

    ''' <summary>
    ''' RunTest and the test plans return these values. FAIL shares the value 0 with the success
    ''' code that the tested DLL calls are expected to return, so keep the two meanings apart.
    ''' </summary>
    Public Const PASS As Int32 = 1
    Public Const FAIL As Int32 = 0

    ''' <summary>
    ''' Values run from 0 to 2 in declaration order; SetChipFamily parses the member names and
    ''' GetChipFamilies lists them, not the numbers.
    ''' </summary>
    Protected Enum ChipFamilies
        BlueCore = 0
        UniFi
        uEnergy
    End Enum

    Protected chipFamily As ChipFamilies = ChipFamilies.BlueCore
    ''' <summary>
    ''' Filled once by the constructor with the enum names, in value order: BlueCore, UniFi,
    ''' uEnergy.
    ''' </summary>
    Private chipFams As New List(Of String)

    Protected spiPortsArray() As String
    Protected spiTransArray() As String

    Public Enum ConnTarget
        MASTER
        SLAVE
    End Enum

    Structure TestPlan
        Dim Name As String
        Dim Func As TestPlanFunc
        Dim Desc As String
        ''' <summary>
        ''' Connection flags copied unchanged from AddTestPlan; nothing in this class interprets
        ''' them.
        ''' </summary>
        Dim Master, Slave As UInt32
    End Structure

    Private tests As New List(Of TestPlan)

    Public Delegate Function TestPlanFunc() As Int32

    Protected Sub New()
        For Each family As ChipFamilies In System.Enum.GetValues(GetType(ChipFamilies))
            chipFams.Add(family.ToString())
        Next
    End Sub

    Public Sub SetChipFamily(ByVal family As String)
        ' Enum.Parse matches names case-sensitively and throws ArgumentException for a name
        ' outside ChipFamilies, which leaves chipFamily unchanged.
        chipFamily = System.Enum.Parse(GetType(ChipFamilies), family)
    End Sub

    ''' <summary>
    ''' Returns the field's own list, not a copy, so a caller that edits it changes what later
    ''' callers see.
    ''' </summary>
    Public Function GetChipFamilies() As List(Of String)
        Return chipFams
    End Function

    ''' <summary>
    ''' Breaks comma-delimited strings into separate arrays.
    ''' </summary>
    ''' <param name="ports">Comma-delimited string of SPI ports</param>
    ''' <param name="trans">Comma-delimited string of SPI transports</param>
    ''' <param name="size">Maximum number of substrings</param>
    Protected Sub SetSpiStringArrays(ByRef ports As String, ByRef trans As String, ByVal size As UInt16)
        ReDim spiTransArray(size)
        ReDim spiPortsArray(size)
        ' Split with a count returns at most size pieces, and the last piece holds the unsplit
        ' remainder: "a,b,c" with size 2 gives {"a", "b,c"}. Fewer commas give fewer elements.
        spiTransArray = trans.Split(New Char() {","c}, size)
        spiPortsArray = ports.Split(New Char() {","c}, size)
    End Sub

    ''' <summary>
    ''' Requires MainWindow.DefInstance to exist; every PASSED and FAILED line goes through here.
    ''' </summary>
    Protected Sub Log(ByRef Text As String)
        MainWindow.DefInstance.Log(Text)
    End Sub

    Protected Function GetTick() As Int32
        GetTick = Environment.TickCount
    End Function

    ''' <summary>
    ''' startTick must come from GetTick before the call under test runs. Arguments evaluate left to
    ''' right, so GetTick() written as the first argument is read before the call in the result
    ''' argument.
    ''' </summary>
    Protected Function RunTest(ByVal startTick As Int32, ByVal result As Int32, ByVal expected As Int32, _
        ByRef Name As String, Optional ByRef Separator As Boolean = False) As Int32

        RunTest = RunTestInternal(result, expected, Name, startTick, True, Separator)
    End Function

    ''' <summary>
    ''' Untimed variant: it passes a start tick of 0 and logDuration False, so the elapsed value is
    ''' computed but never logged.
    ''' </summary>
    Protected Function RunTest(ByVal result As Int32, ByVal expected As Int32, _
        ByRef Name As String, Optional ByRef Separator As Boolean = False) As Int32

        RunTest = RunTestInternal(result, expected, Name, 0, False, Separator)
    End Function

    ''' <summary>
    ''' Example: result -2, expected 0, Name "Open", 15ms elapsed and logDuration True. This logs
    ''' "Open: FAILED (expected: 0 got: -2 (15ms))", adds one to the failure count and returns FAIL.
    ''' Equal codes log PASSED and leave the count alone.
    ''' </summary>
    Private Function RunTestInternal(ByVal result As Int32, ByVal expected As Int32, _
        ByRef Name As String, ByVal startTick As Int32, ByVal logDuration As Boolean, Optional ByRef Separator As Boolean = False) As Int32

        Dim timeElapsed As Int32 = GetTick() - startTick

        If result = expected Then
            'Test passed
            If logDuration Then
                Log(Name & ": " & "PASSED (" & timeElapsed & "ms)")
            Else
                Log(Name & ": " & "PASSED")
            End If
            RunTestInternal = PASS
        Else
            'Test failed
            If logDuration Then
                Log(Name & ": " & "FAILED (" & "expected: " & expected & _
                    " got: " & result & " (" & timeElapsed & "ms))")
            Else
                Log(Name & ": " & "FAILED (" & "expected: " & expected & _
                    " got: " & result & ")")
            End If
            numTestFailures += 1
            RunTestInternal = FAIL
        End If

        ' The separator follows the result line whether the check passed or failed.
        If Separator Then
            Log(STR_SEPARATOR)
        End If

    End Function

    ''' <summary>
    ''' Returns the live list that AddTestPlan appends to, in registration order.
    ''' </summary>
    Public ReadOnly Property TestPlans() As List(Of TestPlan)
        Get
            TestPlans = tests
        End Get
    End Property

    Protected Sub AddTestPlan(ByVal Name As String, ByVal Func As TestPlanFunc, _
        ByVal MasterConnFlags As UInt32, ByVal SlaveConnFlags As UInt32, ByVal Desc As String)
        Dim tp As TestPlan
        tp.Name = Name
        tp.Func = Func
        tp.Desc = Desc
        tp.Master = MasterConnFlags
        tp.Slave = SlaveConnFlags
        tests.Add(tp)
    End Sub

    Public Property NumFailures() As UInt32
        Get
            Return numTestFailures
        End Get
        Set(ByVal value As UInt32)
            numTestFailures = value
        End Set
    End Property

    ''' <summary>
    ''' For checks that don't go through RunTest, so that their failures still appear in
    ''' NumFailures.
    ''' </summary>
    Public Sub IncrementFailures()
        numTestFailures = numTestFailures + 1UI
    End Sub

    ''' <summary>
    ''' A target other than MASTER or SLAVE is ignored and changes nothing.
    ''' </summary>
    Public Sub SetConn(ByVal target As ConnTarget, ByVal connType As TransportConfig)
        If target = ConnTarget.MASTER Then
            masterConnType = connType
        ElseIf target = ConnTarget.SLAVE Then
            slaveConnType = connType
        End If
    End Sub

    Public Function GetConn(ByVal target As ConnTarget) As TransportConfig
        If target = ConnTarget.MASTER Then
            GetConn = masterConnType
        ElseIf target = ConnTarget.SLAVE Then
            GetConn = slaveConnType
        Else
            GetConn = New TransportConfig(1, Nothing, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Compares two files, byte by byte.
    ''' </summary>
    ''' <param name="File1">Path to first file.</param>
    ''' <param name="File2">Path to second file.</param>
    ''' <returns>PASS or FAIL</returns>
    ''' <remarks>If both files are identical, PASS is returned.</remarks>
    Protected Function FilesMatch(ByVal File1 As String, ByVal File2 As String) As Int32
        Dim FileStream1 As System.IO.FileStream = Nothing
        Dim FileStream2 As System.IO.FileStream = Nothing
        Dim Reader1 As System.IO.BinaryReader
        Dim Reader2 As System.IO.BinaryReader
        Dim len1, len2 As Long
        Dim b1(), b2() As Byte
        Dim i As Long

        FilesMatch = PASS

        ' The Finally closes whichever file is open when a later open or read throws.
        Try
            FileStream1 = New System.IO.FileStream(File1, IO.FileMode.Open, IO.FileAccess.Read)
            FileStream2 = New System.IO.FileStream(File2, IO.FileMode.Open, IO.FileAccess.Read)
            Reader1 = New System.IO.BinaryReader(FileStream1)
            Reader2 = New System.IO.BinaryReader(FileStream2)
            ' Lengths come from FileLen on the paths, and a length mismatch fails without reading
            ' any bytes. A missing file makes the FileStream constructor throw out of the method
            ' once the Finally has closed whatever was opened.
            len1 = FileLen(File1)
            len2 = FileLen(File2)

            'If different length, the files don't match
            If len1 <> len2 Then
                FilesMatch = FAIL
            Else
                b1 = Reader1.ReadBytes(len1)
                b2 = Reader2.ReadBytes(len2)
                ' The loop keeps going after the first difference, so the whole file is always
                ' read. Empty files of equal length skip the loop and pass.
                For i = 0 To len1 - 1
                    'If not equal, the files don't match
                    If b1(i) <> b2(i) Then
                        FilesMatch = FAIL
                    End If
                Next
            End If

            Reader1.Close()
            Reader2.Close()
        Finally
            If FileStream1 IsNot Nothing Then FileStream1.Close()
            If FileStream2 IsNot Nothing Then FileStream2.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns False only for a DllNotFoundException from the derived probe; any other exception
    ''' from it reaches the caller.
    ''' </summary>
    Public Function TargetDllsExist() As Boolean
        TargetDllsExist = False
        Try
            DllsExistTestFunc()
        Catch ex As System.DllNotFoundException
            Exit Function
        End Try
        Return True
    End Function

    Protected Shared ReadOnly Property SPIUnlockRequired() As Boolean
        Get
            Return MainWindow.DefInstance.CheckBoxSPIUnlock.Checked
        End Get
    End Property

    ''' <summary>
    ''' Empty whenever the unlock checkbox is clear, whatever the text box holds; otherwise the text
    ''' with surrounding white space trimmed.
    ''' </summary>
    Protected Shared ReadOnly Property SPIUnlockKey() As String
        Get
            SPIUnlockKey = String.Empty
            If MainWindow.DefInstance.CheckBoxSPIUnlock.Checked Then
                SPIUnlockKey = MainWindow.DefInstance.TextBoxSPIUnlockKey.Text.Trim
            End If
        End Get
    End Property

    ''' <summary>
    ''' Set/Get the test files folder. This is set before the tests start and usually won't
    ''' be changed during a test run. The folder is assumed to end in a backslash.
    ''' </summary>
    Public Property TestFilesFolder() As String
        Get
            Return mTestFilesFolder
        End Get
        Set(ByVal value As String)
            mTestFilesFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Plain concatenation, so the folder needs its trailing backslash: "tests\" and "a.dfu" give
    ''' "tests\a.dfu", but "tests" gives "testsa.dfu".
    ''' </summary>
    Public Function GetTestFilePath(ByRef fileName As String) As String
        GetTestFilePath = mTestFilesFolder & fileName
    End Function

    Public MustOverride ReadOnly Property SubjectDllName() As String
    Public MustOverride Sub Close()
    ''' <summary>
    ''' Must call into the DLL under test, so that a missing DLL raises the DllNotFoundException
    ''' that TargetDllsExist catches.
    ''' </summary>
    Public MustOverride Sub DllsExistTestFunc()
    Public MustOverride Function GetCurrentSpiPorts(ByRef ports As System.Text.StringBuilder, _
        ByRef trans As System.Text.StringBuilder, ByRef count As System.UInt16) As Boolean
    Public MustOverride ReadOnly Property SupportsSPIUnlocking() As Boolean
End Class
