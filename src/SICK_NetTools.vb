''' <summary>
''' Plain records filled in by NetTools' device discovery and network population.
''' </summary>
Public Class SICK_NetTools

    ''' <summary>
    ''' One SICK device as it answered a discovery telegram. Filled in by
    ''' Discovery_ConvertBytesToDevice.
    ''' </summary>
    Public Class Discovery_Device
        Public RAWxmlString As String
        Public MAC As String
        Public IPaddress As String
        Public SubnetMask As String
        Public GateWay As String
        Public Hostport As String
        Public DeviceType As String
        Public FirmWareVersion As String
        Public SerialNumber As String
        Public Ordernumber As String
        Public LocationName As String
        Public HAsDHCPclient As Boolean
        Public DHCPenabled As Boolean
        Public DHCPisReadOnly As Boolean
    End Class

    ''' <summary>
    ''' The result of a network population: the resolved online hosts and the addresses that did
    ''' not answer.
    ''' </summary>
    Public Class AutoNet
        Public Online() As NetInfo
        Public Offline() As String
    End Class

    ''' <summary>
    ''' One online host with its MAC address.
    ''' </summary>
    Public Class NetInfo
        Public IPaddress As String
        Public MACaddress As String
    End Class

End Class
