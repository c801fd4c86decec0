''' <summary>
''' Registers and runs hardware test plans for the TestFlash library, each a function returning
''' TP_PASS or TP_FAIL that drives flash erase, programming, verification, persistent-store access,
''' processor stop/start and key-based opening on attached BlueCore or uEnergy devices. Most
''' single-device plans loop over Interfaces(), running the same steps first through
''' TestFlash_Legacy_Interface, which forwards to the module-level fl* calls of one session, and
''' then through TestFlash_Multi_Interface, which forwards to flm* calls addressed by a device index
''' and its one-bit mask. Each library return code is checked by RunTest, and a mismatch jumps to a
''' failed label that leaves the result at TP_FAIL, while Finally blocks close whatever was opened.
''' The gang, multi-device and unit-test plans call TestFlash directly with explicit masks, and the
''' nested thread classes let the T1_xx unit tests run library calls alongside the main thread,
''' which coordinates with them through public fields it polls.
''' </summary>
Friend Class Test_TestFlash
    Inherits Test

    ''' <summary>
    ''' Name of the library under test; DllsExistTestFunc exercises it by calling one of its
    ''' exports.
    ''' </summary>
    Public Overrides ReadOnly Property SubjectDllName() As String
        Get
            Return "TestFlash"
        End Get
    End Property

    Public Overrides Sub DllsExistTestFunc()
        Dim sb As New System.Text.StringBuilder(256)

        ' Only the call itself matters: the version text written into the 256-character buffer and
        ' the return code are both discarded.
        TestFlash.flGetVersion(sb)
    End Sub

    ''' <summary>
    ''' Nothing to release here; every plan closes the sessions it opens before returning.
    ''' </summary>
    Public Overrides Sub Close()
    End Sub
    ''' <summary>
    ''' Reports true; the open wrappers pass Test.SPIUnlockKey to the unlock variants of the open
    ''' calls unless that key is an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property SupportsSPIUnlocking() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Each AddTestPlan call pairs a plan name with the function that runs it and a description.
    ''' Plan names need not match function names: TestFlashUnitTest_T1_10_BCDE runs
    ''' TestFlashUnitTest_T1_10_Special and TestFlashGangSpawnAutoSqiFlash runs
    ''' TestFlashGangSpawnAutoSqifFlash. The T1_xx unit-test parts are not registered themselves;
    ''' they run only through TestFlashUnitTest and TestFlashUnitTest_T1_10_Special.
    ''' </summary>
    Public Sub New()
        Me.AddTestPlan("TestFlashVersion", AddressOf Me.TestTFVersion, 1, 1, _
            "This tests the version function of the TestFlash library.")
        Me.AddTestPlan("TestFlashEraseStandard", AddressOf Me.TestFlashEraseStandard, 16, 1, _
            "This tests the flash erase function of the TestFlash library." & vbCrLf & _
            "You should note that it will erase the firmware of the attached device." & vbCrLf & _
            "The flash should be checked with BlueFlash after running this test.")
        Me.AddTestPlan("TestFlashEraseSpiFlash", AddressOf Me.TestFlashEraseSpiFlash, 16, 1, _
            "This tests the flash erase function of the TestFlash library." & vbCrLf & _
            "You should note that it will erase the SPI flash of the attached device." & vbCrLf & _
            "The flash should be checked with NvsCmd after running this test.")
        Me.AddTestPlan("TestFlashEraseSqifFlash", AddressOf Me.TestFlashEraseSqifFlash, 16, 1, _
            "This tests the flash erase function of the TestFlash library." & vbCrLf & _
            "You should note that it will erase the SQIF flash of the attached device." & vbCrLf & _
            "The flash should be checked with NvsCmd after running this test.")
        ' The description asks for an erase plan first because TestFlashBlock only loads and
        ' programs; it never erases.
        Me.AddTestPlan("TestFlashBlocking", AddressOf Me.TestFlashBlock, 16, 1, _
            "This tests the flash writing function of the TestFlash library in blocking mode." & vbCrLf & _
            "Requires a BC4-EXT or uEnergy device." & vbCrLf & _
            "TestFlashEraseStandard (TestFlashEraseSpiFlash in the case of uEnergy) should be executed before this test." & vbCrLf & _
            "You should note that it will overwrite the firmware of the attached device." & vbCrLf & _
            "The flash should be checked with BlueFlash / nvscmd after running this test.")
        Me.AddTestPlan("TestFlashNonBlockingStandard", AddressOf Me.TestFlashSpawnStandard, 16, 1, _
            "This tests the flash writing function of the TestFlash library in non-blocking mode." & vbCrLf & _
            "Requires a BC4-EXT. Execute TestFlashEraseStandard before this test if confirming afterwards." & vbCrLf & _
            "You should note that it will overwrite the firmware of the attached device." & vbCrLf & _
            "The flash should be checked with BlueFlash after running this test.")
        Me.AddTestPlan("TestFlashNonBlockingSpiFlash", AddressOf TestFlashSpawnSpiFlash, 16, 1, _
            "This tests the SPI flash writing function of the TestFlash library in non-blocking mode." & vbCrLf & _
            "Requires a Dale (or other BlueCore chip) with SPI Flash, or a uEnergy device." & vbCrLf & _
            "Execute TestFlashEraseSpiFlash before this test if confirming afterwards." & vbCrLf & _
            "The flash should be checked with NvsCmd after running this test.")
        Me.AddTestPlan("TestFlashNonBlockingSqifFlash", AddressOf Me.TestFlashSpawnSqifFlash, 16, 1, _
            "This tests the SQIF flash writing function of the TestFlash library in non-blocking mode." & vbCrLf & _
            "Requires a Gordon (or other chip) with SQIF Flash. Execute TestFlashEraseSqifFlash before this test if confirming afterwards." & vbCrLf & _
            "The flash should be checked with NvsCmd after running this test.")
        Me.AddTestPlan("TestFlashGangErase", AddressOf Me.TestFlashGangErase, 16, 1, _
            "This erases the flash of all devices connected to a gang programmer, before the gang tests.")
        Me.AddTestPlan("TestFlashGangBlock", AddressOf Me.TestFlashGangBlock, 16, 1, _
            "This tests flash programming over a multi-spi connection in blocking mode." & vbCrLf & _
            "This test is set up to auto-detect devices and program all." & vbCrLf & _
            "TestFlashGangErase should be executed before this test." & vbCrLf & _
            "Requires two BC4-EXT or uEnergy devices connected to positions 0 & 1 on a gang programmer ." & vbCrLf & _
            "You should note that it will overwrite the firmware of the attached devices." & vbCrLf & _
            "The flash should be checked with BlueFlash / nvscmd after running this test.")
        Me.AddTestPlan("TestFlashGangSpawn", AddressOf Me.TestFlashGangSpawn, 16, 1, _
            "This tests flash programming over a multi-spi connection in non-blocking mode." & vbCrLf & _
            "This test is set up to auto-detect devices and program all." & vbCrLf & _
            "TestFlashGangErase should be executed before this test." & vbCrLf & _
            "Requires two BC4-EXT or uEnergy devices connected to positions 0 & 1 on a gang programmer ." & vbCrLf & _
            "You should note that it will overwrite the firmware of the attached devices." & vbCrLf & _
            "The flash should be checked with BlueFlash / nvscmd after running this test.")
        Me.AddTestPlan("TestFlashGangBlockAuto", AddressOf Me.TestFlashGangBlockAuto, 16, 1, _
            "This tests flash programming over a multi-spi connection in blocking mode." & vbCrLf & _
            "This test is set up to auto-detect devices and program all." & vbCrLf & _
            "TestFlashGangErase should be executed before this test." & vbCrLf & _
            "Requires two BC4-EXT or uEnergy devices connected to positions 0 & 1 on a gang programmer ." & vbCrLf & _
            "You should note that it will overwrite the firmware of the attached devices." & vbCrLf & _
            "The flash should be checked with BlueFlash / nvscmd after running this test.")
        Me.AddTestPlan("TestFlashGangSpawnAutoStandard", AddressOf Me.TestFlashGangSpawnAutoStandard, 16, 1, _
            "This tests flash programming over a multi-spi connection in non-blocking mode." & vbCrLf & _
            "This test is set up to auto-detect devices and program all." & vbCrLf & _
            "TestFlashGangErase should be executed before this test." & vbCrLf & _
            "Requires two BC4-EXT devices connected to positions 0 & 1 on a gang programmer." & vbCrLf & _
            "You should note that it will overwrite the firmware of the attached devices." & vbCrLf & _
            "The flash should be checked with BlueFlash after running this test.")
        Me.AddTestPlan("TestFlashGangSpawnAutoSpiFlash", AddressOf Me.TestFlashGangSpawnAutoSpiFlash, 16, 1, _
            "This tests flash programming over a multi-spi connection in non-blocking mode." & vbCrLf & _
            "This test is set up to auto-detect devices and program all." & vbCrLf & _
            "TestFlashGangErase should be executed before this test." & vbCrLf & _
            "Requires a Dale (or other BlueCore chip) with SPI Flash, or a uEnergy device with SPI flash, connected to positions 0 & 1 on a gang programmer." & vbCrLf & _
            "The flash should be checked with NvsCmd after running this test.")
        Me.AddTestPlan("TestFlashGangSpawnAutoSqiFlash", AddressOf Me.TestFlashGangSpawnAutoSqifFlash, 16, 1, _
            "This tests flash programming over a multi-spi connection in non-blocking mode." & vbCrLf & _
            "This test is set up to auto-detect devices and program all." & vbCrLf & _
            "TestFlashGangErase should be executed before this test." & vbCrLf & _
            "Requires two Gordon (or other chip) devices with SQIF flash connected to positions 0 & 1 on a gang programmer." & vbCrLf & _
            "The flash should be checked with NvsCmd after running this test.")
        Me.AddTestPlan("TestPS", AddressOf Me.TestPS, 16, 1, _
            "This tests the persistent store functions of the TestFlash library." & vbCrLf & _
            "It is only supported for LPT SPI")
        Me.AddTestPlan("TestXapStop", AddressOf Me.TestXapStop, 16, 1, _
            "This tests the flStopProcessor function. " & vbCrLf & _
            "Use BlueFlash to verify that the processor has stopped." & vbCrLf & _
            "It requires a BlueCore / uEnergy device connected over a SPI interface")
        Me.AddTestPlan("TestXapStart", AddressOf Me.TestXapStart, 16, 1, _
            "This tests the flStartProcessor function. " & vbCrLf & _
            "Use BlueFlash to verify the processor has started." & vbCrLf & _
            "It requires a BlueCore / uEnergy device connected over a SPI interface")
        Me.AddTestPlan("TestFlashSpiDetect", AddressOf Me.TestFlashSpiDetect, 16, 1, _
            "This tests the flGetAvailableSpiPorts and flInitTrans functions." & vbCrLf & _
            "It requires a BlueCore / uEnergy device connected over a SPI interface")
        Me.AddTestPlan("TestFlashFirmwareIds", AddressOf Me.TestFlashFirmwareIds, 16, 1, _
            "This tests the flGetFirmwareIds function." & vbCrLf & _
            "It requires a BlueCore device connected over a SPI interface." & vbCrLf & _
            "The BlueCore device needs a valid firmware image to give a meaningful result.")
        Me.AddTestPlan("TestFlashVerifyStandard", AddressOf Me.TestFlashVerifyStandard, 16, 1, _
            "This tests the flVerify function." & vbCrLf & _
            "It requires a BC4-EXT device connected over a SPI interface." & vbCrLf & _
            "Note that a full flash erase is performed as part of the test.")
        Me.AddTestPlan("TestFlashVerifySpiFlash", AddressOf Me.TestFlashVerifySpiFlash, 16, 1, _
            "This tests the flVerify function." & vbCrLf & _
            "It requires a Dale (or other BlueCore chip), or uEnergy device connected over a SPI interface with a SPI flash." & vbCrLf & _
            "Note that a full flash erase is performed as part of the test.")
        Me.AddTestPlan("TestFlashVerifySqifFlash", AddressOf Me.TestFlashVerifySqifFlash, 16, 1, _
            "This tests the flVerify function." & vbCrLf & _
            "It requires a Gordon (or other chip) device connected over a SPI interface with a SQIF flash." & vbCrLf & _
            "Note that a full flash erase is performed as part of the test.")
        Me.AddTestPlan("TestFlashInfoStandard", AddressOf Me.TestFlashInfoStandard, 16, 1, _
            "This tests the flGetFlashInfo function analysing standard flash." & vbCrLf & _
            "It requires a BlueCore Flash device connected over a SPI interface.")
        Me.AddTestPlan("TestFlashInfoSpiFlash", AddressOf Me.TestFlashInfoSpiFlash, 16, 1, _
            "This tests the flGetFlashInfo function analysing SPI flash." & vbCrLf & _
            "It requires a BlueCore or uEnergy device (with SPI Flash) connected over a SPI interface.")
        Me.AddTestPlan("TestFlashInfoSqifFlash", AddressOf Me.TestFlashInfoSqifFlash, 16, 1, _
            "This tests the flGetFlashInfo function analysing SQIF flash." & vbCrLf & _
            "It requires a BlueCore device (with SQIF Flash) connected over a SPI interface.")
        Me.AddTestPlan("TestFlashDualDevice", AddressOf Me.TestFlashDualDevice, 16, 16, _
            "This tests running TestFlash on multiple devices." & vbCrLf & _
            "It requires two BlueCore / uEnergy Flash devices connected over USB-SPI interfaces.")
        Me.AddTestPlan("TestFlashUnitTest", AddressOf Me.TestFlashUnitTest, 16, 16, _
            "This test requires two BlueCore / uEnergy Flash devices connected over USB-SPI interfaces.")
        Me.AddTestPlan("TestFlashUnitTest_T1_10_BCDE", AddressOf Me.TestFlashUnitTest_T1_10_Special, 1, 1, _
            "This tests boundary conditions to do with opening large numbers of devices." & vbCrLf & _
            "It requires a special babelmap.txt mapping devices 0 to 31 to the same USB-SPI device." & vbCrLf & _
            "Only one USB-SPI device should be connected to the machine." & vbCrLf & vbCrLf & _
            "IMPORTANT: babelmap.txt should be renamed or deleted after running this test, otherwise it can" & vbCrLf & _
            "cause problems with other tests.")
        Me.AddTestPlan("Flash16Devices", AddressOf Me.Flash16Devices, 1, 1, _
            "This test is for performance comparison between multiple USB-SPI devices and gang programmers." & vbCrLf & _
            "It requires 16 BlueCore / uEnergy Flash devices attached via USB-SPI devices.")
        Me.AddTestPlan("GangProgram16Devices", AddressOf Me.GangProgram16Devices, 16, 1, _
            "This test is for performance comparison between multiple USB-SPI devices and gang programmers." & vbCrLf & _
            "It requires 16 BlueCore / uEnergy Flash Devices attached via a gang programmer.")
        Me.AddTestPlan("Flash1Device", AddressOf Me.FlashOneDevice, 16, 1, _
            "This test is for performance comparison between USB-SPI devices and gang programmers." & vbCrLf & _
            "It requires a BlueCore / uEnergy Flash device attached via a USB-SPI device.")
        Me.AddTestPlan("GangProgram1Device", AddressOf Me.GangProgramOneDevice, 16, 1, _
            "This test is for performance comparison between USB-SPI devices and gang programmers." & vbCrLf & _
            "It requires a single BlueCore / uEnergy Flash device attached via a gang programmer (position 0).")
        Me.AddTestPlan("Flash4Devices", AddressOf Me.Flash4Devices, 1, 1, _
            "This test is for performance comparison between USB-SPI devices and gang programmers." & vbCrLf & _
            "It requires 4 BlueCore / uEnergy Flash devices attached via USB-SPI interfaces.")
        Me.AddTestPlan("GangProgram4Devices", AddressOf Me.GangProgram4Devices, 16, 1, _
            "This test is for performance comparison between USB-SPI devices and gang programmers." & vbCrLf & _
            "It requires 4 BlueCore / uEnergy Flash devices attached via a gang programmer (positions 0 - 3).")
        Me.AddTestPlan("GangProgram2DevicesSqif", AddressOf Me.GangProgram2DevicesSqif, 16, 1, _
            "This test is for performance comparison between USB-SPI devices and gang programmers." & vbCrLf & _
            "It requires 2 BlueCore devices with SQIF attached via a gang programmer (positions 0 - 1).")
        Me.AddTestPlan("TestFlashSpiUnlockSqifUnitTest", AddressOf Me.TestFlashSpiUnlockSqifUnitTest, 16, 1, _
            "This test requires a locked device supporting temporary (not persisting across resets) SPI locking (e.g. Vultan)." & vbCrLf & _
            "It tests the interface for opening TestEngine with a lockable chip." & vbCrLf & _
            "Note: the test requires the user to supply the appropriate SPI-unlock key via the GUI.")
    End Sub

    ''' <summary>
    ''' Return codes of the TestFlash calls. Several multi-interface checks expect TF_DEVICE_FAIL
    ''' where the matching legacy check expects TF_FAIL or an error code, and then read the detail
    ''' from GetLastError.
    ''' </summary>
    Private Const TF_PASS As Integer = 0
    Private Const TF_FAIL As Integer = -1
    Private Const TF_DEVICE_FAIL As Integer = -2

    ''' <summary>
    ''' Test-plan results, kept apart from the TF_ codes. TP_FAIL equals 0, the default of an
    ''' unassigned Integer, which TestFlashGangBlockMain relies on when it jumps to failed before
    ''' assigning result.
    ''' </summary>
    Private Const TP_PASS As Integer = 1
    Private Const TP_FAIL As Integer = 0

    ''' <summary>
    ''' Word count handed to read_ps as the largest read; the PS buffers in TestPS are declared with
    ''' this as their upper bound, so each holds 17 words, indices 0 to 16.
    ''' </summary>
    Private Const PS_MAX_DATA As UInt16 = 16

    ''' <summary>
    ''' PS keys used by TestPS: BDADDR is read, overwritten and restored, USR0 is cleared, and
    ''' AMUX_AIO1 is written with 1.
    ''' </summary>
    Private Const PSKEY_BDADDR As UInt16 = &H1
    Private Const PSKEY_USR0 As UInt16 = &H28A
    Private Const PSKEY_AMUX_AIO1 As UInt16 = &H420

    ''' <summary>
    ''' Store-selection bits for set_stores. PS_STORES_IFR is 1 Or 2 Or 4 = 7, combining the I, F
    ''' and R bits; TestPS reads through it while writing only to I.
    ''' </summary>
    Private Const PS_STORES_DEFAULT As UInt16 = &H0
    Private Const PS_STORES_I As UInt16 = &H1
    Private Const PS_STORES_F As UInt16 = &H2
    Private Const PS_STORES_R As UInt16 = &H4
    Private Const PS_STORES_T As UInt16 = &H8
    Private Const PS_STORES_IFR As UInt16 = &H7

    ''' <summary>
    ''' Codes compared with GetLastError and flmGetDeviceError results; of these, only VERIFY_FAILED
    ''' and XAP_ERROR are checked by the plans here.
    ''' </summary>
    Private Const FLASH_ERROR_NONE As Integer = 0
    Private Const FLASH_ERROR_DOWNLOAD_FAILED As Integer = 1
    Private Const FLASH_ERROR_VERIFY_FAILED As Integer = 2
    Private Const FLASH_ERROR_TIMED_OUT As Integer = 3
    Private Const FLASH_ERROR_CRC_FAILED As Integer = 4
    Private Const FLASH_ERROR_READBACK_FAILED As Integer = 5
    Private Const FLASH_ERROR_COULD_NOT_DOWNLOAD_PROG As Integer = 6
    Private Const FLASH_ERROR_COULD_NOT_STOP_XAP As Integer = 7
    Private Const FLASH_ERROR_BOOT_PROG_HALTED As Integer = 8
    Private Const FLASH_ERROR_ERASE_FAILED As Integer = 9
    Private Const FLASH_ERROR_XAP_ERROR As Integer = 10

    ''' <summary>
    ''' Prompts for a manual reset only when Test.SPIUnlockKey is non-empty; VB string comparison
    ''' treats Nothing as empty, so a Nothing key shows no prompt either. Plans call it after a
    ''' close, before the next interface opens the device again.
    ''' </summary>
    Private Sub ForceLockableChipReset()
        If (Test.SPIUnlockKey <> "") Then
            MsgBox("Press the reset button on the chip.")
        End If
    End Sub

    ''' <summary>
    ''' Adapter for the base class: any TF code other than TF_PASS, including the no-ports case that
    ''' GetAvailableSpiPorts reports as TF_FAIL, becomes False.
    ''' </summary>
    Public Overrides Function GetCurrentSpiPorts(ByRef ports As System.Text.StringBuilder, ByRef trans As System.Text.StringBuilder, ByRef count As UInt16) As Boolean
        If (Me.GetAvailableSpiPorts(ports, trans, count) <> TF_PASS) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Replaces whatever builders the caller passed in ports and trans with fresh ones, and on
    ''' success hands both strings and the count to SetSpiStringArrays.
    ''' </summary>
    Private Function GetAvailableSpiPorts(ByRef ports As System.Text.StringBuilder, ByRef trans As System.Text.StringBuilder, ByRef count As UInt16) As Integer
        Dim retVal As Integer

        ' mem is both the starting capacity and the size argument of flGetAvailableSpiPorts; it is
        ' read again after the call to decide on a retry.
        Dim mem As UInt16 = 256
        ports = New System.Text.StringBuilder(mem)
        trans = New System.Text.StringBuilder(mem)

        retVal = TestFlash.flGetAvailableSpiPorts(mem, ports, trans, count)

        ' If the first call fails while mem is still non-zero, both builders are resized to mem
        ' and the call is made once more; a second failure is returned unchanged.
        If (retVal <> TF_PASS) And (mem <> 0) Then
            Me.Log("Resizing storage for port strings")
            ports.Capacity = mem
            trans.Capacity = mem
            retVal = TestFlash.flGetAvailableSpiPorts(mem, ports, trans, count)
        End If

        ' A library error is passed back as is, while a successful call that finds no transports
        ' still becomes TF_FAIL, so callers see failure whenever there is no port to use.
        If retVal <> TF_PASS Then
            Me.Log("Error getting transports")
            Return retVal

        ElseIf count = 0 Then
            Me.Log("No available SPI transports found")
            Return TF_FAIL

        Else
            Me.SetSpiStringArrays(ports.ToString(), trans.ToString(), count)
            Return TF_PASS
        End If
    End Function

    ''' <summary>
    ''' The connection type selects the value passed as tf.Open's transport argument: 1 for LPT SPI,
    ''' 2 otherwise. The port argument is the master connection's SPI port number.
    ''' </summary>
    Private Function Open(ByVal tf As TestFlash_Interface) As Integer
        Dim transport As Integer

        If (Me.GetConn(Test.ConnTarget.MASTER).SpiType = Transports.SpiTypes.LPT_SPI) Then
            transport = 1
        Else
            transport = 2
        End If

        ' The SPI port number comes from the master connection's transport options, so every plan
        ' using Open talks to the master device.
        Return tf.Open(transport, Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.MASTER).spiTransOpts))
    End Function

    ''' <summary>
    ''' Same transport choice as Open, but the caller's key replaces Test.SPIUnlockKey, which lets
    ''' TestFlashSpiUnlockSqifUnitTest try Nothing, malformed and wrong keys.
    ''' </summary>
    Private Function OpenOverrideKey(ByVal tf As TestFlash_Interface, ByRef unlockKey As String) As Integer
        Dim transport As Integer

        If (Me.GetConn(Test.ConnTarget.MASTER).SpiType = Transports.SpiTypes.LPT_SPI) Then
            transport = 1
        Else
            transport = 2
        End If

        Return tf.OpenOverrideKey(transport, Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.MASTER).spiTransOpts), unlockKey)
    End Function


    ''' <summary>
    ''' Creates new instances on each call, legacy first then multi, so each looping plan runs its
    ''' steps on the fl* API before the flm* API, and a multi instance never carries a device or
    ''' mask over from an earlier plan. Dim I(1) gives two elements.
    ''' </summary>
    Private Function Interfaces() As TestFlash_Interface()
        Dim I(1) As TestFlash_Interface
        I(0) = New TestFlash_Legacy_Interface()
        I(1) = New TestFlash_Multi_Interface()
        Return I
    End Function

    ''' <summary>
    ''' Reads the library version into a 200-character buffer; flGetVersion must return 0 for the
    ''' version to be logged.
    ''' </summary>
    Public Function TestTFVersion() As Integer
        ' setup the result first
        Dim result As Integer = TP_FAIL

        Dim sb As New System.Text.StringBuilder(200)
        If Me.RunTest(TestFlash.flGetVersion(sb), 0, "flGetVersion", False) <> TP_PASS Then Return result
        Me.Log("Version = " + sb.ToString())

        ' this test plan has passed
        result = TP_PASS

        Return result
    End Function

    ''' <summary>
    ''' Opens, stops the processor and closes through each interface in turn. There is no Try, so
    ''' the StopProcessor failure branch closes explicitly before jumping; an Init failure jumps
    ''' directly because nothing is open.
    ''' </summary>
    Public Function TestXapStop() As Integer
        Dim result As Integer = TP_FAIL
        Dim tf As TestFlash_Interface

        For Each tf In Interfaces()
            If Me.RunTest(Me.Open(tf), 0, "Init", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(tf.StopProcessor(), 0, "StopProcessor", False) <> TP_PASS Then
                tf.Close()
                GoTo failed
            End If
            tf.Close()
            Me.ForceLockableChipReset()
        Next

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result

    End Function

    ''' <summary>
    ''' Mirror of TestXapStop using ResetAndStart, with the same explicit close on the failure
    ''' branch and the reset prompt after each successful pass.
    ''' </summary>
    Public Function TestXapStart() As Integer
        Dim result As Integer = TP_FAIL
        Dim tf As TestFlash_Interface

        For Each tf In Interfaces()
            If Me.RunTest(Me.Open(tf), 0, "Init", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(tf.ResetAndStart(), 0, "ResetAndStart", False) <> TP_PASS Then
                tf.Close()
                GoTo failed
            End If
            tf.Close()
            Me.ForceLockableChipReset()
        Next

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result

    End Function

    ''' <summary>
    ''' Paged flash, type 0, is accepted only on BlueCore: other families fail the plan up front and
    ''' IncrementFailures counts it.
    ''' </summary>
    Public Function TestFlashEraseStandard() As Integer
        Const bcpfl_pagedflash As Byte = 0
        If (Me.chipFamily <> ChipFamilies.BlueCore) Then
            Me.Log("ERROR: Chip type not supported for this test plan")
            Me.IncrementFailures()
            Return TP_FAIL
        End If

        Return TestFlashErase(bcpfl_pagedflash)
    End Function

    ''' <summary>
    ''' SPI flash, type 1, is the only erase variant without a chip-family check, so it runs on
    ''' uEnergy too.
    ''' </summary>
    Public Function TestFlashEraseSpiFlash() As Integer
        Const bcpfl_spiflash As Byte = 1
        Return TestFlashErase(bcpfl_spiflash)
    End Function

    Public Function TestFlashEraseSqifFlash() As Integer
        Const bcpfl_sqifflash As Byte = 2
        If (Me.chipFamily <> ChipFamilies.BlueCore) Then
            Me.Log("ERROR: Chip type not supported for this test plan")
            Me.IncrementFailures()
            Return TP_FAIL
        End If

        Return TestFlashErase(bcpfl_sqifflash)
    End Function

    ''' <summary>
    ''' Shared body of the three erase plans; type goes unchanged to SetFlashType, 0 for paged, 1
    ''' for SPI and 2 for SQIF flash, following the callers' constants. A failure on the legacy pass
    ''' stops the loop, so the multi interface is then not tried.
    ''' </summary>
    Private Function TestFlashErase(ByVal type As Byte) As Integer
        Dim result As Integer = TP_FAIL
        Dim tf As TestFlash_Interface

        For Each tf In Interfaces()
            If Me.RunTest(Me.Open(tf), 0, "Init", False) <> TP_PASS Then GoTo failed

            ' Leaving the Try with GoTo still runs the Finally, so the device is closed and the
            ' reset prompt shown when setting the flash type or the erase fails too.
            Try
                If Me.RunTest(tf.SetFlashType(type), 0, "SetFlashType", False) <> TP_PASS Then GoTo failed
                If Me.RunTest(tf.FlashErase(), 0, "Erase", False) <> TP_PASS Then GoTo failed
            Finally
                tf.Close()
                Me.ForceLockableChipReset()
            End Try
        Next

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function


    ''' <summary>
    ''' Programs in blocking mode through each interface after two negative file checks; it never
    ''' erases, so it relies on an earlier erase plan as its description says.
    ''' </summary>
    Public Function TestFlashBlock() As Integer
        Dim result As Integer = TP_FAIL
        Dim tf As TestFlash_Interface
        Dim testfile As String

        For Each tf In Interfaces()
            If Me.RunTest(Me.Open(tf), 0, "Init", False) <> TP_PASS Then GoTo failed
            Try
                ' Both bc_abc paths are expected to be rejected with TF_FAIL; a successful read
                ' here fails the plan.
                If Me.RunTest(tf.ReadProgramFiles(Me.GetTestFilePath("bc_abc")), TF_FAIL, "ReadProgramFiles", False) <> TP_PASS Then GoTo failed
                If Me.RunTest(tf.ReadProgramFiles(Me.GetTestFilePath("bc_abc.xpv")), TF_FAIL, "ReadProgramFiles", False) <> TP_PASS Then GoTo failed
                ' Paths are built here without DetermineTestFile: bc_cyt for BlueCore, or ue_hci
                ' for uEnergy, where the flash type is also set to 1 before the file is read and
                ' programmed.
                testfile = "bc_cyt"
                If (Me.chipFamily = ChipFamilies.uEnergy) Then
                    testfile = "ue_hci"
                    If Me.RunTest(tf.SetFlashType(1), 0, "SetFlashType", False) <> TP_PASS Then GoTo failed
                End If
                If Me.RunTest(tf.ReadProgramFiles(Me.GetTestFilePath(testfile)), 0, "ReadProgramFiles", False) <> TP_PASS Then GoTo failed
                If Me.RunTest(tf.ProgramBlock(), 0, "ProgramBlock", False) <> TP_PASS Then GoTo failed
                ' Download time is logged only after ProgramBlock succeeded; every failure jumps
                ' past it.
                LogDownloadTime(tf)
            Finally
                tf.Close()
            End Try
        Next

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function

    ''' <summary>
    ''' Type 0 spawn is BlueCore only, the same gating as the paged erase, verify and info plans.
    ''' </summary>
    Public Function TestFlashSpawnStandard() As Integer
        Const bcpfl_pagedflash As Byte = 0

        If (Me.chipFamily <> ChipFamilies.BlueCore) Then
            Me.Log("ERROR: Chip type not supported for this test plan")
            Me.IncrementFailures()
            Return TP_FAIL
        End If

        Return TestFlashSpawn(bcpfl_pagedflash)
    End Function

    Public Function TestFlashSpawnSpiFlash() As Integer
        Const bcpfl_spiflash As Byte = 1
        Return TestFlashSpawn(bcpfl_spiflash)
    End Function

    Public Function TestFlashSpawnSqifFlash() As Integer
        Const bcpfl_sqifflash As Byte = 2

        If (Me.chipFamily <> ChipFamilies.BlueCore) Then
            Me.Log("ERROR: Chip type not supported for this test plan")
            Me.IncrementFailures()
            Return TP_FAIL
        End If

        Return TestFlashSpawn(bcpfl_sqifflash)
    End Function

    ''' <summary>
    ''' Non-blocking counterpart of TestFlashBlock: selects the flash type, loads the file
    ''' DetermineTestFile picks for it, spawns the program and polls progress in
    ''' TestFlashProgramAndWait, then restarts the processor. The Finally closes and prompts for the
    ''' reset whichever step fails.
    ''' </summary>
    Private Function TestFlashSpawn(ByVal type As Byte) As Integer
        Dim result As Integer = TP_FAIL
        Dim tf As TestFlash_Interface

        For Each tf In Interfaces()
            If Me.RunTest(Me.Open(tf), 0, "Init", False) <> TP_PASS Then GoTo failed

            Try
                If Me.RunTest(tf.SetFlashType(type), 0, "SetFlashType", False) <> TP_PASS Then GoTo failed
                If Me.RunTest(tf.ReadProgramFiles(DetermineTestFile(type)), 0, "ReadProgramFiles", False) <> TP_PASS Then GoTo failed
                If TestFlashProgramAndWait(tf) <> TP_PASS Then GoTo failed
                If Me.RunTest(tf.ResetAndStart(), 0, "ResetAndStart", False) <> TP_PASS Then GoTo failed
                LogDownloadTime(tf)
            Finally
                tf.Close()
                Me.ForceLockableChipReset()
            End Try
        Next

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function

    ''' <summary>
    ''' Uses the legacy session only: the legacy Open wrapper, then module-level flErase and
    ''' flClose, rather than per-interface calls.
    ''' </summary>
    Public Function TestFlashGangErase() As Integer
        Dim result As Integer = TP_FAIL

        If Me.RunTest(Me.Open(New TestFlash_Legacy_Interface), 0, "flInit", False) <> TP_PASS Then Return result

        Try
            If Me.RunTest(TestFlash.flErase, 0, "flErase", False) <> TP_PASS Then GoTo failed
        Finally
            TestFlash.flClose()
        End Try

        ' this test plan has passed
        result = TP_PASS
failed:
        Return result
    End Function

    ''' <summary>
    ''' Mask 3 addresses gang positions 0 and 1 (bits 0 and 1), while TestFlashGangBlockAuto passes
    ''' 0. The paged-flash file is loaded before TestFlashGangBlockMain so the gang program has an
    ''' image.
    ''' </summary>
    Public Function TestFlashGangBlock() As Integer
        Dim result As Integer = TP_FAIL

        If Me.RunTest(Me.Open(New TestFlash_Legacy_Interface), 0, "flInit", False) <> TP_PASS Then Return result
        Try
            If Me.RunTest(TestFlash.flReadProgramFiles(DetermineTestFile(0)), 0, "flReadProgramFiles", False) <> TP_PASS Then GoTo failed
            ' result takes TestFlashGangBlockMain's TP value directly, so a gang failure is
            ' returned without another check.
            result = TestFlashGangBlockMain(3)
        Finally
            TestFlash.flClose()
        End Try

