''' <summary>
''' Declarations of the TestFlash library (libTestFlash.so), called as TestFlash.xxx from Test_TestFlash.
''' fl* calls act on the one legacy device, flm* calls on the devices of a mask (bit n = device n). Results
''' are Int32: 0 success, -1 call error (flmGetLastError), -2 device error (flmGetDeviceError); flVerify
''' returns its FLASH_ERROR code; the PS calls return 1 on success and 0 on failure.
''' </summary>
Friend Module TestFlash

    ''' <summary>
    ''' Declares the native TestFlash entry points so managed test code can call them directly
    ''' through platform invoke. The single-device fl calls and the masked flm calls mirror each
    ''' other through open or init, program-file loading, erase, program, verify, progress and error
    ''' queries, and close. The persistent-store calls form a separate group that begins with
    ''' open_ps and ends with close_ps. Strings going in are marshaled as null-terminated ANSI text,
    ''' and text coming out is written into StringBuilder buffers that the caller sizes. Error codes
    ''' come from argument-less queries, so they report state the library keeps from earlier calls.
    ''' </summary>
    Declare Function flGetVersion Lib "TestFlash" (ByVal ver As StringBuilder) As Int32

    ''' <summary>
    ''' maxLen is passed by reference, so the caller supplies the capacity of the ports and trans
    ''' buffers and the library can write a value back. count also comes back by reference.
    ''' </summary>
    Declare Function flGetAvailableSpiPorts Lib "TestFlash" (ByRef maxLen As UInt16, ByVal ports As StringBuilder, _
        ByVal trans As StringBuilder, ByRef count As UInt16) As Int32

    Declare Function flInit Lib "TestFlash" (ByVal port As Int32, ByVal xtal As Int32, ByVal delays As Int32, _
        ByVal transport As Int32) As Int32

    ''' <summary>
    ''' The unlock key travels as a null-terminated ANSI string, like every LPStr parameter here.
    ''' </summary>
    Declare Function flInitSpiUnlock Lib "TestFlash" (ByVal port As Int32, ByVal xtal As Int32, ByVal delays As Int32, _
        ByVal transport As Int32, <MarshalAs(UnmanagedType.LPStr)> ByVal key As String) As Int32

    Declare Function flInitTrans Lib "TestFlash" (<MarshalAs(UnmanagedType.LPStr)> ByVal trans As String, _
        ByVal xtal As Int32, ByVal delays As Int32) As Int32

    Declare Function flInitSpiUnlockTrans Lib "TestFlash" (<MarshalAs(UnmanagedType.LPStr)> ByVal trans As String, _
        ByVal xtal As Int32, ByVal delays As Int32, <MarshalAs(UnmanagedType.LPStr)> ByVal key As String) As Int32

    ''' <summary>
    ''' As a Sub, flClose returns no status, so a failed close cannot be seen by the caller.
    ''' </summary>
    Declare Sub flClose Lib "TestFlash" ()

    Declare Function flErase Lib "TestFlash" () As Int32

    Declare Function flSetFlashType Lib "TestFlash" (ByVal type As Byte) As Int32

    Declare Function flReadProgramFiles Lib "TestFlash" (<MarshalAs(UnmanagedType.LPStr)> ByVal file As String) As Int32

    Declare Function flProgramBlock Lib "TestFlash" () As Int32

    Declare Function flProgramSpawn Lib "TestFlash" () As Int32

    ''' <summary>
    ''' The gang calls take a UInt16 mask, which reaches only bits 0 to 15, while the flm calls take
    ''' a UInt32 mask.
    ''' </summary>
    Declare Function flGangProgramBlock Lib "TestFlash" (ByVal mask As UInt16, ByVal a As Int32, ByVal b As Int32, _
        ByVal c As Int32) As Int32

    Declare Function flGangProgramSpawn Lib "TestFlash" (ByVal mask As UInt16, ByVal a As Int32, ByVal b As Int32, _
        ByVal c As Int32) As Int32

    Declare Function flGetProgress Lib "TestFlash" () As Int32

    Declare Function flGetLastError Lib "TestFlash" () As Int32

    ''' <summary>
    ''' The download time is unsigned, so it is read as UInt32 rather than Int32.
    ''' </summary>
    Declare Function flGetDownloadTime Lib "TestFlash" () As UInt32

    Declare Function flGetBitErrorField Lib "TestFlash" () As UInt16

    Declare Function flGetDetectedDevices Lib "TestFlash" () As UInt16

    Declare Function flVerify Lib "TestFlash" () As Int32

    Declare Function flResetAndStart Lib "TestFlash" () As Int32

    Declare Function flStopProcessor Lib "TestFlash" () As Int32

    ''' <summary>
    ''' One maxNameLen is passed for both loaderName and stackName. The two ids come back by
    ''' reference.
    ''' </summary>
    Declare Function flGetFirmwareIds Lib "TestFlash" (ByVal source As Byte, ByRef loaderId As UInt32, _
        ByVal loaderName As StringBuilder, ByRef stackId As UInt32, ByVal stackName As StringBuilder, _
        ByVal maxNameLen As UInt16) As Int32

    Declare Function flGetFlashInfo Lib "TestFlash" (ByRef sectors As UInt16, ByRef sizeMbits As UInt16, _
        ByRef manId As UInt32, ByRef devId As UInt32) As Int32

    ''' <summary>
    ''' In the mask, each set bit opens one device. For example, a mask of 5 (binary 101) selects
    ''' devices 0 and 2.
    ''' </summary>
    Declare Function flmOpen Lib "TestFlash" (ByVal mask As UInt32, ByVal xtal As Int32, ByVal transport As Int32) As Int32

    Declare Function flmOpenSpiUnlock Lib "TestFlash" (ByVal mask As UInt32, ByVal xtal As Int32, ByVal transport As Int32, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal key As String) As Int32

    Declare Function flmOpenTrans Lib "TestFlash" (ByVal mask As UInt32, <MarshalAs(UnmanagedType.LPStr)> ByVal trans As String, _
        ByVal xtal As Int32) As Int32

    Declare Function flmOpenSpiUnlockTrans Lib "TestFlash" (ByVal mask As UInt32, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal trans As String, ByVal xtal As Int32, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal key As String) As Int32

    Declare Function flmConvertSpiPort Lib "TestFlash" (<MarshalAs(UnmanagedType.LPStr)> ByVal trans As String, _
        ByVal converted As StringBuilder, ByRef dev As UInt32) As Int32

    ''' <summary>
    ''' flmClose is a Sub like flClose, so closing the devices in a mask reports no result.
    ''' </summary>
    Declare Sub flmClose Lib "TestFlash" (ByVal mask As UInt32)

    Declare Function flmEraseBlock Lib "TestFlash" (ByVal mask As UInt32) As Int32

    Declare Function flmSetFlashType Lib "TestFlash" (ByVal mask As UInt32, ByVal type As Byte) As Int32

    ''' <summary>
    ''' Unlike the other flm calls, this one takes no mask, so the program file is loaded once for
    ''' all devices.
    ''' </summary>
    Declare Function flmReadProgramFiles Lib "TestFlash" (<MarshalAs(UnmanagedType.LPStr)> ByVal file As String) As Int32

    Declare Function flmProgramBlock Lib "TestFlash" (ByVal mask As UInt32, ByVal a As Int32, ByVal b As Int32, _
        ByVal c As Int32) As Int32

    Declare Function flmProgramSpawn Lib "TestFlash" (ByVal mask As UInt32, ByVal a As Int32, ByVal b As Int32, _
        ByVal c As Int32) As Int32

    Declare Function flmVerifyBlock Lib "TestFlash" (ByVal mask As UInt32, ByVal a As Int32) As Int32

    Declare Function flmResetAndStart Lib "TestFlash" (ByVal mask As UInt32) As Int32

    Declare Function flmStopProcessor Lib "TestFlash" (ByVal mask As UInt32) As Int32

    Declare Function flmGetLastError Lib "TestFlash" () As Int32

    ''' <summary>
    ''' Here the bit error field comes back as Int32, while flGetBitErrorField returns it as UInt16.
    ''' </summary>
    Declare Function flmGetBitErrorField Lib "TestFlash" () As Int32

    ''' <summary>
    ''' The device-indexed queries take a single device number, the bit position used in the mask,
    ''' rather than a mask.
    ''' </summary>
    Declare Function flmGetDeviceError Lib "TestFlash" (ByVal device As Int32) As Int32

    Declare Function flmGetDeviceProgress Lib "TestFlash" (ByVal device As Int32) As Int32

    Declare Function flmGetDeviceDownloadTime Lib "TestFlash" (ByVal device As Int32) As UInt32

    Declare Function flmGetDeviceFirmwareIds Lib "TestFlash" (ByVal device As Int32, ByRef loaderId As UInt32, _
        ByVal loaderName As StringBuilder, ByRef stackId As UInt32, ByVal stackName As StringBuilder, _
        ByVal maxNameLen As UInt16) As Int32

    Declare Function flmGetFileFirmwareIds Lib "TestFlash" (ByRef loaderId As UInt32, ByVal loaderName As StringBuilder, _
        ByRef stackId As UInt32, ByVal stackName As StringBuilder, ByVal maxNameLen As UInt16) As Int32

    Declare Function flmGetDeviceFlashInfo Lib "TestFlash" (ByVal device As Int32, ByRef sectors As UInt16, _
        ByRef sizeMbits As UInt16, ByRef manId As UInt32, ByRef devId As UInt32) As Int32

    Declare Function open_ps Lib "TestFlash" (ByVal port As Int32, ByVal mode As Int32) As Int32

    Declare Function get_firmware_id Lib "TestFlash" (ByRef id As Int32, ByRef table As UInt16, ByVal version As UInt32) As Int32

    Declare Sub set_stores Lib "TestFlash" (ByVal stores As UInt16)

    ''' <summary>
    ''' data is passed by reference, so the library gets the address of a UInt16. maxLen is passed
    ''' with it, and len comes back by reference.
    ''' </summary>
    Declare Function read_ps Lib "TestFlash" (ByVal key As UInt16, ByRef data As UInt16, ByVal maxLen As UInt16, _
        ByRef len As UInt16) As Int32

    ''' <summary>
    ''' write_ps and write_ps_verify have the same signature, so the two can be swapped at a call
    ''' site without changing the arguments.
    ''' </summary>
    Declare Function write_ps Lib "TestFlash" (ByVal key As UInt16, ByRef data As UInt16, ByVal len As UInt16) As Int32

    Declare Function write_ps_verify Lib "TestFlash" (ByVal key As UInt16, ByRef data As UInt16, ByVal len As UInt16) As Int32

    Declare Function clear_ps Lib "TestFlash" (ByVal key As UInt16) As Int32

    Declare Function close_ps Lib "TestFlash" () As Int32

End Module
