''' <summary>
''' Declarations of the TestEngine library (libTestEngine.so), called from the Test_TestEngine partial files
''' both unqualified and as TestEngine.xxx. Results are Int32: 1 success, 0 failure, 2 unsupported over SPI;
''' open functions return a handle, 0 on failure.
''' </summary>
Friend Module TestEngineLib

    ' Session
    Declare Function openTestEngine Lib "TestEngine" (ByVal transport As Int32, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal port As String, ByVal rate As Int32, ByVal retryTimeout As Int32, _
        ByVal usbTimeout As Int32) As UInt32

    ''' <summary>
    ''' Takes a numeric port where openTestEngine takes a port string. The UInt32 it returns is the
    ''' handle passed first to every other call in this module except teGetVersion,
    ''' teGetAvailableSpiPorts and radiotestCalcXtalOffset. A 0 result means the open failed.
    ''' </summary>
    Declare Function openTestEngineSpi Lib "TestEngine" (ByVal port As Int32, ByVal multiSpi As Int32, _
        ByVal spiType As Int32) As UInt32

    ''' <summary>
    ''' Same as openTestEngineSpi plus an unlock key, marshaled as a null-terminated ANSI string.
    ''' Passing Nothing sends a null pointer rather than an empty string.
    ''' </summary>
    Declare Function openTestEngineSpiUnlock Lib "TestEngine" (ByVal port As Int32, ByVal multiSpi As Int32, _
        ByVal spiType As Int32, <MarshalAs(UnmanagedType.LPStr)> ByVal unlockKey As String) As UInt32

    Declare Function closeTestEngine Lib "TestEngine" (ByVal handle As UInt32) As Int32

    ''' <summary>
    ''' No buffer length is passed, so the StringBuilder's Capacity is the only limit on what the
    ''' library writes, and it must be set large enough before the call. A Declare without Unicode
    ''' or Auto marshals it as ANSI text.
    ''' </summary>
    Declare Function teGetVersion Lib "TestEngine" (ByVal version As StringBuilder) As Int32

    ''' <summary>
    ''' Unlike te2GetLastError and hidDfuGetLastError, this returns an Int32 rather than a pointer
    ''' to text. It is read for one handle rather than for the whole library.
    ''' </summary>
    Declare Function teGetLastError Lib "TestEngine" (ByVal handle As UInt32) As Int32

    ''' <summary>
    ''' maxLen is the only size the library is told, so it must not exceed the Capacity of name. For
    ''' example, a StringBuilder created as New StringBuilder(256) pairs with maxLen 256.
    ''' </summary>
    Declare Function teGetChipDisplayName Lib "TestEngine" (ByVal handle As UInt32, ByVal maxLen As UInt32, _
        ByVal name As StringBuilder) As Int32

    ''' <summary>
    ''' maxLen is passed by reference, so the library can change it on return. It is the one size
    ''' bound for both ports and trans, so each needs at least that Capacity. count also comes back
    ''' by reference.
    ''' </summary>
    Declare Function teGetAvailableSpiPorts Lib "TestEngine" (ByRef maxLen As UInt16, ByVal ports As StringBuilder, _
        ByVal trans As StringBuilder, ByRef count As UInt16) As Int32

    ''' <summary>
    ''' The support flag comes back in the ByRef Byte hq, separately from the Int32 status that the
    ''' call itself returns.
    ''' </summary>
    Declare Function teSupportsHq Lib "TestEngine" (ByVal handle As UInt32, ByRef hq As Byte) As Int32

    ''' <summary>
    ''' desc has no length argument, so, as with teGetVersion, its Capacity alone bounds the text
    ''' written into it.
    ''' </summary>
    Declare Function teGetFaultDesc Lib "TestEngine" (ByVal handle As UInt32, ByVal fault As UInt16, _
        ByVal desc As StringBuilder) As Int32

    ' BCCMD
    Declare Function bccmdGetChipVersion Lib "TestEngine" (ByVal handle As UInt32, ByRef version As UInt16) As Int32

    Declare Function bccmdGetBuildId Lib "TestEngine" (ByVal handle As UInt32, ByRef buildId As UInt16) As Int32

    ''' <summary>
    ''' The three version parts come back by reference in separate Bytes, so each is limited to 0
    ''' through 255.
    ''' </summary>
    Declare Function bccmdGetChipAnaVer Lib "TestEngine" (ByVal handle As UInt32, ByRef major As Byte, _
        ByRef minor As Byte, ByRef anaVariant As Byte) As Int32

    Declare Function bccmdGetChipRevision Lib "TestEngine" (ByVal handle As UInt32, ByRef revision As UInt16) As Int32

    Declare Function bccmdGetFirmwareCheckMask Lib "TestEngine" (ByVal handle As UInt32, ByRef mask As UInt16) As Int32

    Declare Function bccmdGetFirmwareCheck Lib "TestEngine" (ByVal handle As UInt32, ByRef check As UInt16) As Int32

    Declare Function bccmdGetExternalClockPeriod Lib "TestEngine" (ByVal handle As UInt32, ByRef period As UInt16) As Int32

    Declare Function bccmdGetPio Lib "TestEngine" (ByVal handle As UInt32, ByRef direction As UInt16, _
        ByRef value As UInt16) As Int32

    Declare Function bccmdSetPio Lib "TestEngine" (ByVal handle As UInt32, ByVal mask As UInt16, ByVal value As UInt16) As Int32

    ''' <summary>
    ''' The 32-bit counterpart of bccmdGetPio. direction and value are UInt32 here instead of
    ''' UInt16, so values above 65535 can only be represented through the Pio32 functions.
    ''' </summary>
    Declare Function bccmdGetPio32 Lib "TestEngine" (ByVal handle As UInt32, ByRef direction As UInt32, _
        ByRef value As UInt32) As Int32

    ''' <summary>
    ''' Unlike bccmdSetPio, which takes only mask and value, this takes direction as its own
    ''' argument and writes errLines back by reference.
    ''' </summary>
    Declare Function bccmdSetPio32 Lib "TestEngine" (ByVal handle As UInt32, ByVal mask As UInt32, _
        ByVal direction As UInt32, ByVal value As UInt32, ByRef errLines As UInt32) As Int32

    ''' <summary>
    ''' Also reports through a ByRef errLines, in the same way as bccmdSetPio32.
    ''' </summary>
    Declare Function bccmdMapPio32 Lib "TestEngine" (ByVal handle As UInt32, ByVal mask As UInt32, _
        ByVal pios As UInt32, ByRef errLines As UInt32) As Int32

    ''' <summary>
    ''' value and bits are both written by the same call. bccmdGetVrefAdc returns the same pair of
    ''' outputs without a channel argument.
    ''' </summary>
    Declare Function bccmdGetAio Lib "TestEngine" (ByVal handle As UInt32, ByVal aio As UInt16, _
        ByRef value As UInt16, ByRef bits As Byte) As Int32

    Declare Function bccmdGetAdc Lib "TestEngine" (ByVal handle As UInt32, ByVal adc As UInt16, ByRef value As UInt16) As Int32

    Declare Function bccmdGetVrefAdc Lib "TestEngine" (ByVal handle As UInt32, ByRef value As UInt16, _
        ByRef bits As Byte) As Int32

    Declare Function bccmdGetVrefConstant Lib "TestEngine" (ByVal handle As UInt32, ByRef milliVolts As UInt16) As Int32

    Declare Function bccmdSetAuxDac Lib "TestEngine" (ByVal handle As UInt32, ByVal enable As UInt16, _
        ByVal level As UInt16) As Int32

    Declare Function bccmdLed0 Lib "TestEngine" (ByVal handle As UInt32, ByVal state As UInt16) As Int32

    Declare Function bccmdLed1 Lib "TestEngine" (ByVal handle As UInt32, ByVal state As UInt16) As Int32

    Declare Function bccmdLedEnable Lib "TestEngine" (ByVal handle As UInt32, ByVal led As UInt16, _
        ByVal enable As UInt16) As Int32

    Declare Function bccmdBC5MMGetBatteryVoltage Lib "TestEngine" (ByVal handle As UInt32, ByRef milliVolts As UInt16) As Int32

    Declare Function bccmdEnableDeviceUnderTestMode Lib "TestEngine" (ByVal handle As UInt32) As Int32

    Declare Function bccmdEnableDeviceConnect Lib "TestEngine" (ByVal handle As UInt32) As Int32

    Declare Function bccmdProvokeFault Lib "TestEngine" (ByVal handle As UInt32, ByVal fault As UInt16) As Int32

    Declare Function bccmdRouteClock Lib "TestEngine" (ByVal handle As UInt32) As Int32

    ''' <summary>
    ''' The library gets only a pointer to the first element of data() and the length, so the array
    ''' must hold at least what length describes. A UInt16 array is passed without conversion.
    ''' </summary>
    Declare Function bccmdMemorySet Lib "TestEngine" (ByVal handle As UInt32, ByVal address As UInt16, _
        ByVal length As UInt16, ByVal data() As UInt16) As Int32

    ''' <summary>
    ''' UInt16 arrays are blittable, so data() is pinned and the library writes straight into the
    ''' caller's array. It must be allocated to full size before the call, and an array variable set
    ''' to Nothing passes a null pointer.
    ''' </summary>
    Declare Function bccmdMemoryGet Lib "TestEngine" (ByVal handle As UInt32, ByVal address As UInt16, _
        ByVal length As UInt16, ByVal data() As UInt16) As Int32

    Declare Function bccmdBc3PsuTrim Lib "TestEngine" (ByVal handle As UInt32, ByVal value As UInt16) As Int32

    Declare Function bccmdBc3BuckReg Lib "TestEngine" (ByVal handle As UInt32, ByVal value As UInt16) As Int32

    Declare Function bccmdBc3MicEn Lib "TestEngine" (ByVal handle As UInt32, ByVal value As UInt16) As Int32

    Declare Function bccmdBc3Led0 Lib "TestEngine" (ByVal handle As UInt32, ByVal value As UInt16) As Int32

    Declare Function bccmdBc3Led1 Lib "TestEngine" (ByVal handle As UInt32, ByVal value As UInt16) As Int32

    Declare Function bccmdGetAnaXtalFtrim Lib "TestEngine" (ByVal handle As UInt32, ByRef trim As UInt16) As Int32

    Declare Function bccmdSetAnaXtalFtrim Lib "TestEngine" (ByVal handle As UInt32, ByVal trim As UInt16) As Int32

    ''' <summary>
    ''' The timeout is a UInt32, so it can go beyond the 65535 limit of the UInt16 arguments
    ''' elsewhere. bccmdSetColdReset takes the same pair of arguments.
    ''' </summary>
    Declare Function bccmdSetWarmReset Lib "TestEngine" (ByVal handle As UInt32, ByVal timeout As UInt32) As Int32

    Declare Function bccmdSetColdReset Lib "TestEngine" (ByVal handle As UInt32, ByVal timeout As UInt32) As Int32

    Declare Function bccmdSetMapScoPcm Lib "TestEngine" (ByVal handle As UInt32, ByVal enable As UInt16) As Int32

    ''' <summary>
    ''' data() is the only buffer for both the txOctets and rxOctets counts, so it must be sized
    ''' before the call. octets comes back by reference, and restart is a Byte, not a Boolean.
    ''' </summary>
    Declare Function bccmdI2CTransfer Lib "TestEngine" (ByVal handle As UInt32, ByVal address As UInt16, _
        ByVal txOctets As UInt16, ByVal rxOctets As UInt16, ByVal restart As Byte, ByVal data() As Byte, _
        ByRef octets As UInt16) As Int32

    ''' <summary>
    ''' values() receives the readings in place and has no separate length argument, so its size has
    ''' to match what pads asks for.
    ''' </summary>
    Declare Function bccmdCapSenseRead Lib "TestEngine" (ByVal handle As UInt32, ByVal pads As UInt16, _
        ByVal values() As UInt16) As Int32

    ''' <summary>
    ''' All eight trims come back by reference in one call, each as a UInt16.
    ''' </summary>
    Declare Function bccmdGetChargerTrims Lib "TestEngine" (ByVal handle As UInt32, ByRef chgRef As UInt16, _
        ByRef hVref As UInt16, ByRef rTrim As UInt16, ByRef iTrim As UInt16, ByRef iExt As UInt16, _
        ByRef iTerm As UInt16, ByRef vFast As UInt16, ByRef hyst As UInt16) As Int32

    Declare Function bccmdDirectChargerPsuTrim Lib "TestEngine" (ByVal handle As UInt32, ByVal trim As UInt16) As Int32

    Declare Function bccmdSetMicBias Lib "TestEngine" (ByVal handle As UInt32, ByVal enable As UInt16, _
        ByVal voltage As UInt16, ByVal current As UInt16, ByVal lowPower As UInt16) As Int32

    Declare Function bccmdSetMicBiasIf Lib "TestEngine" (ByVal handle As UInt32, ByVal instance As Byte, _
        ByVal enable As UInt16, ByVal lowPower As UInt16) As Int32

    Declare Function bccmdGetVmStatus Lib "TestEngine" (ByVal handle As UInt32, ByRef status As UInt16, _
        ByRef exitCode As UInt16) As Int32

    ''' <summary>
    ''' key() carries the key with no length beside it, so its size is never passed to the library.
    ''' </summary>
    Declare Function bccmdSetSpiLockCustomerKey Lib "TestEngine" (ByVal handle As UInt32, ByVal key() As UInt32) As Int32

    Declare Function bccmdSpiLockInitiateLock Lib "TestEngine" (ByVal handle As UInt32) As Int32

    Declare Function bccmdGetSpiLockStatus Lib "TestEngine" (ByVal handle As UInt32, ByRef status As UInt16) As Int32

    Declare Function bccmdBC5FMGetI2CState Lib "TestEngine" (ByVal handle As UInt32, ByRef data As Byte, _
        ByRef clock As Byte) As Int32

    Declare Function bccmdFmSwitchPower Lib "TestEngine" (ByVal handle As UInt32, ByVal power As UInt16) As Int32

    Declare Function bccmdFmGetStatus Lib "TestEngine" (ByVal handle As UInt32, ByRef status As Byte) As Int32

    ''' <summary>
    ''' freqKhz is a UInt32. A value such as 100000 fits here, whereas the UInt16 freq arguments of
    ''' the radiotest functions stop at 65535. bccmdFmTxSetFreq uses the same type.
    ''' </summary>
    Declare Function bccmdFmSetFreq Lib "TestEngine" (ByVal handle As UInt32, ByVal freqKhz As UInt32) As Int32

    ''' <summary>
    ''' rssi is a signed SByte, so it ranges from -128 to 127. bccmdFmGetSnr and bccmdFmGetIfOffset
    ''' use a signed Int16 instead.
    ''' </summary>
    Declare Function bccmdFmGetRssi Lib "TestEngine" (ByVal handle As UInt32, ByRef rssi As SByte) As Int32

    Declare Function bccmdFmGetSnr Lib "TestEngine" (ByVal handle As UInt32, ByRef snr As Int16) As Int32

    Declare Function bccmdFmGetIfOffset Lib "TestEngine" (ByVal handle As UInt32, ByRef offset As Int16) As Int32

    Declare Function bccmdFmSetupAudio Lib "TestEngine" (ByVal handle As UInt32, ByVal source As UInt16, _
        ByVal gain As UInt16, ByVal route As UInt16) As Int32

    ''' <summary>
    ''' match is returned separately from the Int32 status of the call, so both have to be checked.
    ''' </summary>
    Declare Function bccmdFmVerifyRDSPi Lib "TestEngine" (ByVal handle As UInt32, ByVal pi As UInt16, _
        ByVal timeout As UInt32, ByRef match As Byte) As Int32

    Declare Function bccmdFmTxSwitchPower Lib "TestEngine" (ByVal handle As UInt32, ByVal power As UInt16) As Int32

    Declare Function bccmdFmTxSetFreq Lib "TestEngine" (ByVal handle As UInt32, ByVal freqKhz As UInt32) As Int32

    ''' <summary>
    ''' level is a signed Int16, so negative levels can be passed, unlike the UInt16 level arguments
    ''' of radiotestTxstart and its relatives.
    ''' </summary>
    Declare Function bccmdFmTxSetPowerLevel Lib "TestEngine" (ByVal handle As UInt32, ByVal level As Int16) As Int32

    Declare Function bccmdFmTxSetupAudio Lib "TestEngine" (ByVal handle As UInt32, ByVal source As UInt16, _
        ByVal gain As UInt16) As Int32

    Declare Function bccmdDisconnectAudio Lib "TestEngine" (ByVal handle As UInt32) As Int32

    ' Persistent store
    Declare Function psRead Lib "TestEngine" (ByVal handle As UInt32, ByVal key As UInt32, ByVal stores As UInt16, _
        ByVal maxLen As UInt16, ByVal data() As UInt16, ByRef length As UInt16) As Int32

    ''' <summary>
    ''' The library is given only length and the address of data(), so data() must hold at least
    ''' length elements. psRead, by contrast, is bounded by maxLen and reports the length read by
    ''' reference.
    ''' </summary>
    Declare Function psWrite Lib "TestEngine" (ByVal handle As UInt32, ByVal key As UInt32, ByVal stores As UInt16, _
        ByVal length As UInt16, ByVal data() As UInt16) As Int32

    ''' <summary>
    ''' Has exactly the same arguments as psWrite, so the two can be swapped at a call site without
    ''' changing the buffer handling.
    ''' </summary>
    Declare Function psWriteVerify Lib "TestEngine" (ByVal handle As UInt32, ByVal key As UInt32, _
        ByVal stores As UInt16, ByVal length As UInt16, ByVal data() As UInt16) As Int32

    Declare Function psClear Lib "TestEngine" (ByVal handle As UInt32, ByVal key As UInt32, ByVal stores As UInt16) As Int32

    Declare Function psClearAll Lib "TestEngine" (ByVal handle As UInt32, ByVal stores As UInt16) As Int32

    Declare Function psFactorySet Lib "TestEngine" (ByVal handle As UInt32) As Int32

    ''' <summary>
    ''' The size comes back by reference. It can be used to allocate the data() array and set maxLen
    ''' before calling psRead for the same key and stores.
    ''' </summary>
    Declare Function psSize Lib "TestEngine" (ByVal handle As UInt32, ByVal key As UInt32, ByVal stores As UInt16, _
        ByRef size As UInt16) As Int32

    ''' <summary>
    ''' The file name is marshaled as a null-terminated ANSI string, so characters outside the
    ''' system ANSI code page cannot reach the library intact.
    ''' </summary>
    Declare Function psMergeFromFile Lib "TestEngine" (ByVal handle As UInt32, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal fileName As String) As Int32

    ''' <summary>
    ''' The address comes back in three parts by reference: lap as UInt32, uap as Byte and nap as
    ''' UInt16. psWriteBdAddr and the hci calls that take an address use the same three types in the
    ''' same order.
    ''' </summary>
    Declare Function psReadBdAddr Lib "TestEngine" (ByVal handle As UInt32, ByRef lap As UInt32, ByRef uap As Byte, _
        ByRef nap As UInt16) As Int32

    Declare Function psWriteBdAddr Lib "TestEngine" (ByVal handle As UInt32, ByVal lap As UInt32, ByVal uap As Byte, _
        ByVal nap As UInt16) As Int32

    Declare Function psReadXtalFtrim Lib "TestEngine" (ByVal handle As UInt32, ByRef trim As UInt16) As Int32

    Declare Function psWriteXtalFtrim Lib "TestEngine" (ByVal handle As UInt32, ByVal trim As UInt16) As Int32

    ''' <summary>
    ''' offset is a signed Int16, so negative values come back as they are. psWriteXtalOffset takes
    ''' the same type, and radiotestCalcXtalOffset produces one.
    ''' </summary>
    Declare Function psReadXtalOffset Lib "TestEngine" (ByVal handle As UInt32, ByRef offset As Int16) As Int32

    Declare Function psWriteXtalOffset Lib "TestEngine" (ByVal handle As UInt32, ByVal offset As Int16) As Int32

    Declare Function psReadHostInterface Lib "TestEngine" (ByVal handle As UInt32, ByRef hostInterface As UInt16) As Int32

    Declare Function psReadModuleId Lib "TestEngine" (ByVal handle As UInt32, ByRef moduleId As UInt32) As Int32

    Declare Function psReadRadiotestFirstTrimTime Lib "TestEngine" (ByVal handle As UInt32, ByRef time As UInt32) As Int32

    Declare Function psReadRadiotestSubsequentTrimTime Lib "TestEngine" (ByVal handle As UInt32, ByRef time As UInt32) As Int32

    Declare Function psReadPioProtectMask Lib "TestEngine" (ByVal handle As UInt32, ByRef mask As UInt16) As Int32

    Declare Function psReadTxOffsetHalfMhz Lib "TestEngine" (ByVal handle As UInt32, ByRef offset As Int16) As Int32

    Declare Function psReadRadiotestLoLvlTrimEnable Lib "TestEngine" (ByVal handle As UInt32, ByRef enable As UInt16) As Int32

    ''' <summary>
    ''' intPa(), extPa() and power() are parallel arrays that the library fills in place, so each
    ''' needs room for maxEntries items. entries returns a count by reference as an Int32, although
    ''' maxEntries is a UInt16.
    ''' </summary>
    Declare Function psReadPowerTable Lib "TestEngine" (ByVal handle As UInt32, ByVal maxEntries As UInt16, _
        ByRef entries As Int32, ByVal intPa() As Byte, ByVal extPa() As Byte, ByVal power() As Int32) As Int32

    Declare Function psWriteUsrValue Lib "TestEngine" (ByVal handle As UInt32, ByVal index As UInt16, _
        ByVal length As UInt16, ByVal data() As UInt16) As Int32

    ''' <summary>
    ''' The argument order differs from psRead. Here length comes before data(), while psRead takes
    ''' data() and then length, so positional calls must follow each declaration.
    ''' </summary>
    Declare Function psReadUsrValue Lib "TestEngine" (ByVal handle As UInt32, ByVal index As UInt16, _
        ByVal maxLen As UInt16, ByRef length As UInt16, ByVal data() As UInt16) As Int32

    Declare Function psReadVmDisable Lib "TestEngine" (ByVal handle As UInt32, ByRef disable As Byte) As Int32

    ' Radio test
    Declare Function radiotestCalcXtalOffset Lib "TestEngine" (ByVal nominalMhz As Double, _
        ByVal measuredMhz As Double, ByRef offset As Int16) As Int32

    ''' <summary>
    ''' freq, level, modFreq and modLevel are all UInt16, so each must fit 0 through 65535. A larger
    ''' Integer passed here makes VB raise an OverflowException on conversion.
    ''' </summary>
    Declare Function radiotestTxstart Lib "TestEngine" (ByVal handle As UInt32, ByVal freq As UInt16, _
        ByVal level As UInt16, ByVal modFreq As UInt16, ByVal modLevel As UInt16) As Int32

    Declare Function radiotestTxdata1 Lib "TestEngine" (ByVal handle As UInt32, ByVal freq As UInt16, _
        ByVal level As UInt16, ByVal modFreq As UInt16) As Int32

    ''' <summary>
    ''' Takes countryCode where radiotestTxdata1 takes freq. radiotestRxdata2 and radiotestBer2
    ''' differ from their 1 forms in the same way.
    ''' </summary>
    Declare Function radiotestTxdata2 Lib "TestEngine" (ByVal handle As UInt32, ByVal countryCode As UInt16, _
        ByVal level As UInt16, ByVal modFreq As UInt16) As Int32

    Declare Function radiotestRxstart1 Lib "TestEngine" (ByVal handle As UInt32, ByVal freq As UInt16, _
        ByVal highSide As UInt16, ByVal attn As UInt16) As Int32

    Declare Function radiotestRxstart2 Lib "TestEngine" (ByVal handle As UInt32, ByVal freq As UInt16, _
        ByVal highSide As UInt16, ByVal attn As UInt16, ByVal sampleSize As UInt16) As Int32

    Declare Function radiotestRxdata1 Lib "TestEngine" (ByVal handle As UInt32, ByVal freq As UInt16, _
        ByVal highSide As UInt16, ByVal attn As UInt16) As Int32

    Declare Function radiotestRxdata2 Lib "TestEngine" (ByVal handle As UInt32, ByVal countryCode As UInt16, _
        ByVal highSide As UInt16, ByVal attn As UInt16) As Int32

    ''' <summary>
    ''' sampleSize is a UInt32 here and in radiotestBer2 and radiotestBerLoopback, while
    ''' radiotestRxstart2 takes a UInt16. A value such as 100000 can therefore go only to the Ber
    ''' functions.
    ''' </summary>
    Declare Function radiotestBer1 Lib "TestEngine" (ByVal handle As UInt32, ByVal freq As UInt16, _
        ByVal highSide As UInt16, ByVal attn As UInt16, ByVal sampleSize As UInt32) As Int32

    Declare Function radiotestBer2 Lib "TestEngine" (ByVal handle As UInt32, ByVal countryCode As UInt16, _
        ByVal highSide As UInt16, ByVal attn As UInt16, ByVal sampleSize As UInt32) As Int32

    Declare Function radiotestLoopback Lib "TestEngine" (ByVal handle As UInt32, ByVal freq As UInt16, _
        ByVal level As UInt16, ByVal modFreq As UInt16) As Int32

    Declare Function radiotestBerLoopback Lib "TestEngine" (ByVal handle As UInt32, ByVal freq As UInt16, _
        ByVal level As UInt16, ByVal modFreq As UInt16, ByVal sampleSize As UInt32) As Int32

    Declare Function radiotestCfgFreq Lib "TestEngine" (ByVal handle As UInt32, ByVal txRxFreq As UInt16, _
        ByVal loopbackFreq As UInt16, ByVal reportFreq As UInt16) As Int32

    ''' <summary>
    ''' Same shape as radiotestCfgFreq, with packetInterval in the third place where that function
    ''' takes reportFreq.
    ''' </summary>
    Declare Function radiotestCfgFreqMs Lib "TestEngine" (ByVal handle As UInt32, ByVal txRxFreq As UInt16, _
        ByVal loopbackFreq As UInt16, ByVal packetInterval As UInt16) As Int32

    Declare Function radiotestCfgPkt Lib "TestEngine" (ByVal handle As UInt32, ByVal packetType As UInt16, _
        ByVal packetSize As UInt16) As Int32

    ''' <summary>
    ''' power is a signed Int16, so negative values can be passed.
    ''' </summary>
    Declare Function radiotestCfgTxPower Lib "TestEngine" (ByVal handle As UInt32, ByVal power As Int16) As Int32

    ''' <summary>
    ''' channels() goes over without a count, so the library sees only a pointer to its first
    ''' element.
    ''' </summary>
    Declare Function radiotestCfgHoppingSeq Lib "TestEngine" (ByVal handle As UInt32, ByVal channels() As UInt16) As Int32

    Declare Function radiotestCfgXtalFtrim Lib "TestEngine" (ByVal handle As UInt32, ByVal trim As UInt16) As Int32

    Declare Function radiotestRadioStatus Lib "TestEngine" (ByVal handle As UInt32) As Int32

    Declare Function radiotestRadioStatusArray Lib "TestEngine" (ByVal handle As UInt32) As Int32

    Declare Function radiotestPcmToneStereo Lib "TestEngine" (ByVal handle As UInt32, ByVal freq As UInt16, _
        ByVal ampl As UInt16, ByVal dc As UInt16, ByVal channel As UInt16) As Int32

    Declare Function radiotestStereoCodecLB Lib "TestEngine" (ByVal handle As UInt32, ByVal sampleRate As UInt32, _
        ByVal reroute As UInt16) As Int32

    Declare Function radiotestPcmTone Lib "TestEngine" (ByVal handle As UInt32, ByVal freq As UInt16, _
        ByVal ampl As UInt16, ByVal dc As UInt16) As Int32

    ''' <summary>
    ''' Each If function in this block adds a trailing pcmIf argument to the form without it, for
    ''' example radiotestPcmTone and radiotestPcmToneIf.
    ''' </summary>
    Declare Function radiotestPcmToneIf Lib "TestEngine" (ByVal handle As UInt32, ByVal freq As UInt16, _
        ByVal ampl As UInt16, ByVal dc As UInt16, ByVal pcmIf As UInt16) As Int32

    Declare Function radiotestPcmLb Lib "TestEngine" (ByVal handle As UInt32, ByVal mode As UInt16) As Int32

    Declare Function radiotestPcmLbIf Lib "TestEngine" (ByVal handle As UInt32, ByVal mode As UInt16, _
        ByVal pcmIf As UInt16) As Int32

    Declare Function radiotestPcmExtLb Lib "TestEngine" (ByVal handle As UInt32, ByVal mode As UInt16) As Int32

    Declare Function radiotestPcmExtLbIf Lib "TestEngine" (ByVal handle As UInt32, ByVal mode As UInt16, _
        ByVal pcmIf As UInt16) As Int32

    Declare Function radiotestPcmTimingIn Lib "TestEngine" (ByVal handle As UInt32, ByVal pio As UInt16, _
        ByVal mode As UInt16) As Int32

    Declare Function radiotestPcmTimingInIf Lib "TestEngine" (ByVal handle As UInt32, ByVal pio As UInt16, _
        ByVal mode As UInt16, ByVal pcmIf As UInt16) As Int32

    Declare Function radiotestBle Lib "TestEngine" (ByVal handle As UInt32, ByVal mode As UInt16, _
        ByVal channel As UInt16, ByVal length As UInt16, ByVal pattern As UInt16) As Int32

    ''' <summary>
    ''' The offset comes back by reference as a Double. samples is a UInt16, so it is at most 65535.
    ''' </summary>
    Declare Function get_freq_offset Lib "TestEngine" (ByVal handle As UInt32, ByRef offsetHz As Double, _
        ByVal samples As UInt16) As Int32

    ' HQ reports
    Declare Function hqGetBer Lib "TestEngine" (ByVal handle As UInt32, ByVal timeout As UInt32, _
        ByVal data() As UInt32) As Int32

    ''' <summary>
    ''' data() gets no length, so it must be allocated before the call to whatever size the library
    ''' fills.
    ''' </summary>
    Declare Function hqGetRxdata Lib "TestEngine" (ByVal handle As UInt32, ByVal timeout As UInt32, _
        ByVal data() As UInt16) As Int32

    Declare Function hqGetRssi Lib "TestEngine" (ByVal handle As UInt32, ByVal timeout As UInt32, _
        ByVal count As UInt16, ByVal data() As UInt16) As Int32

    ''' <summary>
    ''' Here data() comes before timeout, the reverse of hqGetBer, hqGetRxdata and hqGetRssi.
    ''' hqGetRadioStatusArray keeps this order.
    ''' </summary>
    Declare Function hqGetRadioStatus Lib "TestEngine" (ByVal handle As UInt32, ByVal data() As UInt16, _
        ByVal timeout As UInt32) As Int32

    Declare Function hqGetRadioStatusArray Lib "TestEngine" (ByVal handle As UInt32, ByVal data() As UInt16, _
        ByVal timeout As UInt32) As Int32

    Declare Function hqGetSettle Lib "TestEngine" (ByVal handle As UInt32, ByVal data() As UInt16) As Int32

    Declare Function hqGetBleRxPktCount Lib "TestEngine" (ByVal handle As UInt32, ByVal timeout As UInt32, _
        ByRef count As UInt16) As Int32

    ''' <summary>
    ''' faults(), times() and repeats() are parallel arrays filled in place, each needing room for
    ''' maxReports items. count comes back by reference, and timeout is last here, unlike in
    ''' hqGetBer.
    ''' </summary>
    Declare Function hqGetFaultReports Lib "TestEngine" (ByVal handle As UInt32, ByVal maxReports As UInt16, _
        ByVal faults() As UInt16, ByVal times() As UInt32, ByVal repeats() As UInt16, ByRef count As UInt16, _
        ByVal timeout As UInt32) As Int32

    ' VM and reference endpoint
    Declare Function vmWrite Lib "TestEngine" (ByVal handle As UInt32, ByVal data() As UInt16) As Int32

    ''' <summary>
    ''' vmRead and vmWrite both pass only the array, so its length is never given to the library.
    ''' vmRead adds a timeout.
    ''' </summary>
    Declare Function vmRead Lib "TestEngine" (ByVal handle As UInt32, ByVal data() As UInt16, ByVal timeout As UInt32) As Int32

    ''' <summary>
    ''' The file name goes over as an ANSI LPStr, and refEpWriteCalDataFile takes its name the same
    ''' way.
    ''' </summary>
    Declare Function refEpLoadCalDataFile Lib "TestEngine" (ByVal handle As UInt32, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal fileName As String) As Int32

    Declare Function refEpWriteCalDataFile Lib "TestEngine" (ByVal handle As UInt32, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal fileName As String) As Int32

    ''' <summary>
    ''' raw is a Double passed by value, and the converted dBm comes back by reference as a Double
    ''' for the given UInt16 freq.
    ''' </summary>
    Declare Function refEpGetRssiDbm Lib "TestEngine" (ByVal handle As UInt32, ByVal freq As UInt16, _
        ByVal raw As Double, ByRef dBm As Double) As Int32

    ''' <summary>
    ''' Returns two results by reference, intPa as a UInt16 and powerOut as a Double, for one freq
    ''' and powerIn.
    ''' </summary>
    Declare Function refEpGetPaLevel Lib "TestEngine" (ByVal handle As UInt32, ByVal freq As UInt16, _
        ByVal powerIn As Double, ByRef intPa As UInt16, ByRef powerOut As Double) As Int32

    ' Device manager
    Declare Function dmRegisterReq Lib "TestEngine" (ByVal handle As UInt32) As Int32

    ''' <summary>
    ''' Each function in this block after dmRegisterReq has an hci function below with the same name
    ''' suffix and arguments, such as dmWriteScanEnable and hciWriteScanEnable.
    ''' </summary>
    Declare Function dmSlave Lib "TestEngine" (ByVal handle As UInt32) As Int32

    Declare Function dmEnableDeviceUnderTestMode Lib "TestEngine" (ByVal handle As UInt32) As Int32

    Declare Function dmSetEventFilterAutoacceptConnection Lib "TestEngine" (ByVal handle As UInt32) As Int32

    Declare Function dmWriteScanEnable Lib "TestEngine" (ByVal handle As UInt32, ByVal scanEnable As UInt16) As Int32

    Declare Function dmWriteInquiryScanActivity Lib "TestEngine" (ByVal handle As UInt32, ByVal interval As UInt16, _
        ByVal window As UInt16) As Int32

    Declare Function dmWritePageScanActivity Lib "TestEngine" (ByVal handle As UInt32, ByVal interval As UInt16, _
        ByVal window As UInt16) As Int32

    ' HCI
    Declare Function hciSlave Lib "TestEngine" (ByVal handle As UInt32) As Int32

    Declare Function hciEnableDeviceUnderTestMode Lib "TestEngine" (ByVal handle As UInt32) As Int32

    Declare Function hciSetEventFilterAutoacceptConnection Lib "TestEngine" (ByVal handle As UInt32) As Int32

    Declare Function hciWriteScanEnable Lib "TestEngine" (ByVal handle As UInt32, ByVal scanEnable As UInt16) As Int32

    Declare Function hciWriteInquiryScanActivity Lib "TestEngine" (ByVal handle As UInt32, ByVal interval As UInt16, _
        ByVal window As UInt16) As Int32

    Declare Function hciWritePageScanActivity Lib "TestEngine" (ByVal handle As UInt32, ByVal interval As UInt16, _
        ByVal window As UInt16) As Int32

    ''' <summary>
    ''' hciInquiry has no output arguments. hciGetInquiryResults is the call in this module that
    ''' returns laps, uaps and naps.
    ''' </summary>
    Declare Function hciInquiry Lib "TestEngine" (ByVal handle As UInt32, ByVal length As UInt16, _
        ByVal numResponses As UInt16, ByVal lap As UInt32) As Int32

    Declare Function hciInquiryCancel Lib "TestEngine" (ByVal handle As UInt32) As Int32

    ''' <summary>
    ''' laps(), uaps(), naps() and clockOffsets() are parallel arrays filled in place, each needing
    ''' room for maxResults items. count, a UInt32, comes back by reference.
    ''' </summary>
    Declare Function hciGetInquiryResults Lib "TestEngine" (ByVal handle As UInt32, ByVal laps() As UInt32, _
        ByVal uaps() As Byte, ByVal naps() As UInt16, ByVal clockOffsets() As UInt16, ByVal maxResults As UInt16, _
        ByRef count As UInt32) As Int32

    ''' <summary>
    ''' name has no length argument, so its Capacity alone bounds the text that the library writes.
    ''' </summary>
    Declare Function hciReadRemoteNameRequest Lib "TestEngine" (ByVal handle As UInt32, ByVal lap As UInt32, _
        ByVal uap As Byte, ByVal nap As UInt16, ByVal pageScanRepMode As Byte, ByVal pageScanMode As Byte, _
        ByVal clockOffset As UInt16, ByVal name As StringBuilder) As Int32

    ''' <summary>
    ''' conn comes back by reference and is the UInt16 that the conn arguments of later calls, such
    ''' as hciDisconnect and hciGetLinkQuality, take.
    ''' </summary>
    Declare Function hciCreateConnection Lib "TestEngine" (ByVal handle As UInt32, ByVal lap As UInt32, _
        ByVal uap As Byte, ByVal nap As UInt16, ByVal packetTypes As UInt16, ByRef conn As UInt16) As Int32

    Declare Function hciCreateConnectionNoInquiry Lib "TestEngine" (ByVal handle As UInt32, ByVal lap As UInt32, _
        ByVal uap As Byte, ByVal nap As UInt16, ByVal packetTypes As UInt16, ByVal pageScanRepMode As Byte, _
        ByVal pageScanMode As Byte, ByVal clockOffset As UInt16, ByVal allowRoleSwitch As Byte, ByRef conn As UInt16) As Int32

    ''' <summary>
    ''' No conn comes back from this call. hciGetConnectionHandle and hciWaitForConnectionComplete
    ''' are the calls here that return a conn by reference.
    ''' </summary>
    Declare Function hciCreateConnectionNoWait Lib "TestEngine" (ByVal handle As UInt32, ByVal lap As UInt32, _
        ByVal uap As Byte, ByVal nap As UInt16, ByVal packetTypes As UInt16, ByVal pageScanRepMode As Byte, _
        ByVal pageScanMode As Byte, ByVal clockOffset As UInt16, ByVal allowRoleSwitch As Byte) As Int32

    Declare Function hciGetConnectionHandle Lib "TestEngine" (ByVal handle As UInt32, ByVal lap As UInt32, _
        ByVal uap As Byte, ByVal nap As UInt16, ByRef conn As UInt16) As Int32

    Declare Function hciConnectionStatus Lib "TestEngine" (ByVal handle As UInt32, ByVal conn As UInt16) As Int32

    Declare Function hciDisconnect Lib "TestEngine" (ByVal handle As UInt32, ByVal conn As UInt16) As Int32

    ''' <summary>
    ''' version() has no length argument, so only its own allocation limits what the library writes.
    ''' </summary>
    Declare Function hciReadRemoteVersionInformation Lib "TestEngine" (ByVal handle As UInt32, ByVal conn As UInt16, _
        ByVal version() As UInt32) As Int32

    Declare Function hciGetLinkQuality Lib "TestEngine" (ByVal handle As UInt32, ByVal conn As UInt16, _
        ByRef quality As Byte) As Int32

    Declare Function hciCreateScoConnection Lib "TestEngine" (ByVal handle As UInt32, ByVal conn As UInt16, _
        ByVal packetTypes As UInt16, ByRef sco As UInt16) As Int32

    ''' <summary>
    ''' The bandwidths are UInt32, while maxLatency and voiceSetting are UInt16. sco comes back by
    ''' reference, as it does from hciCreateScoConnection.
    ''' </summary>
    Declare Function hciSetupScoConnection Lib "TestEngine" (ByVal handle As UInt32, ByVal conn As UInt16, _
        ByVal txBandwidth As UInt32, ByVal rxBandwidth As UInt32, ByVal maxLatency As UInt16, _
        ByVal voiceSetting As UInt16, ByVal retransmission As Byte, ByVal packetTypes As UInt16, ByRef sco As UInt16) As Int32

    Declare Function hciReadVoiceSetting Lib "TestEngine" (ByVal handle As UInt32, ByRef voiceSetting As UInt16) As Int32

    Declare Function hciWriteVoiceSetting Lib "TestEngine" (ByVal handle As UInt32, ByVal voiceSetting As UInt16) As Int32

    Declare Function hciSetAfhHostChannelClass Lib "TestEngine" (ByVal handle As UInt32, ByVal channelClass() As Byte) As Int32

    Declare Function hciReadAfhChannelMap Lib "TestEngine" (ByVal handle As UInt32, ByVal conn As UInt16, _
        ByRef mode As Byte, ByVal channelMap() As Byte) As Int32

    ''' <summary>
    ''' maxInterval comes before minInterval, and both are UInt16, so a call that swaps them still
    ''' compiles.
    ''' </summary>
    Declare Function hciSniffMode Lib "TestEngine" (ByVal handle As UInt32, ByVal conn As UInt16, _
        ByVal maxInterval As UInt16, ByVal minInterval As UInt16, ByVal attempt As UInt16, ByVal timeout As UInt16) As Int32

    Declare Function hciExitSniff Lib "TestEngine" (ByVal handle As UInt32, ByVal conn As UInt16) As Int32

    Declare Function hciWriteLinkPolicySettings Lib "TestEngine" (ByVal handle As UInt32, ByVal conn As UInt16, _
        ByVal settings As UInt16) As Int32

    Declare Function hciWriteAuthenticationEnable Lib "TestEngine" (ByVal handle As UInt32, ByVal enable As Byte) As Int32

    ''' <summary>
    ''' The requesting device's address comes back by reference as lap, uap and nap, the same triple
    ''' that hciLinkKeyRequestNegativeReply takes by value.
    ''' </summary>
    Declare Function hciWaitForLinkKeyRequest Lib "TestEngine" (ByVal handle As UInt32, ByRef lap As UInt32, _
        ByRef uap As Byte, ByRef nap As UInt16) As Int32

    Declare Function hciLinkKeyRequestNegativeReply Lib "TestEngine" (ByVal handle As UInt32, ByVal lap As UInt32, _
        ByVal uap As Byte, ByVal nap As UInt16) As Int32

    Declare Function hciWaitForPinCodeRequest Lib "TestEngine" (ByVal handle As UInt32, ByRef lap As UInt32, _
        ByRef uap As Byte, ByRef nap As UInt16) As Int32

    ''' <summary>
    ''' pinLength is passed alongside pin(), so pin() must hold at least that many bytes. The
    ''' address triple is the one that hciWaitForPinCodeRequest returns.
    ''' </summary>
    Declare Function hciPinCodeRequestReply Lib "TestEngine" (ByVal handle As UInt32, ByVal lap As UInt32, _
        ByVal uap As Byte, ByVal nap As UInt16, ByVal pinLength As Byte, ByVal pin() As Byte) As Int32

    Declare Function hciWaitForConnectionComplete Lib "TestEngine" (ByVal handle As UInt32, ByRef conn As UInt16) As Int32

    Declare Function hciSetConnectionEncryption Lib "TestEngine" (ByVal handle As UInt32, ByVal conn As UInt16, _
        ByVal enable As Byte) As Int32

    Declare Function hciWaitForEncryptionChange Lib "TestEngine" (ByVal handle As UInt32, ByRef enable As Byte) As Int32

    Declare Function hciResetAclState Lib "TestEngine" (ByVal handle As UInt32) As Int32

    ''' <summary>
    ''' data() and length are separate arguments, so length must not exceed the array's size. length
    ''' is a UInt32.
    ''' </summary>
    Declare Function hciSendAclData Lib "TestEngine" (ByVal handle As UInt32, ByVal conn As UInt16, _
        ByVal data() As Byte, ByVal length As UInt32) As Int32

    Declare Function hciGetAclState Lib "TestEngine" (ByVal handle As UInt32, ByRef state As Int32) As Int32

    ''' <summary>
    ''' length is ByRef, so the library can report through it the number of bytes placed in data().
    ''' </summary>
    Declare Function hciGetAclData Lib "TestEngine" (ByVal handle As UInt32, ByVal data() As Byte, _
        ByRef length As UInt32) As Int32

    Declare Function hciSendAclFile Lib "TestEngine" (ByVal handle As UInt32, ByVal conn As UInt16, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal fileName As String) As Int32

    Declare Function hciGetAclBytesRead Lib "TestEngine" (ByVal handle As UInt32, ByRef bytes As UInt32) As Int32

    ''' <summary>
    ''' size is passed by reference alongside fileName, so the library can change it on return.
    ''' </summary>
    Declare Function hciGetAclFileName Lib "TestEngine" (ByVal handle As UInt32, ByVal fileName As StringBuilder, _
        ByRef size As UInt32) As Int32

End Module