failed:
        Return result
    End Function

    Public Function TestFlashGangBlockAuto() As Integer
        Dim result As Integer = TP_FAIL

        If Me.RunTest(Me.Open(New TestFlash_Legacy_Interface), 0, "flInit", False) <> TP_PASS Then Return result

        Try
            If Me.RunTest(TestFlash.flReadProgramFiles(DetermineTestFile(0)), 0, "flReadProgramFiles", False) <> TP_PASS Then GoTo failed
            result = TestFlashGangBlockMain(0)
        Finally
            TestFlash.flClose()
        End Try

failed:
        Return result
    End Function

    ''' <summary>
    ''' Returns a TP value, not a TF code, because flashResult is RunTest's outcome. If the uEnergy
    ''' flash-type step fails, result is still unassigned at failed, and its default 0 equals
    ''' TP_FAIL.
    ''' </summary>
    Private Function TestFlashGangBlockMain(ByVal broadcastmask As UInt16) As Integer
        Dim flashResult As Integer
        Dim result As Integer
        Dim numDevices As UInt16
        Dim bitErrors As UInt16

        ' uEnergy devices get SPI flash type 1 before programming; on BlueCore the session keeps
        ' its current type.
        If chipFamily = ChipFamilies.uEnergy Then
            If Me.RunTest(TestFlash.flSetFlashType(1), 0, "flSetFlashType", False) <> TP_PASS Then GoTo failed
        End If

        flashResult = Me.RunTest(TestFlash.flGangProgramBlock(broadcastmask, 0, 1, 1), 0, "flGangProgramBlock", False)
        ' A fresh legacy wrapper is enough: it holds no state and reads flGetDownloadTime from the
        ' one module-level session.
        LogDownloadTime(New TestFlash_Legacy_Interface)
        ' Detected devices are logged only for mask 0, the value the Auto plans pass; the bit
        ' error field is logged for every mask, whether or not the program passed.
        If (broadcastmask = 0) Then
            numDevices = TestFlash.flGetDetectedDevices
            Me.Log(String.Format("flGetDetectedDevices returned: 0x{0:X4}", numDevices))
        End If

        bitErrors = TestFlash.flGetBitErrorField
        Me.Log(String.Format("flGetBitErrorField returned: 0x{0:X4}", bitErrors))

        result = flashResult

failed:

        Return result
    End Function

    ''' <summary>
    ''' Spawned gang programming at mask 3, positions 0 and 1; unlike TestFlashGangBlock it sets the
    ''' uEnergy flash type here, before loading the file.
    ''' </summary>
    Public Function TestFlashGangSpawn() As Integer
        Dim result As Integer = TP_FAIL

        If Me.RunTest(Me.Open(New TestFlash_Legacy_Interface), 0, "flInit", False) <> TP_PASS Then Return result

        Try
            If chipFamily = ChipFamilies.uEnergy Then
                If Me.RunTest(TestFlash.flSetFlashType(1), 0, "flSetFlashType", False) <> TP_PASS Then GoTo failed
            End If

            If Me.RunTest(TestFlash.flReadProgramFiles(DetermineTestFile(0)), 0, "flReadProgramFiles", False) <> TP_PASS Then GoTo failed
            result = TestFlashGangSpawnMain(3)
        Finally
            TestFlash.flClose()
        End Try

failed:
        Return result
    End Function

    ''' <summary>
    ''' Auto spawn variants pass the flash type 0, 1 or 2, which drives both SetFlashType and the
    ''' file DetermineTestFile returns; only the SPI variant skips the BlueCore check.
    ''' </summary>
    Public Function TestFlashGangSpawnAutoStandard() As Integer
        If (Me.chipFamily <> ChipFamilies.BlueCore) Then
            Me.Log("ERROR: Chip type not supported for this test plan")
            Me.IncrementFailures()
            Return TP_FAIL
        End If

        Return TestFlashGangSpawnAuto(0)
    End Function

    Public Function TestFlashGangSpawnAutoSpiFlash() As Integer
        Return TestFlashGangSpawnAuto(1)
    End Function

    Public Function TestFlashGangSpawnAutoSqifFlash() As Integer
        If (Me.chipFamily <> ChipFamilies.BlueCore) Then
            Me.Log("ERROR: Chip type not supported for this test plan")
            Me.IncrementFailures()
            Return TP_FAIL
        End If

        Return TestFlashGangSpawnAuto(2)
    End Function

    ''' <summary>
    ''' Opens through a legacy wrapper object but loads the file with a direct TestFlash call; both
    ''' reach the same module-level session. Mask 0 is passed to the spawn loop.
    ''' </summary>
    Public Function TestFlashGangSpawnAuto(ByVal type As Byte) As Integer

        Dim result As Integer = TP_FAIL
        Dim tf As TestFlash_Legacy_Interface = New TestFlash_Legacy_Interface

        If Me.RunTest(Me.Open(tf), 0, "flInit", False) <> TP_PASS Then Return result

        Try
            If Me.RunTest(tf.SetFlashType(type), 0, "SetFlashType", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(TestFlash.flReadProgramFiles(DetermineTestFile(type)), 0, "flReadProgramFiles", False) <> TP_PASS Then GoTo failed
            result = TestFlashGangSpawnMain(0)
        Finally
            TestFlash.flClose()
        End Try

failed:
        Return result
    End Function

    ''' <summary>
    ''' Progress is polled only if the spawn call passed; detected devices (mask 0 only) and the bit
    ''' error field are logged either way. flGetLastError is logged but not checked, so the returned
    ''' TP value reflects the spawn call alone.
    ''' </summary>
    Private Function TestFlashGangSpawnMain(ByVal broadcastmask As UInt16) As Integer
        Dim flashResult As Integer
        Dim progress As Integer
        Dim devError As Integer
        Dim numDevices As UInt16
        Dim bitErrors As UInt16

        flashResult = Me.RunTest(TestFlash.flGangProgramSpawn(broadcastmask, 0, 1, 1), 0, "flGangProgramSpawn", False)
        If (flashResult = TP_PASS) Then

            ' Polls every 500 ms with no timeout; the loop ends only when flGetProgress reports
            ' 100 or more.
            Do

                System.Threading.Thread.Sleep(500)

                progress = TestFlash.flGetProgress()
                Me.Log("Progress = " & progress)

            Loop While progress < 100

            Me.Log("Finished Programming Flash")
            LogDownloadTime(New TestFlash_Legacy_Interface)
            devError = TestFlash.flGetLastError
            Me.Log("flGetLastError returned: " & devError)
        End If
        If (broadcastmask = 0) Then
            numDevices = TestFlash.flGetDetectedDevices
            Me.Log(String.Format("flGetDetectedDevices returned: 0x{0:X4}", numDevices))
        End If

        bitErrors = TestFlash.flGetBitErrorField()
        Me.Log(String.Format("flGetBitErrorField returned: 0x{0:X4}", bitErrors))

        Return flashResult
    End Function

    ''' <summary>
    ''' Checks opening by transport string on both APIs: lists the ports, finds the master
    ''' connection's transport in spiTransArray, stops the processor through a flInitTrans session,
    ''' then converts the string with flmConvertSpiPort into a translated transport and device
    ''' number for flmOpenTrans and stops it again.
    ''' </summary>
    Public Function TestFlashSpiDetect() As Integer

        ' Every open call in this file passes this same value 26 as its xtal argument.
        Const BCL_XTAL_SPEED_16MHZ As Integer = 26

        Dim result As Integer = TP_FAIL
        Dim i As Integer
        Dim count As UInt16
        Dim dev As UInt32
        Dim found As Boolean
        Dim ports As System.Text.StringBuilder = Nothing
        Dim deviceTF As TestFlash_Legacy_Interface
        Dim gangTF As TestFlash_Multi_Interface
        Dim transports As System.Text.StringBuilder = Nothing
        Dim translator As System.Text.StringBuilder

        ' get all the available SPI ports
        If Me.RunTest(GetAvailableSpiPorts(ports, transports, count), 0, "flGetAvailableSpiPorts", False) <> TP_PASS Then Return result

        ' try to find the selected one
        i = 0
        found = False
        ' Linear search: i stops at the first match, and if none matches it ends at
        ' spiTransArray.Length, which the check below catches before i is used as an index.
        While (Not found And i < spiTransArray.Length)
            If spiTransArray(i).Equals(Me.GetConn(Test.ConnTarget.MASTER).spiTransOpts) Then
                found = True
            Else
                i = i + 1
            End If
        End While

        If Not found Then
            Me.Log("Error: Could not find selected SPI transport")
            Me.IncrementFailures()
            GoTo failed
        End If

        deviceTF = New TestFlash_Legacy_Interface

        ' open the device in test flash simply to stop XAP.  We have to do this to make the gang programming work
        ' This bug has been raised with BC / UE flash teams.
        ' note that devices conected through the old Cybertooth interface do not support gang programming.
        If Me.RunTest(deviceTF.OpenTrans(spiTransArray(i), BCL_XTAL_SPEED_16MHZ, 1), 0, "flInitTrans", False) <> TP_PASS Then GoTo failed

        Try
            If Me.RunTest(deviceTF.StopProcessor(), 0, "flStopProcessor", False) <> TP_PASS Then GoTo failed
        Finally
            deviceTF.Close()
            Me.ForceLockableChipReset()
        End Try

        ' The translated string gets a capacity equal to the source transport string's length; dev
        ' receives the device number that OpenTrans turns into the wrapper's mask.
        translator = New System.Text.StringBuilder(spiTransArray(i).Length)
        If Me.RunTest(TestFlash.flmConvertSpiPort(spiTransArray(i), translator, dev), 0, "flmConvertSpiPort", False) <> TP_PASS Then GoTo failed

        gangTF = New TestFlash_Multi_Interface
        ' CInt converts dev from UInt32 for OpenTrans, which stores it as the device index and
        ' builds the mask, special-casing 31.
        If Me.RunTest(gangTF.OpenTrans(translator.ToString(), CInt(dev), BCL_XTAL_SPEED_16MHZ), 0, "flmOpenTrans", False) <> TP_PASS Then GoTo failed

        Try
            If Me.RunTest(gangTF.StopProcessor(), 0, "flmStopProcessor", False) <> TP_PASS Then GoTo failed
        Finally
            gangTF.Close()
        End Try

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function
    ''' <summary>
    ''' BlueCore only. Reads the ids twice through each interface: source 0 asks the device and
    ''' source 1 asks the loaded file, matching the multi wrapper's split between
    ''' flmGetDeviceFirmwareIds and flmGetFileFirmwareIds.
    ''' </summary>
    Public Function TestFlashFirmwareIds() As Integer
        Const bcpfl_pagedflash As Byte = 0

        Const maxNameLen As UInt16 = 200

        Dim result As Integer = TP_FAIL
        Dim tf As TestFlash_Interface
        Dim fid, sid As UInt32
        Dim fname, sname As System.Text.StringBuilder

        If (Me.chipFamily <> ChipFamilies.BlueCore) Then
            Me.Log("ERROR: Chip type not supported for this test plan")
            Me.IncrementFailures()
            Return TP_FAIL
        End If

        For Each tf In Interfaces()
            If Me.RunTest(Me.Open(tf), 0, "Init", False) <> TP_PASS Then GoTo failed
            Try
                ' Ids and name buffers start fresh for each interface, so the multi pass does not
                ' begin from the legacy pass's values.
                fid = 0
                sid = 0
                fname = New System.Text.StringBuilder(maxNameLen)
                sname = New System.Text.StringBuilder(maxNameLen)
                If Me.RunTest(tf.GetFirmwareIds(bcpfl_pagedflash, fid, fname, sid, sname, maxNameLen), 0, "GetFirmwareId", False) <> TP_PASS Then GoTo failed
                Me.Log("Firmware ids from device:")
                Me.LogFirmwareIds(fid, fname.ToString(), sid, sname.ToString())

                ' The file is loaded between the two queries so the second one, with source 1, has
                ' a file to read its ids from.
                If Me.RunTest(tf.ReadProgramFiles(Me.GetTestFilePath("bc_cyt.xpv")), 0, "ReadProgramFiles", False) <> TP_PASS Then GoTo failed

                If Me.RunTest(tf.GetFirmwareIds(1, fid, fname, sid, sname, maxNameLen), 0, "GetFirmwareId", False) <> TP_PASS Then GoTo failed

                Me.Log("Firmware ids from file:")
                Me.LogFirmwareIds(fid, fname.ToString(), sid, sname.ToString())

            Finally
                tf.Close()
                Me.ForceLockableChipReset()
            End Try
        Next

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function

    ''' <summary>
    ''' Matching loader and stack id and name are logged once as a single firmware; otherwise both
    ''' are logged. Hex gives digits without a prefix, so an id of 4660 logs as 4660(0x1234).
    ''' </summary>
    Private Sub LogFirmwareIds(ByVal loaderId As UInt32, ByRef loaderName As String, ByVal stackId As UInt32, ByRef stackName As String)
        If loaderId = stackId And loaderName = stackName Then
            Me.Log(vbTab & "Firmware id: " & loaderId & "(0x" & Hex(loaderId) & ")")
            Me.Log(vbTab & "Firmware name: " & loaderName)
        Else
            Me.Log(vbTab & "Loader id: " & loaderId & "(0x" & Hex(loaderId) & ")")
            Me.Log(vbTab & "Loader name: " & loaderName)
            Me.Log(vbTab & "Stack id: " & stackId & "(0x" & Hex(stackId) & ")")
            Me.Log(vbTab & "Stack name: " & stackName)
        End If
    End Sub

    ''' <summary>
    ''' BlueCore only. Opens the persistent store on the master SPI port, saves the current BDADDR
    ''' value, writes four random words with verify, reads them back through the combined I, F and R
    ''' stores and compares, restores the saved value, then exercises clear_ps, read_ps and
    ''' write_ps_verify on other keys. Most PS checks here compare with 1 rather than TF_PASS.
    ''' </summary>
    Public Function TestPS() As Integer
        Dim result As Integer = TP_FAIL
        Dim rdValue(PS_MAX_DATA) As UInt16
        Dim I As Integer
        Dim readLen As System.UInt16
        Dim version As System.UInt32

        Dim strBuf As New System.Text.StringBuilder(32)
        Dim firmwareId As Integer
        ' table has PS_MAX_DATA * 2 + 1 = 33 elements; only table(0) is passed, to
        ' get_firmware_id.
        Dim table(PS_MAX_DATA * 2) As UInt16
        Dim wpKey(PS_MAX_DATA) As UInt16
        Dim rpKey(PS_MAX_DATA) As UInt16

        If (Me.chipFamily <> ChipFamilies.BlueCore) Then
            Me.Log("ERROR: Chip type not supported for this test plan")
            Me.IncrementFailures()
            Return TP_FAIL
        End If

        ' get the test flash version
        version = TestFlash.flGetVersion(strBuf)
        Me.Log("Version = " & strBuf.ToString)

        Me.Log("")

        ' open PS
        If (Me.RunTest(TestFlash.open_ps(Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.MASTER).spiTransOpts), 0), 1, "open_ps", False) <> TP_PASS) Then
            Return TP_FAIL
        End If

        ' The return of get_firmware_id is not checked; firmwareId is only logged.
        TestFlash.get_firmware_id(firmwareId, table(0), version)
        Me.Log("Firmware ID = " & firmwareId)

        ' write and read back the BDADDR and check it is OK
        TestFlash.set_stores(PS_STORES_IFR)
        ' The original BDADDR is read into rpKey through the combined stores so it can be written
        ' back at the end; readLen from this call is overwritten by the later read.
        If (Me.RunTest(TestFlash.read_ps(PSKEY_BDADDR, rpKey(0), PS_MAX_DATA, readLen), 1, "read_ps", False) <> TP_PASS) Then GoTo failed

        TestFlash.set_stores(PS_STORES_I)
        ' Randomize seeds Rnd from the system timer, so each run writes different values; only
        ' indices 0 to 3 are filled, and rdValue is zeroed at those indices before the read-back.
        Randomize()
        For I = 0 To 3
            rdValue(I) = 0
            wpKey(I) = CType(Rnd() * 256.0F, UInt16)

            Me.Log("RndVal(" & I & ") = " & wpKey(I))
        Next

        If (Me.RunTest(TestFlash.write_ps_verify(PSKEY_BDADDR, wpKey(0), 4), 1, "write_ps_verify", False) <> TP_PASS) Then GoTo failed

        TestFlash.set_stores(PS_STORES_IFR)
        ' Reads back through IFR, so the comparison below checks the value the combined stores
        ' return after the I-store write.
        If (Me.RunTest(TestFlash.read_ps(PSKEY_BDADDR, rdValue(0), PS_MAX_DATA, readLen), 1, "read_ps", False) <> TP_PASS) Then GoTo failed
        I = 0
        ' The loop runs at least once and compares readLen words, the length read_ps reported. wpKey
        ' entries past index 3 stay 0.
        Do

            Me.Log("Read value(" & I & ") = " & rdValue(I))

            If (rdValue(I) <> wpKey(I)) Then
                Me.Log("ERROR: Data mismatch")
                Me.IncrementFailures()
                GoTo failed
            End If
            I = I + 1
        Loop While I < readLen

        TestFlash.set_stores(PS_STORES_I)
        If (Me.RunTest(TestFlash.write_ps(PSKEY_BDADDR, rpKey(0), 4), 1, "write_ps", False) <> TP_PASS) Then GoTo failed

        ' After clear_ps, read_ps on the same key is checked against 0 rather than 1, so the read
        ' must not succeed for the plan to continue.
        If (Me.RunTest(TestFlash.clear_ps(PSKEY_USR0), 1, "clear_ps", False) <> TP_PASS) Then GoTo failed

        If (Me.RunTest(TestFlash.read_ps(PSKEY_USR0, rdValue(0), PS_MAX_DATA, readLen), 0, "read_ps", False) <> TP_PASS) Then GoTo failed

        ' A single word 1 is written to PSKEY_AMUX_AIO1; this write_ps_verify is checked against
        ' 0, unlike the BDADDR write checked against 1.
        rdValue(0) = 1
        If (Me.RunTest(TestFlash.write_ps_verify(PSKEY_AMUX_AIO1, rdValue(0), 1), 0, "write_ps_verify", False) <> TP_PASS) Then GoTo failed

        ' On success close_ps runs here and the plan returns before the failed label, so the PS
        ' session is closed once on either path.
        If (Me.RunTest(TestFlash.close_ps(), 1, "close_ps", False) <> TP_PASS) Then Return TP_FAIL

        ' this test plan has passed
        result = TP_PASS

        Return result
failed:
        ' A failed step after open_ps still closes the PS session.
        TestFlash.close_ps()
        Return TP_FAIL
    End Function

    ''' <summary>
    ''' Shared spawn-and-wait for both interfaces: starts ProgramSpawn, polls GetProgress every 500
    ''' ms with no timeout until it reaches 100, then requires GetLastError to be 0, so a spawn that
    ''' finishes with a device error still fails.
    ''' </summary>
    Private Function TestFlashProgramAndWait(ByVal tf As TestFlash_Interface) As Integer
        Dim result As Integer = TP_FAIL
        Dim progress As Integer

        ' start the block program
        If Me.RunTest(tf.ProgramSpawn(), 0, "xxxProgramSpawn", False) <> TP_PASS Then Return result

        Do

            System.Threading.Thread.Sleep(500)

            progress = tf.GetProgress()
            Me.Log("Progress = " & progress)

        Loop While progress < 100

        Me.Log("Finished Programming Flash")

        ' checking the last error shouuld be the last thing in all io calls to flash
        ' see comments attached to definition of flGetLastError in TestFlash.h for reasons why
        If Me.RunTest(tf.GetLastError(), 0, "xxxGetLastError", False) <> TP_PASS Then Return result

        ' this test plan has passed
        Return TP_PASS
    End Function

    ''' <summary>
    ''' uEnergy always gets ue_hci.xuv whatever the type; BlueCore gets bc_cyt.xpv for type 0 and
    ''' two_sectors_random.xuv for types 1 and 2. Any other type on BlueCore returns an empty path.
    ''' </summary>
    Private Function DetermineTestFile(ByVal type As Byte) As String
        Dim testfile As String = ""
        If (Me.chipFamily = ChipFamilies.uEnergy) Then
            testfile = Me.GetTestFilePath("ue_hci.xuv")
        ElseIf (type = 0) Then
            testfile = Me.GetTestFilePath("bc_cyt.xpv")
        ElseIf (type = 1) Or (type = 2) Then
            testfile = Me.GetTestFilePath("two_sectors_random.xuv")
        End If

        Return testfile

    End Function

    Public Function TestFlashVerifyStandard() As Integer
        If (Me.chipFamily <> ChipFamilies.BlueCore) Then
            Me.Log("ERROR: Chip type not supported for this test plan")
            Me.IncrementFailures()
            Return TP_FAIL
        End If

        Return TestFlashVerify(0)
    End Function

    Public Function TestFlashVerifySpiFlash() As Integer
        Return TestFlashVerify(1)
    End Function

    Public Function TestFlashVerifySqifFlash() As Integer
        If (Me.chipFamily <> ChipFamilies.BlueCore) Then
            Me.Log("ERROR: Chip type not supported for this test plan")
            Me.IncrementFailures()
            Return TP_FAIL
        End If

        Return TestFlashVerify(2)
    End Function

    ''' <summary>
    ''' Runs erase, load, verify, program, verify on a legacy then a multi wrapper, declared as
    ''' concrete types because Verify is not part of TestFlash_Interface. On erased flash the first
    ''' verify must report a mismatch, and after programming the second must pass.
    ''' </summary>
    Private Function TestFlashVerify(ByVal type As Byte) As Integer
        Dim result As Integer = TP_FAIL
        Dim tf As TestFlash_Legacy_Interface
        Dim gtf As TestFlash_Multi_Interface

        tf = New TestFlash_Legacy_Interface()
        If Me.RunTest(Me.Open(tf), 0, "flInit", False) <> TP_PASS Then Return result

        Try
            If Me.RunTest(tf.SetFlashType(type), 0, "SetFlashType", False) <> TP_PASS Then GoTo failed

            If Me.RunTest(tf.FlashErase(), 0, "flErase", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(tf.ReadProgramFiles(DetermineTestFile(type)), 0, "flReadProgramFiles", False) <> TP_PASS Then GoTo failed
            ' The legacy flVerify result itself must equal FLASH_ERROR_VERIFY_FAILED (2) on the
            ' freshly erased flash.
            If Me.RunTest(tf.Verify(), FLASH_ERROR_VERIFY_FAILED, "flVerify", False) <> TP_PASS Then GoTo failed
            If TestFlashProgramAndWait(tf) <> TP_PASS Then GoTo failed
            If Me.RunTest(tf.Verify(), 0, "flVerify", False) <> TP_PASS Then GoTo failed

        Finally
            ' Here the reset prompt comes before Close, the reverse of the order in the other
            ' plans' Finally blocks.
            Me.ForceLockableChipReset()
            tf.Close()
        End Try

        gtf = New TestFlash_Multi_Interface
        ' The multi pass starts only after the legacy session is closed; an open failure here
        ' jumps outside any Try because nothing is open.
        If Me.RunTest(Me.Open(gtf), 0, "flmInit", False) <> TP_PASS Then GoTo failed

        Try
            If Me.RunTest(gtf.SetFlashType(type), 0, "SetFlashType", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(gtf.FlashErase(), 0, "flmErase", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(gtf.ReadProgramFiles(DetermineTestFile(type)), 0, "flmReadProgramFiles", False) <> TP_PASS Then GoTo failed
            ' The multi API must report the failed verify as TF_DEVICE_FAIL (-2) and leave
            ' FLASH_ERROR_VERIFY_FAILED as the device error, which this wrapper's GetLastError
            ' reads through flmGetDeviceError.
            If Me.RunTest(gtf.Verify(), TF_DEVICE_FAIL, "flmVerify", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(gtf.GetLastError(), FLASH_ERROR_VERIFY_FAILED, "flmGetDeviceError", False) <> TP_PASS Then GoTo failed
            If TestFlashProgramAndWait(gtf) <> TP_PASS Then GoTo failed
            If Me.RunTest(gtf.Verify(), 0, "flmVerify", False) <> TP_PASS Then GoTo failed
        Finally
            gtf.Close()
        End Try

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function

    Public Function TestFlashInfoStandard() As Integer
        If (Me.chipFamily <> ChipFamilies.BlueCore) Then
            Me.Log("ERROR: Chip type not supported for this test plan")
            Me.IncrementFailures()
            Return TP_FAIL
        End If

        Return TestFlashInfo(0)
    End Function

    Public Function TestFlashInfoSpiFlash() As Integer
        Return TestFlashInfo(1)
    End Function

    Public Function TestFlashInfoSqifFlash() As Integer
        If (Me.chipFamily <> ChipFamilies.BlueCore) Then
            Me.Log("ERROR: Chip type not supported for this test plan")
            Me.IncrementFailures()
            Return TP_FAIL
        End If

        Return TestFlashInfo(2)
    End Function

    ''' <summary>
    ''' Opens each interface, selects the flash type and logs the sector count, size in Mbits and
    ''' both ids as eight hex digits, so a manufacturer id of 239 logs as 0x000000EF. Failure
    ''' branches close explicitly because there is no Try.
    ''' </summary>
    Private Function TestFlashInfo(ByVal type As Byte) As Integer
        Dim result As Integer = TP_FAIL
        Dim sectors As UInt16
        Dim tf As TestFlash_Interface
        Dim size As UInt16
        Dim devID As UInt32
        Dim manID As UInt32

        For Each tf In Interfaces()
            If Me.RunTest(Me.Open(tf), 0, "Init", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(tf.SetFlashType(type), 0, "SetFlashType", False) <> TP_PASS Then
                tf.Close()
                GoTo failed
            End If

            If Me.RunTest(tf.GetFlashInfo(sectors, size, manID, devID), 0, "GetFlashInfo", False) <> TP_PASS Then
                tf.Close()
                GoTo failed
            End If

            Me.Log("Flash sectors = " & sectors.ToString())
            Me.Log("Flash size = " & size.ToString() & " Mbits")
            Me.Log(String.Format("Flash manufacturer ID = 0x{0:X8}", manID))
            Me.Log(String.Format("Flash device ID = 0x{0:X8}", devID))
            tf.Close()
            Me.ForceLockableChipReset()
        Next

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function

    ''' <summary>
    ''' Programs master and slave at once through the flm* API; both connections must be USB-SPI.
    ''' Each wrapper's Open records its port as device index and mask, while the flash-type, erase,
    ''' spawn and restart calls use Transports.ChipEnable.SPI_ALL as the mask so one call covers
    ''' both.
    ''' </summary>
    Public Function TestFlashDualDevice() As Integer
        Dim tf1 As New TestFlash_Multi_Interface
        Dim tf2 As New TestFlash_Multi_Interface

        If (Me.GetConn(Test.ConnTarget.MASTER).SpiType <> Transports.SpiTypes.USB_SPI) OrElse _
           (Me.GetConn(Test.ConnTarget.SLAVE).SpiType <> Transports.SpiTypes.USB_SPI) Then
            Me.Log("ERROR: Master and Slave SPI types must both be USB")
            Me.IncrementFailures()
            Return TP_FAIL
        End If

        Dim result As Integer = TP_FAIL

        ' The file is loaded before either device is opened; flmReadProgramFiles takes no mask,
        ' and the later spawn addresses both devices through SPI_ALL.
        If Me.RunTest(tf1.ReadProgramFiles(DetermineTestFile(0)), 0, "ReadProgramFiles", False) <> TP_PASS Then GoTo failed
        If Me.RunTest(tf1.Open(Transports.ChipEnable.SPI_CE1, Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.MASTER).spiTransOpts)), 0, "Master flmInit", False) <> TP_PASS Then GoTo failed
        ' The nested Try blocks close the slave before the master, and each device is closed only
        ' if its own open passed.
        Try
            If Me.RunTest(tf2.Open(Transports.ChipEnable.SPI_CE1, Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.SLAVE).spiTransOpts)), 0, "Slave flmInit", False) <> TP_PASS Then GoTo failed
            Try
                If chipFamily = ChipFamilies.uEnergy Then
                    If Me.RunTest(TestFlash.flmSetFlashType(Transports.ChipEnable.SPI_ALL, 1), 0, "flmSetFlashType", False) <> TP_PASS Then GoTo failed
                End If
                If Me.RunTest(TestFlash.flmEraseBlock(Transports.ChipEnable.SPI_ALL), 0, "flmEraseBlock", False) <> TP_PASS Then GoTo failed
                If Me.RunTest(TestFlash.flmProgramSpawn(Transports.ChipEnable.SPI_ALL, 0, 0, 0), 0, "flmProgramSpawn", False) <> TP_PASS Then GoTo failed
                Dim progress1 As Integer
                Dim progress2 As Integer

                ' Polls both devices every 500 ms; Or keeps looping while either is still below
                ' 100, so both must finish.
                Do
                    System.Threading.Thread.Sleep(500)
                    progress1 = tf1.GetProgress()
                    progress2 = tf2.GetProgress()
                    Me.Log("Master Progress = " & progress1)
                    Me.Log("Slave Progress = " & progress2)
                Loop While progress1 < 100 Or progress2 < 100

                Me.Log("Finished Programming Flash")

                ' checking the last error shouuld be the last thing in all io calls to flash
                ' see comments attached to definition of flGetLastError in TestFlash.h for reasons why
                If Me.RunTest(tf1.GetLastError, 0, "Master flmGetDeviceError", False) <> TP_PASS Then GoTo failed
                If Me.RunTest(tf2.GetLastError, 0, "Slave flmGetDeviceError", False) <> TP_PASS Then GoTo failed

                LogDownloadTime(tf1)
                LogDownloadTime(tf2)

                ' One restart call with SPI_ALL covers both devices; it comes only after both
                ' error checks passed.
                If Me.RunTest(TestFlash.flmResetAndStart(Transports.ChipEnable.SPI_ALL), 0, "Master flmResetAndStart", False) <> TP_PASS Then GoTo failed

            Finally
                tf2.Close()
            End Try

        Finally
            tf1.Close()
        End Try


        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function

    ''' <summary>
    ''' Masks select device indices by bit: 65535 sets bits 0 to 15 for sixteen devices, 15 sets
    ''' bits 0 to 3 for four, and 1 selects device 0 alone. The Flash variants open each index as
    ''' its own wrapper, while the GangProgram variants hand the same mask to one gang call.
    ''' </summary>
    Public Function Flash16Devices() As Integer
        Return FlashDevices(65535)
    End Function

    Public Function GangProgram16Devices() As Integer
        Return GangProgramDevices(65535)
    End Function

    Public Function FlashOneDevice() As Integer
        Return FlashDevices(1)
    End Function

    Public Function GangProgramOneDevice() As Integer
        Return GangProgramDevices(1)
    End Function

    Public Function Flash4Devices() As Integer
        Return FlashDevices(15)
    End Function

    Public Function GangProgram4Devices() As Integer
        Return GangProgramDevices(15)
    End Function

    ''' <summary>
    ''' Mask 3 selects positions 0 and 1, and type 2 is used for the flash type and, through
    ''' DetermineTestFile, selects two_sectors_random.xuv on BlueCore.
    ''' </summary>
    Private Function GangProgram2DevicesSqif() As Integer
        Return GangProgramDevices(3, 2)
    End Function

    ''' <summary>
    ''' Opens one multi wrapper per set bit, with the bit number as device index, then sets the
    ''' uEnergy flash type, loads the paged-flash file and programs all of them with one
    ''' flmProgramBlock call on the whole mask. tf has 32 slots, indices 0 to 31, one per mask bit.
    ''' </summary>
    Private Function FlashDevices(ByVal mask As UInt32) As Integer
        Dim devNum, I As Integer
        Const pagedFlash As Byte = 0
        Dim tf(31) As TestFlash_Multi_Interface
        Dim result As Integer = TP_FAIL

        ' open device
        For devNum = 0 To UBound(tf)

            ' 1 << devNum is the bit for this index, so with mask 15 only devNum 0 to 3 pass the
            ' test and get a wrapper.
            If ((1 << devNum) And mask) <> 0 Then
                tf(devNum) = New TestFlash_Multi_Interface

                ' On an open failure the wrappers at lower indices are closed here before
                ' returning, since the Finally below has not been entered yet.
                If (Me.RunTest(tf(devNum).Open(Transports.ChipEnable.SPI_CE1, devNum), 0, "flmOpen " & Format(devNum, ""), False) <> TP_PASS) Then
                    For I = 0 To (devNum - 1)
                        tf(I).Close()
                    Next
                    Return result
                End If
            End If
        Next

        ' A Return inside this Try still runs the Finally, so every opened wrapper is closed on
        ' each failure after the opens.
        Try
            If chipFamily = ChipFamilies.uEnergy Then
                If (Me.RunTest(TestFlash.flmSetFlashType(mask, 1), 0, "flmSetFlashType", False) <> TP_PASS) Then Return result
            End If
            ' load file
            If (Me.RunTest(TestFlash.flmReadProgramFiles(Me.DetermineTestFile(pagedFlash)), 0, "flmReadProgramFiles", False) <> TP_PASS) Then Return result

            ' program block
            If (Me.RunTest(TestFlash.flmProgramBlock(mask, 0, 0, 0), 0, "flmProgramBlock " & Format(mask, ""), False) <> TP_PASS) Then Return result

            ' Log time
            For I = 0 To UBound(tf)
                If ((1 << I) And mask) <> 0 Then
                    LogDownloadTime(tf(I))
                End If
            Next

        Finally
            ' close the block
            For I = 0 To UBound(tf)
                If ((1 << I) And mask) <> 0 Then
                    tf(I).Close()
                End If
            Next
        End Try

        ' this test plan has passed
        result = TP_PASS
        Return result

    End Function

    ''' <summary>
    ''' tflType 0 leaves the flash type alone on BlueCore and sets type 1 on uEnergy; any other
    ''' value is applied on both families. The same value picks the file through DetermineTestFile.
    ''' The failed label falls through to flClose, so the legacy session is closed on success and on
    ''' every failure after the open.
    ''' </summary>
    Private Function GangProgramDevices(ByVal mask As UInt16, ByRef tflType As Byte) As Integer
        Dim result As Integer = TP_FAIL
        Dim bitErrors As UInt16
        Dim devType As Byte

        If (tflType = 0) Then
            devType = 0
        Else
            devType = tflType
        End If

        If Me.RunTest(Me.Open(New TestFlash_Legacy_Interface), 0, "flInit", False) <> TP_PASS Then Return result
        If tflType <> 0 Then
            If Me.RunTest(TestFlash.flSetFlashType(devType), 0, "flSetFlashType", False) <> TP_PASS Then GoTo failed
        End If

        If (tflType = 0 And chipFamily = ChipFamilies.uEnergy) Then
            If (Me.RunTest(TestFlash.flSetFlashType(1), 0, "flSetFlashType", False) <> TP_PASS) Then GoTo failed
        End If
        ' load file
        If Me.RunTest(TestFlash.flReadProgramFiles(DetermineTestFile(tflType)), 0, "flReadProgramFiles", False) <> TP_PASS Then GoTo failed

        ' On a failed gang program the bit error field is logged before jumping out; success logs
        ' the download time instead.
        If Me.RunTest(TestFlash.flGangProgramBlock(mask, 0, 0, 1), 0, "flGangProgramBlock " & Format(mask, ""), False) <> TP_PASS Then
            bitErrors = TestFlash.flGetBitErrorField
            Me.Log(String.Format("flGetBitErrorField returned: 0x{0:X4}", bitErrors))
            GoTo failed
        End If

        LogDownloadTime(New TestFlash_Legacy_Interface)

        ' this test plan has passed
        result = TP_PASS
