''' <summary>
''' Declarations of the HidDfu library (libHidDfu.so). Return codes are Int32: 0 success, otherwise
''' negative codes whose text hidDfuGetLastError gives.
''' </summary>
Friend Module HidDfu

    Declare Function hidDfuGetVersion Lib "HidDfu" (ByRef major As UInt16, ByRef minor As UInt16, _
        ByRef release As UInt16, ByRef build As UInt16) As Int32

    ''' <summary>
    ''' No handle is returned, so the connection lives inside the library, and hidDfuBackup,
    ''' hidDfuUpgrade, hidDfuResetDevice and hidDfuSendCommand take no device argument.
    ''' </summary>
    Declare Function hidDfuConnect Lib "HidDfu" (ByVal vid As UInt16, ByVal pid As UInt16, _
        ByVal usage As UInt16, ByVal usagePage As UInt16) As Int32

    Declare Function hidDfuDisconnect Lib "HidDfu" () As Int32

    Declare Function hidDfuBackup Lib "HidDfu" (<MarshalAs(UnmanagedType.LPStr)> ByVal file As String) As Int32

    Declare Function hidDfuUpgrade Lib "HidDfu" (<MarshalAs(UnmanagedType.LPStr)> ByVal file As String) As Int32

    Declare Function hidDfuResetDevice Lib "HidDfu" () As Int32

    Declare Function hidDfuGetProgress Lib "HidDfu" () As Byte

    Declare Function hidDfuGetResult Lib "HidDfu" () As Int32

    ''' <summary>
    ''' The result is a raw native pointer, not a String. It has to be turned into text, for example
    ''' with Marshal.PtrToStringAnsi, before it can be shown.
    ''' </summary>
    Declare Function hidDfuGetLastError Lib "HidDfu" () As IntPtr

    Declare Function hidDfuSendCommand Lib "HidDfu" (ByRef data As Byte, ByVal length As Int32) As Int32

End Module
