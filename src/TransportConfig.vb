''' <summary>
''' One side's connection for a run: the connection type code, the port as shown in the port
''' list, and for SPI the transport string of that port.
''' </summary>
Friend Class TransportConfig
    Public connType As UInteger
    Public port As String
    Public spiTransOpts As String

    Public Sub New(ByVal connType As UInteger, ByVal port As String, ByVal spiTransOpts As String)
        Me.connType = connType
        Me.port = port
        Me.spiTransOpts = spiTransOpts
    End Sub

    Public Function SpiType() As Transports.SpiTypes
        Return Transports.GetSpiType(spiTransOpts)
    End Function
End Class
