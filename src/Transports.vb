''' <summary>
''' The connection types a plan may offer, and the ports this machine offers for them. SPI
''' transport strings come from the library under test and read "SPITRANS=USB SPIPORT=n" or
''' "SPITRANS=LPT SPIPORT=n".
''' </summary>
Friend Class Transports

    Public Enum SpiTypes
        NONE = 0
        LPT_SPI = 1
        USB_SPI = 2
    End Enum

    Public Enum ChipEnable
        SPI_CE0 = 1
        SPI_CE1 = 2
        SPI_ALL = 3
    End Enum

    Public comPorts As New List(Of String)
    Public usbDevs As New List(Of String)
    Public spiPortNames As New List(Of String)
    Public spiTransOpts As New List(Of String)

    Private Shared ReadOnly connTypeNames() As String = {"NONE", "BCSP", "H4", "USB", "SPI", "H5", "H4DS"}

    ''' <summary>
    ''' Connection type codes are single bits: 1 NONE, 2 BCSP, 4 H4, 8 USB, 16 SPI, 32 H5, 64 H4DS.
    ''' </summary>
    Public Shared Function GetConnTypeString(ByVal connType As UInteger) As String
        For i As Integer = 0 To connTypeNames.Length - 1
            If connType = (1UI << i) Then Return connTypeNames(i)
        Next
        Return "UNKNOWN(" & connType & ")"
    End Function

    Public Shared Function GetConnType(ByVal connTypeString As String) As UInteger
        Dim i As Integer = Array.IndexOf(connTypeNames, connTypeString)
        If i < 0 Then Return 0UI
        Return 1UI << i
    End Function

    ''' <summary>
    ''' The port number in a transport string, or -1 when it has none.
    ''' </summary>
    Public Shared Function GetSpiPortNumber(ByVal transOpts As String) As Integer
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(transOpts & "", "SPIPORT=(\d+)")
        If Not m.Success Then Return -1
        Return CInt(m.Groups(1).Value)
    End Function

    Public Shared Function GetSpiType(ByVal transOpts As String) As SpiTypes
        If (transOpts & "").Contains("SPITRANS=LPT") Then Return SpiTypes.LPT_SPI
        If (transOpts & "").Contains("SPITRANS=USB") Then Return SpiTypes.USB_SPI
        Return SpiTypes.NONE
    End Function

    ''' <summary>
    ''' Lists the serial ports of this machine (USB serial adapters also as USB devices) and the
    ''' SPI ports that the library under test reports.
    ''' </summary>
    Public Sub GetAvailablePorts(ByVal testObj As Test)
        Dim ports As System.Text.StringBuilder = Nothing
        Dim trans As System.Text.StringBuilder = Nothing
        Dim count As UInt16 = 0

        comPorts.Clear()
        usbDevs.Clear()
        spiPortNames.Clear()
        spiTransOpts.Clear()

        Dim names() As String = System.IO.Ports.SerialPort.GetPortNames()
        Array.Sort(names)
        For Each name As String In names
            comPorts.Add(name)
            If name.Contains("USB") OrElse name.Contains("ACM") Then usbDevs.Add(name)
        Next

        If testObj.GetCurrentSpiPorts(ports, trans, count) AndAlso count > 0 AndAlso ports IsNot Nothing AndAlso trans IsNot Nothing Then
            spiPortNames.AddRange(ports.ToString.Split(New Char() {","c}, count))
            spiTransOpts.AddRange(trans.ToString.Split(New Char() {","c}, count))
        End If
    End Sub

End Class
