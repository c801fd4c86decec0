''' <summary>
''' Declarations of the TestE2 library (libTestE2.so), called unqualified from Test_TestE2. Results are
''' Int32: 0 success, -1 not open or no device, 10/11 I2C failure, 16 verify mismatch, &amp;H12 broadcast
''' partial failure, 19 header refused; te2GetLastError gives the text.
''' </summary>
Friend Module TestE2

    ''' <summary>
    ''' No buffer length is passed, so the StringBuilder's Capacity is the only limit on what the
    ''' library writes. It must be set large enough before the call.
    ''' </summary>
    Declare Function te2GetVersion Lib "TestE2" (ByVal ver As StringBuilder) As Int32

    Declare Function te2GetAvailableSpiPorts Lib "TestE2" (ByRef maxLen As UInt16, ByVal ports As StringBuilder, _
        ByVal trans As StringBuilder, ByRef count As UInt16) As Int32

    ''' <summary>
    ''' No handle comes back, so the opened device is held inside the library. Every later te2 call,
    ''' down to te2Close, acts on it without naming it.
    ''' </summary>
    Declare Function te2Open Lib "TestE2" (ByVal devType As Int32, ByVal port As Int32, ByVal devPos As Int16) As Int32

    Declare Function te2OpenSpiUnlock Lib "TestE2" (ByVal devType As Int32, ByVal port As Int32, ByVal devPos As Int16, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal key As String) As Int32

    Declare Function te2OpenTrans Lib "TestE2" (<MarshalAs(UnmanagedType.LPStr)> ByVal trans As String) As Int32

    Declare Function te2OpenSpiUnlockTrans Lib "TestE2" (<MarshalAs(UnmanagedType.LPStr)> ByVal trans As String, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal key As String) As Int32

    Declare Function te2Close Lib "TestE2" () As Int32

    Declare Function te2Fill Lib "TestE2" (ByVal value As UInt16, ByVal blocking As Int32) As Int32

    ''' <summary>
    ''' The mask is a UInt16, the same width as the masks that te2GetDetectedDevices and
    ''' te2GetFailedDevices return by reference.
    ''' </summary>
    Declare Function te2FillBroad Lib "TestE2" (ByVal value As UInt16, ByVal mask As UInt16, ByVal blocking As Int32) As Int32

    Declare Function te2Program Lib "TestE2" (<MarshalAs(UnmanagedType.LPStr)> ByVal file As String, ByVal blocking As Int32) As Int32

    Declare Function te2ProgramBroad Lib "TestE2" (<MarshalAs(UnmanagedType.LPStr)> ByVal file As String, _
        ByVal mask As UInt16, ByVal blocking As Int32) As Int32

    Declare Function te2Verify Lib "TestE2" (<MarshalAs(UnmanagedType.LPStr)> ByVal file As String, ByVal blocking As Int32) As Int32

    Declare Function te2Dump Lib "TestE2" (<MarshalAs(UnmanagedType.LPStr)> ByVal file As String, ByVal blocking As Int32) As Int32

    Declare Function te2GetDetectedDevices Lib "TestE2" (ByRef mask As UInt16) As Int32

    Declare Function te2GetFailedDevices Lib "TestE2" (ByRef mask As UInt16) As Int32

    Declare Function te2WriteBcHeader Lib "TestE2" () As Int32

    Declare Function te2GetSize Lib "TestE2" (ByRef size As UInt16) As Int32

    Declare Function te2GetInfo Lib "TestE2" (ByRef devSelect As UInt16, ByRef busWidth As UInt16) As Int32

    ''' <summary>
    ''' Takes no arguments, so it and te2GetResult report on work that the library tracks internally
    ''' rather than on the return of the call that started it.
    ''' </summary>
    Declare Function te2IsBusy Lib "TestE2" () As Int32

    Declare Function te2GetResult Lib "TestE2" () As Int32

    ''' <summary>
    ''' Like hidDfuGetLastError, this returns a raw native pointer rather than a String, so it must
    ''' be converted, for example with Marshal.PtrToStringAnsi, before use.
    ''' </summary>
    Declare Function te2GetLastError Lib "TestE2" () As IntPtr

    Declare Function te2SetI2cPios Lib "TestE2" (ByVal sda As Byte, ByVal scl As Byte, ByVal wp As Byte) As Int32

End Module