failed:
        TestFlash.flClose()

        Return result

    End Function

    ''' <summary>
    ''' Mask-only form used by the one-, four- and sixteen-device plans: tflType 0.
    ''' </summary>
    Private Function GangProgramDevices(ByVal mask As UInt16) As Integer
        Return GangProgramDevices(mask, 0)
    End Function

    ''' <summary>
    ''' Opens device index 30, which must fail with TF_DEVICE_FAIL; if it opened anyway it is closed
    ''' before returning. Bit 30 of the bit error field, 1 &lt;&lt; 30 = &amp;H40000000, the same
    ''' bit DoFlmOpen uses as the mask for index 30, must then be set, and the device error must be
    ''' &amp;H1001, which T1_10_D expects as 4097 for its failed open.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_10_A() As Integer
        Dim result As Integer = TP_FAIL
        Dim retVal As Integer
        Dim gangTF As TestFlash_Multi_Interface

        Me.Log("TestFlashUnitTest_T1_10_A")

        gangTF = New TestFlash_Multi_Interface
        retVal = gangTF.Open(Transports.ChipEnable.SPI_CE1, 30)
        If Me.RunTest(retVal, TF_DEVICE_FAIL, "flmOpen", False) <> TP_PASS Then
            If retVal = TF_PASS Then
                gangTF.Close()
            End If
            Return result
        End If
        If Me.RunTest(TestFlash.flmGetBitErrorField And &H40000000, &H40000000, "flmGetBitErrorField", False) <> TP_PASS Then GoTo failed
        If Me.RunTest(gangTF.GetLastError, &H1001, "flmGetDeviceError", False) <> TP_PASS Then GoTo failed

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result

    End Function

    ''' <summary>
    ''' Opens indices 0 to 13 and keeps them open, then opens and closes 14 and 15 twice on top of
    ''' them, so the second round reopens indices that were just closed.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_10_BC() As Integer

        Dim result As Integer = TP_FAIL
        Dim x As Integer = 0
        Dim i As Integer
        Dim gtf(13) As TestFlash_Multi_Interface
        Dim prioritytf As TestFlash_Multi_Interface
        Dim slavetf As TestFlash_Multi_Interface
        Me.Log("TestFlashUnitTest_T1_10_BC")
        prioritytf = New TestFlash_Multi_Interface
        slavetf = New TestFlash_Multi_Interface

        ' If any open fails, the indices already opened are closed here, since the Finally has not
        ' been entered yet.
        For i = 0 To UBound(gtf)
            gtf(i) = New TestFlash_Multi_Interface
            If Not (Me.RunTest(gtf(i).Open(Transports.ChipEnable.SPI_CE1, i), 0, "flmOpen " & Format(i, ""), False) = TP_PASS) Then
                For x = 0 To i - 1
                    gtf(x).Close()
                Next
                Return result
            End If
        Next
        ' A Return inside the nested Try still runs both Finally blocks, so index 14 and indices 0
        ' to 13 are closed on the way out.
        Try
            If Me.RunTest(prioritytf.Open(Transports.ChipEnable.SPI_CE1, 14), 0, "flmOpen 14", False) <> TP_PASS Then Return result
            Try
                If Me.RunTest(slavetf.Open(Transports.ChipEnable.SPI_CE1, 15), 0, "flmOpen 15", False) <> TP_PASS Then Return result
                slavetf.Close()
            Finally
                prioritytf.Close()
            End Try
            If Me.RunTest(prioritytf.Open(Transports.ChipEnable.SPI_CE1, 14), 0, "flmOpen 14 2", False) <> TP_PASS Then Return result
            Try
                If Me.RunTest(slavetf.Open(Transports.ChipEnable.SPI_CE1, 15), 0, "flmOpen 15 2", False) <> TP_PASS Then Return result
                slavetf.Close()
            Finally
                ' the priority module closes down the  module
                prioritytf.Close()
            End Try
        Finally
            For i = 0 To UBound(gtf)
                gtf(i).Close()
            Next
        End Try
        result = TP_PASS
        Return result

    End Function

    ''' <summary>
    ''' Fills indices 0 to 15, then expects index 16 to fail with TF_DEVICE_FAIL and device error
    ''' 4097; after closing all sixteen it reopens 0 to 15, so the failed attempt must have left
    ''' every slot free, and closes them again.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_10_D() As Integer
        Dim rv As Integer
        Dim i As Integer
        Dim gtf(15) As TestFlash_Multi_Interface
        Dim slavetf As TestFlash_Multi_Interface
        Dim result As Integer = TP_FAIL
        Me.Log("TestFlashUnitTest_T1_10_D")
        slavetf = New TestFlash_Multi_Interface

        For i = 0 To UBound(gtf)
            gtf(i) = New TestFlash_Multi_Interface
        Next
        For i = 0 To UBound(gtf)
            If Not (Me.RunTest(gtf(i).Open(Transports.ChipEnable.SPI_CE1, i), 0, "flmOpen " & Format(i, ""), False) = TP_PASS) Then
                For rv = 0 To i - 1
                    gtf(rv).Close()
                Next
                Return result
            End If
        Next

        ' now  open a 17th SPI (which should fail because we have already asssigned SPIs 0 to 15)
        Try
            If Me.RunTest(slavetf.Open(Transports.ChipEnable.SPI_CE1, 16), TF_DEVICE_FAIL, "flmOpen last", False) <> TP_PASS Then Return result
            If Me.RunTest(slavetf.GetLastError, 4097, "flmGetDeviceError", False) <> TP_PASS Then Return result
        Finally
            For i = 0 To UBound(gtf)
                gtf(i).Close()
            Next
        End Try
        For i = 0 To UBound(gtf)
            If Me.RunTest(gtf(i).Open(Transports.ChipEnable.SPI_CE1, i), 0, "flmOpen " & Format(i, "") & " 2", False) <> TP_PASS Then
                For rv = 0 To i - 1
                    gtf(rv).Close()
                Next
                Return result
            End If
        Next
        For i = 0 To UBound(gtf)
            gtf(i).Close()
        Next
        result = TP_PASS
        Return result

    End Function

    ''' <summary>
    ''' Opens index 31, the highest mask bit, which DoFlmOpen maps to mask &amp;H80000000, and
    ''' closes it again.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_10_E() As Integer
        Dim result As Integer = TP_FAIL
        Dim gtf As TestFlash_Multi_Interface = New TestFlash_Multi_Interface

        If Me.RunTest(gtf.Open(Transports.ChipEnable.SPI_CE1, 31), 0, "flmOpen 31", False) <> TP_PASS Then Return result

        gtf.Close()

        ' this test plan has passed
        result = TP_PASS

        Return result
    End Function

    ''' <summary>
    ''' Only part A runs here; parts BC, D and E run through TestFlashUnitTest_T1_10_Special
    ''' instead.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_10() As Integer
        Dim result As Integer = TP_FAIL

        If (Me.TestFlashUnitTest_T1_10_A() <> TP_PASS) Then Return result

        ' this test plan has passed
        result = TP_PASS
        Return result
    End Function

    ''' <summary>
    ''' Runs BC, D and E in order and skips the rest after the first failure; the reminder is logged
    ''' whatever the result.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_10_Special() As Integer
        Dim result As Integer

        result = TestFlashUnitTest_T1_10_BC()
        If (result = TP_PASS) Then
            result = TestFlashUnitTest_T1_10_D()
        End If
        If (result = TP_PASS) Then
            result = TestFlashUnitTest_T1_10_E()
        End If

        Me.Log("IMPORTANT: babelmap.txt used for this test should now be renamed or deleted to avoid problems with " & _
               "other tests or subsequent use of applications using SPI transports.")
        Return result
    End Function


    ''' <summary>
    ''' Two threads open and close the master and slave devices in a loop for 10 seconds each
    ''' without programming; each thread's result must be TF_PASS, which needs at least one open and
    ''' no failure.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_20() As Integer
        Dim result As Integer
        result = TP_FAIL

        Me.Log("TestFlashUnitTest_T1_20")
        Dim tft1, tft2 As TestFlashUnitTest_T1_20and70_thread
        Dim ts1, ts2 As System.Threading.ThreadStart
        Dim t1, t2 As System.Threading.Thread

        tft1 = New TestFlashUnitTest_T1_20and70_thread
        tft2 = New TestFlashUnitTest_T1_20and70_thread

        ts1 = New System.Threading.ThreadStart(AddressOf tft1.ThreadProc)
        ts2 = New System.Threading.ThreadStart(AddressOf tft2.ThreadProc)

        t1 = New System.Threading.Thread(ts1)
        t2 = New System.Threading.Thread(ts2)

        tft1.device = Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.MASTER).spiTransOpts)
        tft2.device = Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.SLAVE).spiTransOpts)
        tft1.result = TF_FAIL
        tft2.result = TF_FAIL
        tft1.duration = 10
        tft2.duration = 10
        tft1.program = False
        tft2.program = False

        ' Both loops run at the same time on different devices; the Joins make sure both have
        ' ended before their result fields are read.
        t1.Start()
        t2.Start()
        t1.Join()
        t2.Join()

        If Me.RunTest(tft1.result, TF_PASS, "Thread 1 result", False) <> TP_PASS Then Return result
        If Me.RunTest(tft2.result, TF_PASS, "Thread 2 result", False) <> TP_PASS Then GoTo failed

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function

    ''' <summary>
    ''' Starts a blocking ProgramBlock on a worker thread, checks after 100 ms that it has not
    ''' returned, closes the device from the main thread, and after another 100 ms expects the
    ''' worker to have finished with TF_PASS. tft.tf is closed once more in the outer Finally after
    ''' the Join.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_30_A() As Integer
        Dim result As Integer = TP_FAIL

        Me.Log("TestFlashUnitTest_T1_30_A")
        Dim tft As New TestFlashUnitTest_T1_30_A_thread

        Dim ts1 As System.Threading.ThreadStart
        Dim t1 As System.Threading.Thread

        ' The file is loaded before Open; flmReadProgramFiles takes no mask.
        If Me.RunTest(tft.tf.ReadProgramFiles(DetermineTestFile(0)), 0, "flmReadProgramFiles", False) <> TP_PASS Then
            Return result
        End If
        If Me.RunTest(tft.tf.Open(Transports.ChipEnable.SPI_CE1, Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.MASTER).spiTransOpts)), 0, "flmOpen", False) <> TP_PASS Then GoTo failed
        Try
            If chipFamily = ChipFamilies.uEnergy Then
                If Me.RunTest(tft.tf.SetFlashType(1), 0, "SetFlashType", False) <> TP_PASS Then GoTo failed
            End If
            If Me.RunTest(tft.tf.FlashErase(), 0, "flmEraseBlock", False) <> TP_PASS Then GoTo failed

            ts1 = New System.Threading.ThreadStart(AddressOf tft.ThreadFunc)
            t1 = New System.Threading.Thread(ts1)
            t1.Start()
            Try
                System.Threading.Thread.Sleep(100)
                ' Both completion checks depend on timing: the program must take longer than the
                ' first 100 ms and the worker must finish within 100 ms of the close.
                If Me.RunTest(tft.complete, TF_FAIL, "Thread not complete before close", False) <> TP_PASS Then GoTo failed
                tft.tf.Close()
                System.Threading.Thread.Sleep(100)
                If Me.RunTest(tft.complete, TF_PASS, "Thread complete after close", False) <> TP_PASS Then GoTo failed
                If Me.RunTest(tft.result, TF_PASS, "Thread result", False) <> TP_PASS Then GoTo failed
            Finally
                t1.Join()
            End Try
        Finally
            tft.tf.Close()
        End Try

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function

    ''' <summary>
    ''' Spawns a program, checks after 100 ms that progress has not reached 100, and closes the
    ''' device mid-program. After that, erase on the closed wrapper and verify after reopening must
    ''' both fail, following the cut-short program.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_30_B() As Integer
        Dim result As Integer = TP_FAIL
        Dim gtf As TestFlash_Multi_Interface

        Me.Log("TestFlashUnitTest_T1_30_B")
        gtf = New TestFlash_Multi_Interface

        If Not (Me.RunTest(gtf.Open(Transports.ChipEnable.SPI_CE1, Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.MASTER).spiTransOpts)), 0, "flmOpen", False) = TP_PASS) Then Return result
        Try
            If chipFamily = ChipFamilies.uEnergy Then
                If Me.RunTest(gtf.SetFlashType(1), 0, "SetFlashType", False) <> TP_PASS Then GoTo failed
            End If

            If Me.RunTest(gtf.ReadProgramFiles(DetermineTestFile(0)), 0, "flmReadProgramFiles", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(gtf.FlashErase(), 0, "flmEraseBlock", False) <> TP_PASS Then GoTo failed

            If Me.RunTest(gtf.ProgramSpawn, 0, "flmProgramSpawn", False) <> TP_PASS Then GoTo failed
            System.Threading.Thread.Sleep(100)

            If gtf.GetProgress = 100 Then GoTo failed

        Finally
            gtf.Close()
        End Try

        ' The wrapper is closed now, so this erase must fail with TF_FAIL and leave 4099 in
        ' flmGetLastError, the value T1_60 expects for a program before any open.
        If Me.RunTest(gtf.FlashErase(), TF_FAIL, "flmVerifyBlock", False) <> TP_PASS Then GoTo failed
        If Me.RunTest(TestFlash.flmGetLastError, 4099, "flmGetLastError", False) <> TP_PASS Then GoTo failed

        If Me.RunTest(gtf.Open(Transports.ChipEnable.SPI_CE1, Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.MASTER).spiTransOpts)), 0, "flmOpen", False) <> TP_PASS Then GoTo failed
        Try
            If chipFamily = ChipFamilies.uEnergy Then
                If Me.RunTest(gtf.SetFlashType(1), 0, "SetFlashType", False) <> TP_PASS Then GoTo failed
            End If

            If Me.RunTest(gtf.Verify(), TF_DEVICE_FAIL, "flmVerifyBlock", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(gtf.GetLastError, FLASH_ERROR_VERIFY_FAILED, "flmGetDeviceError", False) <> TP_PASS Then GoTo failed

        Finally
            gtf.Close()
        End Try

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function

    ''' <summary>
    ''' Erases the master while the slave is also open, closes the slave, then erases the master
    ''' again, so erase is checked with two devices open and with one.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_30_C() As Integer
        Dim result As Integer = TP_FAIL
        Dim gtf(1) As TestFlash_Multi_Interface
        Dim i As Integer

        Me.Log("TestFlashUnitTest_T1_30_C")

        For i = 0 To UBound(gtf)
            gtf(i) = New TestFlash_Multi_Interface
        Next

        If Me.RunTest(gtf(0).Open(Transports.ChipEnable.SPI_CE1, Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.MASTER).spiTransOpts)), 0, "flmOpen 1", False) <> TP_PASS Then Return result

        Try
            If Me.RunTest(gtf(1).Open(Transports.ChipEnable.SPI_CE1, Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.SLAVE).spiTransOpts)), 0, "flmOpen 2", False) <> TP_PASS Then GoTo failed

            Try
                If chipFamily = ChipFamilies.uEnergy Then
                    If Me.RunTest(gtf(0).SetFlashType(1), 0, "SetFlashType", False) <> TP_PASS Then GoTo failed
                End If
                If Me.RunTest(gtf(0).FlashErase(), 0, "flmEraseBlock", False) <> TP_PASS Then GoTo failed

            Finally
                gtf(1).Close()
            End Try

            If Me.RunTest(gtf(0).FlashErase(), 0, "flmEraseBlock", False) <> TP_PASS Then GoTo failed

        Finally
            gtf(0).Close()
        End Try

        ' this test plan has passed
        result = TP_PASS
