' Stand-in for one networked SICK sensor, run inside the test network by stubs/testnet.
' Usage: SickSensor.exe MAC IP MASK GATEWAY
' UDP 30718: a discovery telegram (&H10) gets a reply, broadcast to port 30718 (&H90, a 16-byte
' header, then the XML that NetTools' discovery reads); an IP-settings telegram (&H11) addressed
' to this MAC changes the IP address, mask and DHCP client setting that the next reply shows.
' TCP on the host port: every byte received is sent back.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml

Module SickSensor
    Private Const DiscoveryPort As Integer = 30718
    Private Const HostPort As Integer = 2111

    Private MAC As String
    Private IPaddress As String
    Private SubnetMask As String
    Private GateWay As String
    Private HasDHCPClient As Boolean = True
    Private DHCPClientEnabled As Boolean = False

    Sub Main(ByVal args() As String)
        MAC = args(0).ToUpper
        IPaddress = args(1)
        SubnetMask = args(2)
        GateWay = args(3)
        Dim echo As New Thread(AddressOf ServeHostPort)
        echo.IsBackground = True
        echo.Start()
        ServeDiscovery()
    End Sub

    Private Function MACBytes() As Byte()
        Return MAC.Split(":"c).Select(Function(p) Convert.ToByte(p, 16)).ToArray()
    End Function

    Private Sub ServeDiscovery()
        Dim udp As New UdpClient(DiscoveryPort)
        While True
            Dim remote As New IPEndPoint(Net.IPAddress.Any, 0)
            Dim telegram() As Byte = udp.Receive(remote)
            If telegram.Length < 16 Then Continue While
            If telegram(0) = &H10 Then
                Dim reply() As Byte = DiscoveryReply(telegram)
                udp.Send(reply, reply.Length, New IPEndPoint(Net.IPAddress.Broadcast, DiscoveryPort))
            ElseIf telegram(0) = &H11 AndAlso telegram.Skip(4).Take(6).SequenceEqual(MACBytes()) Then
                ApplySettings(Text.Encoding.ASCII.GetString(telegram, 16, telegram.Length - 16).Replace(ChrW(0), ""))
            End If
        End While
    End Sub

    ''' <summary>
    ''' Header: &H90, zero, zero, zero, the MAC in bytes 4 to 9, the request's telegram ID in bytes
    ''' 10 to 13, then two zero bytes. The XML follows.
    ''' </summary>
    Private Function DiscoveryReply(ByVal request() As Byte) As Byte()
        Dim header(15) As Byte
        header(0) = &H90
        MACBytes().CopyTo(header, 4)
        Array.Copy(request, 10, header, 10, 4)
        Dim xml As String = "<?xml version=""1.0"" encoding=""UTF-8""?><NetScanResult MACAddr=""" & MAC.ToLower & """>" &
            Item("IPAddress", IPaddress) & Item("IPMask", SubnetMask) & Item("IPGateway", GateWay) &
            Item("HostPortNo", HostPort.ToString) & Item("DeviceType", "TiM5xx stand-in") &
            Item("FirmwareVersion", "V1.00") & Item("SerialNumber", "00000001") &
            Item("OrderNumber", "0000001") & Item("LocationName", "test network") &
            Item("HasDHCPClient", If(HasDHCPClient, "TRUE", "FALSE")) &
            "<Item key=""DHCPClientEnabled"" value=""" & If(DHCPClientEnabled, "TRUE", "FALSE") & """ readonly=""FALSE""/>" &
            "</NetScanResult>"
        Return header.Concat(Text.Encoding.ASCII.GetBytes(xml)).ToArray()
    End Function

    Private Function Item(ByVal key As String, ByVal value As String) As String
        Return "<Item key=""" & key & """ value=""" & value & """/>"
    End Function

    Private Sub ApplySettings(ByVal xml As String)
        Dim doc As New XmlDocument()
        doc.XmlResolver = Nothing
        doc.LoadXml(xml.Substring(xml.IndexOf("<")))
        For Each node As XmlElement In doc.DocumentElement.GetElementsByTagName("Item")
            Dim value As String = node.GetAttribute("value")
            Select Case node.GetAttribute("key")
                Case "IPAddress"
                    IPaddress = value
                Case "IPMask"
                    SubnetMask = value
                Case "DHCPClientEnabled"
                    DHCPClientEnabled = (value = "TRUE")
            End Select
        Next
        Console.WriteLine("IP settings: " & IPaddress & " " & SubnetMask & " DHCP " & DHCPClientEnabled)
    End Sub

    Private Sub ServeHostPort()
        Dim listener As New TcpListener(Net.IPAddress.Any, HostPort)
        listener.Start()
        While True
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Echo(client))
            t.IsBackground = True
            t.Start()
        End While
    End Sub

    Private Sub Echo(ByVal client As TcpClient)
        ' A peer that resets the connection ends only its own echo.
        Using client
            Try
                Dim stream As NetworkStream = client.GetStream()
                Dim buffer(4095) As Byte
                Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                While n > 0
                    stream.Write(buffer, 0, n)
                    n = stream.Read(buffer, 0, buffer.Length)
                End While
            Catch ex As IO.IOException
            End Try
        End Using
    End Sub
End Module