failed:
        Return result
    End Function

    Public Function TestFlashUnitTest_T1_30() As Integer
        Dim result As Integer = TP_FAIL

        If Me.TestFlashUnitTest_T1_30_A() <> TP_PASS Then Return result
        If Me.TestFlashUnitTest_T1_30_B() <> TP_PASS Then GoTo failed
        If Me.TestFlashUnitTest_T1_30_C() <> TP_PASS Then GoTo failed

        ' this test plan has passed
        result = TP_PASS
failed:
        Return result
    End Function

    ''' <summary>
    ''' In order: a program on mask 1 before any open must fail; a worker's blocking program
    ''' overlaps a main-thread blocking program on the same device; a blocking program during a
    ''' spawn must be refused; and a gang program on all devices must fail on one device once the
    ''' user pulls the slave's power.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_60() As Integer
        Dim result As Integer = TP_FAIL

        Me.Log("TestFlashUnitTest_T1_60")

        Dim ts1 As System.Threading.ThreadStart
        Dim t1 As System.Threading.Thread
        Dim tft As TestFlashUnitTest_T1_60_B_thread
        Dim tf1 As New TestFlash_Multi_Interface

        ' No device is open yet; 4099 is the same last error T1_30_B expects from an erase after
        ' close.
        If Me.RunTest(TestFlash.flmProgramBlock(1, 0, 0, 0), TF_FAIL, "flmProgramBlock", False) <> TP_PASS Then Return result

        If Me.RunTest(TestFlash.flmGetLastError, 4099, "flmGetLastError", False) <> TP_PASS Then Return result

        If Me.RunTest(tf1.Open(Transports.ChipEnable.SPI_CE1, Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.MASTER).spiTransOpts)), 0, "flmOpen", False) <> TP_PASS Then Return result
        Try
            If chipFamily = ChipFamilies.uEnergy Then
                If Me.RunTest(tf1.SetFlashType(1), 0, "SetFlashType", False) <> TP_PASS Then GoTo failed
            End If

            If Me.RunTest(tf1.FlashErase(), 0, "flmEraseBlock", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(tf1.ReadProgramFiles(DetermineTestFile(0)), 0, "flmReadProgramFiles", False) <> TP_PASS Then GoTo failed

            tft = New TestFlashUnitTest_T1_60_B_thread
            tft.tf = tf1
            ts1 = New System.Threading.ThreadStart(AddressOf tft.ThreadFunc)
            t1 = New System.Threading.Thread(ts1)
            t1.Start()
            Try

                System.Threading.Thread.Sleep(100)

                ' TF_FAIL is the worker's initial complete value, so its ProgramBlock must
                ' still be running.
                If Me.RunTest(tft.complete, TF_FAIL, "Background thread not complete", False) <> TP_PASS Then GoTo failed

                ' The check right after expects the worker's call to be complete once this one
                ' returns, so the plan passes only if the two blocking calls on one device do not
                ' run side by side.
                If Me.RunTest(tf1.ProgramBlock(), 0, "flmProgramBlock", False) <> TP_PASS Then GoTo failed

                If Me.RunTest(tft.complete, TF_PASS, "Background thread complete", False) <> TP_PASS Then GoTo failed
                If Me.RunTest(tft.result, TF_PASS, "Background thread result", False) <> TP_PASS Then GoTo failed

            Finally
                t1.Join()
            End Try

            If Me.RunTest(tf1.FlashErase(), 0, "flmEraseBlock", False) <> TP_PASS Then GoTo failed

            ' ProgramSpawn returns while programming continues, so the next blocking call meets a
            ' running program.
            If Me.RunTest(tf1.ProgramSpawn(), 0, "flmProgramSpawn", False) <> TP_PASS Then GoTo failed
            Try

                ' A blocking program during the spawn must be refused with TF_FAIL and last error
                ' 4100; the Finally waits for the spawn to reach 100 whatever the checks found.
                If Me.RunTest(tf1.ProgramBlock(), TF_FAIL, "flmProgramBlock", False) <> TP_PASS Then GoTo failed
                If Me.RunTest(TestFlash.flmGetLastError, 4100, "flmGetLastError", False) <> TP_PASS Then GoTo failed
            Finally
                Do While tf1.GetProgress < 100
                    System.Threading.Thread.Sleep(100)
                Loop
            End Try

            ' Bit 0 of the error field is device 0's bit, matching its mask; it must be clear
            ' after the spawn.
            If Me.RunTest(CInt(tf1.GetBitErrorField() And 1), 0, "flmGetBitErrorField", False) <> TP_PASS Then GoTo failed

        Finally
            tf1.Close()
        End Try

        ' quick gang test
        If Me.RunTest(TestFlash.flmOpen(Transports.ChipEnable.SPI_ALL, 26, 2), 0, "flmOpen", False) <> TP_PASS Then Return result

        ' The preceding flmOpen passes SPI_ALL as the mask with 26 and 2, the transport value Open
        ' picks for non-LPT connections.
        Try
            If chipFamily = ChipFamilies.uEnergy Then
                If Me.RunTest(TestFlash.flmSetFlashType(Transports.ChipEnable.SPI_ALL, 1), 0, "flmSetFlashType", False) <> TP_PASS Then GoTo failed
            End If

            If Me.RunTest(TestFlash.flmReadProgramFiles(DetermineTestFile(0)), 0, "flmReadProgramFiles", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(TestFlash.flmProgramBlock(Transports.ChipEnable.SPI_ALL, 0, 0, 0), 0, "flmProgramBlock", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(TestFlash.flmEraseBlock(Transports.ChipEnable.SPI_ALL), 0, "flmEraseBlock", False) <> TP_PASS Then GoTo failed


            ' MsgBox blocks until the user confirms, so the next gang program runs with the slave
            ' unpowered; the Finally asks to restore power even when the check jumps out.
            MsgBox("Unplug the power on the Slave device.")
            Try
                If Me.RunTest(TestFlash.flmProgramBlock(Transports.ChipEnable.SPI_ALL, 0, 0, 0), TF_DEVICE_FAIL, "flmProgramBlock", False) <> TP_PASS Then GoTo failed
            Finally
                MsgBox("Plug the power back in on the Slave device")
            End Try

            ' And 3 keeps bits 0 and 1; the expected value 2 means bit 1 set and bit 0 clear, so
            ' only device 1 failed, and its device error must then be FLASH_ERROR_XAP_ERROR.
            If Me.RunTest(TestFlash.flmGetBitErrorField() And 3, 2, "flmGetBitErrorField", False) <> TP_PASS Then GoTo failed

            If Me.RunTest(TestFlash.flmGetDeviceError(1), FLASH_ERROR_XAP_ERROR, "flmGetDeviceError", False) <> TP_PASS Then GoTo failed


        Finally
            TestFlash.flmClose(Transports.ChipEnable.SPI_ALL)
        End Try

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function

    ''' <summary>
    ''' Like T1_20, but each thread erases and programs on every pass, for 100 seconds.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_70() As Integer
        Dim result As Integer = TP_FAIL

        Me.Log("TestFlashUnitTest_T1_70")
        Dim tft1, tft2 As TestFlashUnitTest_T1_20and70_thread
        Dim ts1, ts2 As System.Threading.ThreadStart
        Dim t1, t2 As System.Threading.Thread

        ' The file is loaded once before the threads start; neither worker loads it again.
        If Me.RunTest(TestFlash.flmReadProgramFiles(DetermineTestFile(0)), 0, "flmReadProgramFiles", False) <> TP_PASS Then
            Return result
        End If
        tft1 = New TestFlashUnitTest_T1_20and70_thread
        tft2 = New TestFlashUnitTest_T1_20and70_thread

        ts1 = New System.Threading.ThreadStart(AddressOf tft1.ThreadProc)
        ts2 = New System.Threading.ThreadStart(AddressOf tft2.ThreadProc)

        t1 = New System.Threading.Thread(ts1)
        t2 = New System.Threading.Thread(ts2)

        tft1.device = Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.MASTER).spiTransOpts)
        tft2.device = Transports.GetSpiPortNumber(Me.GetConn(Test.ConnTarget.SLAVE).spiTransOpts)
        tft1.result = TF_FAIL
        tft2.result = TF_FAIL
        tft1.duration = 100
        tft2.duration = 100
        tft1.program = True
        tft2.program = True

        t1.Start()
        t2.Start()
        t1.Join()
        t2.Join()

        If Me.RunTest(tft1.result, TF_PASS, "Thread 1 result", False) <> TP_PASS Then GoTo failed
        If Me.RunTest(tft2.result, TF_PASS, "Thread 2 result", False) <> TP_PASS Then GoTo failed

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function

    ''' <summary>
    ''' Opens the SPI_CE0 mask and erases, then steps two workers in a fixed order: worker 1's
    ''' verify returns before worker 2 starts a program while the user has the master unpowered, and
    ''' only then are both released to read device 0's error. Both must see FLASH_ERROR_XAP_ERROR,
    ''' so worker 1 reads the error left by worker 2's program rather than by its own verify.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_80() As Integer
        Dim result As Integer = TP_FAIL

        Me.Log("TestFlashUnitTest_T1_80")

        Dim ts1, ts2 As System.Threading.ThreadStart
        Dim t1, t2 As System.Threading.Thread
        Dim tft1 As TestFlashUnitTest_T1_80_thread_1
        Dim tft2 As TestFlashUnitTest_T1_80_thread_2

        Dim rv As Integer

        If RunTest(TestFlash.flmReadProgramFiles(DetermineTestFile(0)), 0, "flmReadProgramFiles", False) <> TP_PASS Then
            Return result
        End If
        ' SPI_CE0 is passed as the mask, with the same 26 and 2 as the other direct flmOpen calls.
        If RunTest(TestFlash.flmOpen(Transports.ChipEnable.SPI_CE0, 26, 2), _
                   0, "flmOpen", False) <> TP_PASS Then GoTo failed
        Try

            If chipFamily = ChipFamilies.uEnergy Then
                If RunTest(TestFlash.flmSetFlashType(Transports.ChipEnable.SPI_CE0, 1), 0, "flmSetFlashType", False) <> TP_PASS Then GoTo failed
            End If
            If RunTest(TestFlash.flmEraseBlock(Transports.ChipEnable.SPI_CE0), 0, "flmEraseBlock", False) <> TP_PASS Then GoTo failed

            tft1 = New TestFlashUnitTest_T1_80_thread_1
            tft2 = New TestFlashUnitTest_T1_80_thread_2

            ts1 = New System.Threading.ThreadStart(AddressOf tft1.ThreadFunc)
            ts2 = New System.Threading.ThreadStart(AddressOf tft2.ThreadFunc)

            t1 = New System.Threading.Thread(ts1)
            t2 = New System.Threading.Thread(ts2)

            t1.Start()
            ' Waits in 100 ms steps on the worker's flag with no timeout, so a worker that never
            ' sets it holds the plan here.
            Do Until tft1.step1_done
                System.Threading.Thread.Sleep(100)
            Loop
            t2.Start()
            Do Until tft2.step1_done
                System.Threading.Thread.Sleep(100)
            Loop

            ' Releasing and joining worker 1 before releasing worker 2 keeps their error reads in
            ' sequence.
            tft1.step2 = True
            t1.Join()

            tft2.step2 = True
            t2.Join()

            ' Boolean And: both workers must have set result to True.
            If tft1.result And tft2.result Then
                rv = TF_PASS
            Else
                rv = TF_FAIL
            End If

            If RunTest(rv, TF_PASS, "Thread results", False) <> TP_PASS Then GoTo failed

        Finally
            TestFlash.flmClose(Transports.ChipEnable.SPI_CE0)
        End Try

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function

    ''' <summary>
    ''' While a spawned program runs on SPI_CE0, worker 1 tries to open the same mask and worker 2
    ''' tries a blocking program, and both must be refused with TF_FAIL. Worker 1 reads
    ''' flmGetLastError after worker 2's call has already returned yet expects 4098, while worker 2
    ''' expects 4100, so the plan passes only if each thread sees its own last error.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_90() As Integer
        Dim result As Integer = TP_FAIL

        Me.Log("TestFlashUnitTest_T1_90")

        Dim ts1, ts2 As System.Threading.ThreadStart
        Dim t1, t2 As System.Threading.Thread
        Dim tft1 As TestFlashUnitTest_T1_90_thread_1
        Dim tft2 As TestFlashUnitTest_T1_90_thread_2

        Dim rv As Integer

        If RunTest(TestFlash.flmReadProgramFiles(DetermineTestFile(0)), 0, "flmReadProgramFiles", False) <> TP_PASS Then
            Return result
        End If
        If RunTest(TestFlash.flmOpen(Transports.ChipEnable.SPI_CE0, 26, 2), _
                   0, "flmOpen", False) <> TP_PASS Then GoTo failed
        Try

            If chipFamily = ChipFamilies.uEnergy Then
                If RunTest(TestFlash.flmSetFlashType(Transports.ChipEnable.SPI_CE0, 1), 0, "flmSetFlashType", False) <> TP_PASS Then GoTo failed
            End If
            If RunTest(TestFlash.flmEraseBlock(Transports.ChipEnable.SPI_CE0), 0, "flmEraseBlock", False) <> TP_PASS Then GoTo failed

            ' The spawn keeps programming while both workers run; the Finally below waits for
            ' device 0 to reach 100 before the bit check and close.
            If RunTest(TestFlash.flmProgramSpawn(Transports.ChipEnable.SPI_CE0, 0, 0, 0), 0, "flmProgramSpawn", False) <> TP_PASS Then GoTo failed
            Try


                tft1 = New TestFlashUnitTest_T1_90_thread_1
                tft2 = New TestFlashUnitTest_T1_90_thread_2

                ts1 = New System.Threading.ThreadStart(AddressOf tft1.ThreadFunc)
                ts2 = New System.Threading.ThreadStart(AddressOf tft2.ThreadFunc)

                t1 = New System.Threading.Thread(ts1)
                t2 = New System.Threading.Thread(ts2)

                t1.Start()
                Do Until tft1.step1_done
                    System.Threading.Thread.Sleep(100)
                Loop
                t2.Start()
                Do Until tft2.step1_done
                    System.Threading.Thread.Sleep(100)
                Loop

                tft1.step2 = True
                t1.Join()

                tft2.step2 = True
                t2.Join()

                If tft1.result And tft2.result Then
                    rv = TF_PASS
                Else
                    rv = TF_FAIL
                End If

                If RunTest(rv, TF_PASS, "Thread results", False) <> TP_PASS Then GoTo failed

            Finally

                ' Whatever the worker results, the spawn is waited out before the bit-field check
                ' and flmClose.
                Me.Log("Waiting for background program to finish...")
                Do While TestFlash.flmGetDeviceProgress(0) < 100
                    System.Threading.Thread.Sleep(100)
                Loop

            End Try

            If RunTest(TestFlash.flmGetBitErrorField() And 1, 0, "flmGetBitErrorField", False) <> TP_PASS Then GoTo failed

        Finally
            TestFlash.flmClose(Transports.ChipEnable.SPI_CE0)
        End Try

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result

    End Function

    ''' <summary>
    ''' Both connections must be USB-SPI. Runs T1_10 (part A only), 20, 30, 60, 70, 80 and 90 in
    ''' order and stops at the first failure; T1_60 and T1_80 ask the user to remove and restore
    ''' device power.
    ''' </summary>
    Public Function TestFlashUnitTest() As Integer
        Dim result As Integer = TP_FAIL

        If (Me.GetConn(Test.ConnTarget.MASTER).SpiType <> Transports.SpiTypes.USB_SPI) OrElse _
           (Me.GetConn(Test.ConnTarget.SLAVE).SpiType <> Transports.SpiTypes.USB_SPI) Then
            Me.Log("ERROR: Master and Slave SPI types must both be USB")
            Me.IncrementFailures()
            Return TP_FAIL
        End If

        If Me.TestFlashUnitTest_T1_10 <> TP_PASS Then Return result
        If Me.TestFlashUnitTest_T1_20 <> TP_PASS Then GoTo failed
        If Me.TestFlashUnitTest_T1_30 <> TP_PASS Then GoTo failed
        If Me.TestFlashUnitTest_T1_60 <> TP_PASS Then GoTo failed
        If Me.TestFlashUnitTest_T1_70 <> TP_PASS Then GoTo failed
        If Me.TestFlashUnitTest_T1_80 <> TP_PASS Then GoTo failed
        If Me.TestFlashUnitTest_T1_90 <> TP_PASS Then GoTo failed

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result

    End Function

    ''' <summary>
    ''' For each interface, the key checks run before the plain opens; the wrong key's expected code
    ''' depends on the interface, and the configured key from Test.SPIUnlockKey must then open twice
    ''' in a row, with a close after each.
    ''' </summary>
    Public Function TestFlashSpiUnlockSqifUnitTest() As Integer
        Dim result As Integer = TP_FAIL
        Dim tf As TestFlash_Interface
        Dim fail As Integer

        ' TypeOf tells the two wrappers apart because the wrong key fails with TF_FAIL on the
        ' legacy API and TF_DEVICE_FAIL on the multi API.
        For Each tf In Interfaces()
            If TypeOf (tf) Is TestFlash_Legacy_Interface Then
                fail = TF_FAIL
            Else
                fail = TF_DEVICE_FAIL
            End If
            ' A Nothing key and INVALID_FORMAT_UNLOCK_KEY are both expected to fail with TF_FAIL
            ' on both interfaces.
            If Me.RunTest(Me.OpenOverrideKey(tf, Nothing), TF_FAIL, "Init", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(Me.OpenOverrideKey(tf, INVALID_FORMAT_UNLOCK_KEY), TF_FAIL, "Init", False) <> TP_PASS Then GoTo failed
            If Me.RunTest(Me.OpenOverrideKey(tf, WRONG_UNLOCK_KEY), fail, "Init", False) <> TP_PASS Then GoTo failed
            ' Opening with the configured key, closing and opening again checks that the same
            ' device reopens after a close.
            If Me.RunTest(Me.Open(tf), 0, "Init", False) <> TP_PASS Then GoTo failed
            tf.Close()
            If Me.RunTest(Me.Open(tf), 0, "Init", False) <> TP_PASS Then GoTo failed
            tf.Close()
            Me.ForceLockableChipReset()
        Next

        ' this test plan has passed
        result = TP_PASS
failed:

        Return result
    End Function

    ''' <summary>
    ''' GetDownloadTime is divided by 1000 and logged as seconds; the / operator yields a Double, so
    ''' 2500 logs as 2.5.
    ''' </summary>
    Private Sub LogDownloadTime(ByVal tf As TestFlash_Interface)

        Me.Log("Download time = " & tf.GetDownloadTime() / 1000 & " seconds")
    End Sub

    ''' <summary>
    ''' Common surface over the two APIs so single-device plans can loop over Interfaces(). Verify
    ''' and OpenTrans are not declared here, so code that needs them holds a concrete type.
    ''' </summary>
    Public MustInherit Class TestFlash_Interface

        Public Sub New()

        End Sub
        Public MustOverride Function Open(ByVal transport As Integer, ByVal port As Integer) As Integer
        Public MustOverride Function OpenOverrideKey(ByVal transport As Integer, ByVal port As Integer, ByRef unlockKey As String) As Integer
        Public MustOverride Sub Close()

        Public MustOverride Function StopProcessor() As Integer
        Public MustOverride Function ResetAndStart() As Integer

        Public MustOverride Function FlashErase() As Integer
        Public MustOverride Function ReadProgramFiles(ByVal filename As String) As Integer
        Public MustOverride Function ProgramBlock() As Integer
        Public MustOverride Function GetBitErrorField() As UInt32
        Public MustOverride Function ProgramSpawn() As Integer

        Public MustOverride Function GetProgress() As Integer
        Public MustOverride Function GetLastError() As Integer
        Public MustOverride Function GetDownloadTime() As UInt32

        ''' <summary>
        ''' source picks device or file: the multi implementation reads the device for 0 and the
        ''' loaded file for anything else, and the legacy one passes it straight to
        ''' flGetFirmwareIds.
        ''' </summary>
        Public MustOverride Function GetFirmwareIds(ByVal source As Byte, ByRef loaderId As UInt32, ByVal loaderName As System.Text.StringBuilder, ByRef stackId As UInt32, ByVal stackName As System.Text.StringBuilder, ByVal maxNameLen As UInt16) As Integer
        Public MustOverride Function GetFlashInfo(ByRef sectors As UInt16, ByRef sizeMbits As UInt16, ByRef manId As UInt32, ByRef devId As UInt32) As Integer
        ''' <summary>
        ''' type follows the callers' constants: 0 paged, 1 SPI and 2 SQIF flash.
        ''' </summary>
        Public MustOverride Function SetFlashType(ByVal type As Byte) As Integer

    End Class

    ''' <summary>
    ''' Holds no state: every member forwards to a module-level fl* function, so any instance acts
    ''' on the one legacy session and a fresh instance, as in the gang plans' LogDownloadTime calls,
    ''' sees the same state.
    ''' </summary>
    Public Class TestFlash_Legacy_Interface

        Inherits TestFlash_Interface

        Public Sub New()

        End Sub

        Public Overloads Overrides Sub Close()
            TestFlash.flClose()
        End Sub

        Public Overloads Overrides Function FlashErase() As Integer
            Return TestFlash.flErase()
        End Function

        Public Overloads Overrides Function GetBitErrorField() As UInt32
            Return TestFlash.flGetBitErrorField
        End Function

        Public Overloads Overrides Function GetDownloadTime() As UInt32
            Return TestFlash.flGetDownloadTime()
        End Function

        Public Overloads Overrides Function GetFirmwareIds(ByVal source As Byte, ByRef loaderId As UInt32, ByVal loaderName As System.Text.StringBuilder, ByRef stackId As UInt32, ByVal stackName As System.Text.StringBuilder, ByVal maxNameLen As UInt16) As Integer
            Return TestFlash.flGetFirmwareIds(source, loaderId, loaderName, stackId, stackName, maxNameLen)
        End Function

        Public Overloads Overrides Function GetFlashInfo(ByRef sectors As UInt16, ByRef sizeMbits As UInt16, ByRef manId As UInt32, ByRef devId As UInt32) As Integer

            Return TestFlash.flGetFlashInfo(sectors, sizeMbits, manId, devId)
        End Function

        Public Overloads Overrides Function GetLastError() As Integer
            Return TestFlash.flGetLastError()
        End Function

        Public Overloads Overrides Function GetProgress() As Integer
            Return TestFlash.flGetProgress()
        End Function

        Public Overloads Overrides Function Open(ByVal transport As Integer, ByVal port As Integer) As Integer
            Return Me.DoOpen(transport, port, Test.SPIUnlockKey)
        End Function

        Public Overloads Overrides Function OpenOverrideKey(ByVal transport As Integer, ByVal port As Integer, ByRef unlockKey As String) As Integer
            Return Me.DoOpen(transport, port, unlockKey)
        End Function

        Public Function OpenTrans(ByVal trans As String, ByVal xtal As Integer, ByVal delays As Integer) As Integer
            Return Me.DoOpenTrans(trans, xtal, delays, Test.SPIUnlockKey)
        End Function

        Public Overloads Overrides Function ProgramBlock() As Integer
            Return TestFlash.flProgramBlock()
        End Function

        Public Overloads Overrides Function ProgramSpawn() As Integer
            Return TestFlash.flProgramSpawn()
        End Function

        Public Overloads Overrides Function ReadProgramFiles(ByVal filename As String) As Integer
            Return TestFlash.flReadProgramFiles(filename)
        End Function

        Public Overloads Overrides Function ResetAndStart() As Integer
            Return TestFlash.flResetAndStart()
        End Function

        Public Overloads Overrides Function StopProcessor() As Integer
            Return TestFlash.flStopProcessor()
        End Function

        Public Overloads Overrides Function SetFlashType(ByVal type As Byte) As Integer
            Return TestFlash.flSetFlashType(type)
        End Function

        ''' <summary>
        ''' Not part of the base class; TestFlashVerify compares this result directly with
        ''' FLASH_ERROR_VERIFY_FAILED, where the multi Verify is expected to give TF_DEVICE_FAIL.
        ''' </summary>
        Public Function Verify() As Integer
            Return TestFlash.flVerify()
        End Function

        ''' <summary>
        ''' Only an empty key takes plain flInit; Nothing or any non-empty key goes to
        ''' flInitSpiUnlock. The values 26 and 1 are fixed here, while OpenTrans lets the caller
        ''' choose both.
        ''' </summary>
        Private Function DoOpen(ByVal transport As Integer, ByVal port As Integer, ByRef unlockKey As String) As Integer
            If unlockKey Is Nothing OrElse unlockKey <> String.Empty Then
                Return TestFlash.flInitSpiUnlock(port, 26, 1, transport, unlockKey)
            Else
                Return TestFlash.flInit(port, 26, 1, transport)
            End If
        End Function
        Private Function DoOpenTrans(ByVal trans As String, ByVal xtal As Integer, ByVal delays As Integer, ByRef unlockKey As String) As Integer
            If unlockKey Is Nothing OrElse unlockKey <> String.Empty Then
                Return TestFlash.flInitSpiUnlockTrans(trans, xtal, delays, unlockKey)
            Else
                Return TestFlash.flInitTrans(trans, xtal, delays)
            End If
        End Function

    End Class

    ''' <summary>
    ''' Wraps the flm* API for one device: an open records the port as device index and builds its
    ''' one-bit mask. Close, erase, program, start, stop, flash type and verify use the mask;
    ''' progress, device errors, download time, flash info and device firmware ids use the index.
    ''' Until an open, both fields are 0.
    ''' </summary>
    Public Class TestFlash_Multi_Interface
        Inherits TestFlash_Interface

        Private device As Integer
        Private mask As UInt32

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns the index recorded by the last open; Close does not change it.
        ''' </summary>
        Public Function DeviceID() As Integer
            Return Me.device
        End Function

        Public Overloads Overrides Sub Close()
            TestFlash.flmClose(Me.mask)
        End Sub

        Public Overloads Overrides Function FlashErase() As Integer
            Return TestFlash.flmEraseBlock(Me.mask)
        End Function

        Public Overloads Overrides Function GetBitErrorField() As UInt32
            ' The bit error field is read for all devices at once, one bit per mask position, as
            ' T1_60 reads bits 0 and 1.
            Return TestFlash.flmGetBitErrorField
        End Function

        Public Overloads Overrides Function GetDownloadTime() As UInt32
            Return TestFlash.flmGetDeviceDownloadTime(Me.device)
        End Function

        Public Overloads Overrides Function GetFirmwareIds(ByVal source As Byte, ByRef loaderId As UInt32, ByVal loaderName As System.Text.StringBuilder, ByRef stackId As UInt32, ByVal stackName As System.Text.StringBuilder, ByVal maxNameLen As UInt16) As Integer
            If source = 0 Then
                Return TestFlash.flmGetDeviceFirmwareIds(Me.device, loaderId, loaderName, stackId, stackName, maxNameLen)
            Else
                ' Any source other than 0 reads the ids from the loaded file, so source 1 in
                ' TestFlashFirmwareIds takes this branch.
                Return TestFlash.flmGetFileFirmwareIds(loaderId, loaderName, stackId, stackName, maxNameLen)
            End If
        End Function

        Public Overloads Overrides Function GetFlashInfo(ByRef sectors As UInt16, ByRef sizeMbits As UInt16, ByRef manId As UInt32, ByRef devId As UInt32) As Integer

            Return TestFlash.flmGetDeviceFlashInfo(Me.device, sectors, sizeMbits, manId, devId)
        End Function

        Public Overloads Overrides Function GetLastError() As Integer
            Return TestFlash.flmGetDeviceError(Me.device)
        End Function

        Public Overloads Overrides Function GetProgress() As Integer
            Return TestFlash.flmGetDeviceProgress(Me.device)
        End Function

        Public Overloads Overrides Function Open(ByVal transport As Integer, ByVal port As Integer) As Integer
            Return Me.DoFlmOpen(transport, port, Test.SPIUnlockKey)
        End Function

        Private Function DoFlmOpen(ByVal transport As Integer, ByVal port As Integer, ByRef unlockKey As String) As Integer
            ' Index 31 is special-cased because 1 << 31 on Integer is negative and would not
            ' convert to the UInt32 mask; every other index gets its single bit, so port 3 gives
            ' mask 8.
            Me.device = port
            If (port = 31) Then
                Me.mask = &H80000000UI
            Else
                Me.mask = 1 << Me.device
            End If
            ' Same key rule as the legacy wrapper: only an empty key selects plain flmOpen.
            If unlockKey Is Nothing OrElse unlockKey <> String.Empty Then
                Return TestFlash.flmOpenSpiUnlock(Me.mask, 26, transport, unlockKey)
            Else
                Return TestFlash.flmOpen(Me.mask, 26, transport)
            End If
        End Function

        ''' <summary>
        ''' Transport-string counterpart of DoFlmOpen with the same mask rule and key choice; the
        ''' caller supplies the xtal value.
        ''' </summary>
        Private Function DoOpenTrans(ByVal trans As String, ByVal dev As Integer, ByVal xtal As Integer, ByRef unlockKey As String) As Integer
            Me.device = dev
            If (dev = 31) Then
                Me.mask = &H80000000UI
            Else
                Me.mask = 1 << Me.device
            End If
            If unlockKey Is Nothing OrElse unlockKey <> String.Empty Then
                Return TestFlash.flmOpenSpiUnlockTrans(Me.mask, trans, xtal, unlockKey)
            Else
                Return TestFlash.flmOpenTrans(Me.mask, trans, xtal)
            End If
        End Function

        Public Overrides Function OpenOverrideKey(ByVal transport As Integer, ByVal port As Integer, ByRef unlockKey As String) As Integer
            Return Me.DoFlmOpen(transport, port, unlockKey)
        End Function
        Public Function OpenTrans(ByVal trans As String, ByVal dev As Integer, ByVal xtal As Integer) As Integer
            Return Me.DoOpenTrans(trans, dev, xtal, Test.SPIUnlockKey)
        End Function

        Public Overloads Overrides Function ProgramBlock() As Integer
            ' The three trailing zeros are fixed for every program call made through this wrapper.
            Return TestFlash.flmProgramBlock(Me.mask, 0, 0, 0)
        End Function

        Public Overloads Overrides Function ProgramSpawn() As Integer
            Return TestFlash.flmProgramSpawn(Me.mask, 0, 0, 0)
        End Function

        Public Overloads Overrides Function ReadProgramFiles(ByVal filename As String) As Integer
            Return TestFlash.flmReadProgramFiles(filename)
        End Function

        Public Overloads Overrides Function ResetAndStart() As Integer
            Return TestFlash.flmResetAndStart(Me.mask)
        End Function

        Public Overloads Overrides Function StopProcessor() As Integer
            Return TestFlash.flmStopProcessor(Me.mask)
        End Function

        Public Overloads Overrides Function SetFlashType(ByVal type As Byte) As Integer
            Return TestFlash.flmSetFlashType(Me.mask, type)
        End Function

        ''' <summary>
        ''' The second argument of flmVerifyBlock is fixed at 0, as in T1_80's direct call.
        ''' </summary>
        Public Function Verify() As Integer
            Return TestFlash.flmVerifyBlock(Me.mask, 0)
        End Function
    End Class
    ''' <summary>
    ''' Worker for T1_20 and T1_70: device, program and duration are set by the caller before the
    ''' thread starts, and result is read only after Join.
    ''' </summary>
    Public Class TestFlashUnitTest_T1_20and70_thread

        Public device As Integer
        Public result As Integer
        Public program As Boolean
        Public duration As Integer

        Public Sub New()

        End Sub
        Public Sub ThreadProc()
            Dim passes As Integer
            Dim failures As Integer
            Dim startTime As DateTime = Now
            Dim gtf As New TestFlash_Multi_Interface

            ' DateDiff counts whole seconds from startTime, so the loop runs for about duration
            ' seconds; each pass opens, optionally erases and programs, and the Finally closes
            ' whenever the open passed.
            Do Until DateDiff(DateInterval.Second, startTime, Now) >= duration

                ' classic case of open failed.  Which is fine in this test however.
                If gtf.Open(Transports.ChipEnable.SPI_CE1, device) <> TF_PASS Then

                    failures = failures + 1

                Else

                    Try
                        ' Without program, a successful open counts as a pass; with it, both erase
                        ' and program must return TF_PASS for a pass.
                        If Not program Then

                            passes = passes + 1

                        ElseIf gtf.FlashErase() = TF_PASS Then
                            If gtf.ProgramBlock() = TF_PASS Then
                                passes = passes + 1
                            Else
                                failures = failures + 1
                            End If
                        Else
                            failures = failures + 1
                        End If
                    Finally
                        gtf.Close()
                    End Try


                End If

            Loop


            ' failures counts failed opens as well as failed erases and programs, so the thread
            ' passes only with at least one pass and none of these.
            If passes > 0 And failures = 0 Then
                result = TF_PASS
            Else
                result = TF_FAIL
            End If

        End Sub

    End Class

    ''' <summary>
    ''' complete starts at TF_FAIL and becomes TF_PASS only after ProgramBlock returns, so the main
    ''' thread can tell whether the blocking call is still running. tf exists from construction, so
    ''' the caller opens it before starting the thread.
    ''' </summary>
    Public Class TestFlashUnitTest_T1_30_A_thread
        Public tf As New TestFlash_Multi_Interface

        Public complete As Integer = TF_FAIL
        Public result As Integer

        Public Sub New()
        End Sub
        Public Sub ThreadFunc()
            result = tf.ProgramBlock()
            complete = TF_PASS
        End Sub

    End Class

    ''' <summary>
    ''' Same pattern as the T1_30_A worker, but tf is assigned by the caller and shared with the
    ''' main thread, which issues its own calls on it.
    ''' </summary>
    Public Class TestFlashUnitTest_T1_60_B_thread
        Public tf As TestFlash_Interface

        Public complete As Integer = TF_FAIL
        Public result As Integer
        Public Sub New()
        End Sub
        Public Sub ThreadFunc()
            result = tf.ProgramBlock()
            complete = TF_PASS
        End Sub

    End Class

    ''' <summary>
    ''' step1_done tells the main thread the first call has returned, step2 is the main thread's
    ''' release, and result stays False unless every expected outcome is seen.
    ''' </summary>
    Public Class TestFlashUnitTest_T1_80_thread_1

        Public step1_done As Boolean = False
        Public step2 As Boolean = False
        Public result As Boolean = False


        Public Sub New()

        End Sub
        Public Sub ThreadFunc()
            Dim rv As Integer

            ' Verifies on the erased device; only a TF_DEVICE_FAIL return leads to the wait and
            ' the error check, and any other return leaves result False at once.
            rv = TestFlash.flmVerifyBlock(Transports.ChipEnable.SPI_CE0, 0)
            step1_done = True
            If rv = TF_DEVICE_FAIL Then
                Do Until step2
                    System.Threading.Thread.Sleep(100)
                Loop
                If TestFlash.flmGetDeviceError(0) = FLASH_ERROR_XAP_ERROR Then
                    result = True
                End If
            End If
        End Sub
    End Class

    Public Class TestFlashUnitTest_T1_80_thread_2

        Public step1_done As Boolean = False
        Public step2 As Boolean = False
        Public result As Boolean = False

        Public Sub New()

        End Sub
        Public Sub ThreadFunc()
            Dim rv As Integer

            ' The MsgBox calls block this worker until the user confirms, so the program runs
            ' while the master is unpowered and step1_done is set only after the user is asked to
            ' restore power.
            MsgBox("Unplug the power on the Master device")
            Try
                rv = TestFlash.flmProgramBlock(Transports.ChipEnable.SPI_CE0, 0, 0, 0)
            Finally
                MsgBox("Plug in the power on the Master device")
            End Try
            step1_done = True
            If rv = TF_DEVICE_FAIL Then
                Do Until step2
                    System.Threading.Thread.Sleep(100)
                Loop
                If TestFlash.flmGetDeviceError(0) = FLASH_ERROR_XAP_ERROR Then
                    result = True
                End If
            End If
        End Sub
    End Class

    Public Class TestFlashUnitTest_T1_90_thread_1

        Public step1_done As Boolean = False
        Public step2 As Boolean = False
        Public result As Boolean = False

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Tries to open SPI_CE0 while T1_90's spawn runs on it; expects TF_FAIL, then last error
        ''' 4098 once released.
        ''' </summary>
        Public Sub ThreadFunc()
            Dim rv As Integer

            rv = TestFlash.flmOpen(Transports.ChipEnable.SPI_CE0, 26, 2)
            step1_done = True

            If rv = TF_FAIL Then
                Do Until step2
                    System.Threading.Thread.Sleep(100)
                Loop
                If TestFlash.flmGetLastError() = 4098 Then
                    result = True
                End If
            End If
        End Sub
    End Class

    Public Class TestFlashUnitTest_T1_90_thread_2

        Public step1_done As Boolean = False
        Public step2 As Boolean = False
        Public result As Boolean = False

        Public Sub New()

        End Sub
        Public Sub ThreadFunc()
            Dim rv As Integer

            ' Blocking program during the spawn; expects TF_FAIL, then last error 4100, the code
            ' T1_60 expects for the same case.
            rv = TestFlash.flmProgramBlock(Transports.ChipEnable.SPI_CE0, 0, 0, 0)
            step1_done = True

            If rv = TF_FAIL Then
                Do Until step2
                    System.Threading.Thread.Sleep(100)
                Loop
                If TestFlash.flmGetLastError() = 4100 Then
                    result = True
                End If
            End If
        End Sub
    End Class

End Class
