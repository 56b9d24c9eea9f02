Imports System.Net
Imports System.Net.Sockets
Imports WelteRio
Imports Xunit

' These run inside the test network (stubs/testnet) with the sensor stand-in.
Public Class UdpTests

    <Fact>
    Public Sub BroadcastsAndReceivesOnTheLocalPort()
        ' This test broadcasts, so it fails first unless the host holds the test network's
        ' address.
        RequireTestNet()
        Dim u As New Ethernet.UDP
        ' UDP state is shared across tests, so datagrams left over from earlier tests are drained
        ' before this test counts anything.
        While u.Readavailable() IsNot Nothing
        End While
        Dim raised As Boolean = False
        AddHandler u.NewDataAvailable, Sub() raised = True
        Using listener As New UdpClient(30700), peer As New UdpClient()
            listener.Client.ReceiveTimeout = 2000
            Dim remote As New IPEndPoint(IPAddress.Any, 0)
            Assert.True(u.UDP_open(30700, 30701))

            Assert.True(CBool(u.Send_BroadcastMessage(New Byte() {1, 2, 3})))
            Assert.Equal(New Byte() {1, 2, 3}, listener.Receive(remote))
            Assert.True(CBool(u.Send_BroadcastMessage("hello")))
            Assert.Equal(Ascii("hello"), listener.Receive(remote))
            Assert.Equal(30701, remote.Port)

            peer.Send(Ascii("to local"), 8, "127.0.0.1", 30701)
            Assert.True(WaitFor(Function() u.available > 0 AndAlso raised))
            Assert.Equal("to local", u.Readavailable_string())
            peer.Send(New Byte() {9, 8}, 2, "127.0.0.1", 30701)
            Assert.True(WaitFor(Function() u.available > 0))
            Assert.Equal(New Byte() {9, 8}, u.Readavailable())

            ' After the close, UDP_Started must read False.
            Assert.True(CBool(u.UDP_Close()))
            Assert.False(u.UDP_Started)
        End Using
    End Sub

End Class

Public Class DiscoveryTests

    ''' <summary>
    ''' Runs one discovery to its end. With askAgain a second discovery telegram from another
    ''' socket makes the sensor answer twice.
    ''' </summary>
    Private Shared Function Discover(Optional ByVal askAgain As Boolean = False) As NetTools.Devicediscovery
        RequireTestNet()
        Dim completed As Boolean = False
        Dim d As New NetTools.Devicediscovery
        AddHandler d.AutoDiscovery_Completed, Sub() completed = True
        If askAgain Then
            Threading.Thread.Sleep(500)
            Using other As New UdpClient()
                Dim telegram(15) As Byte
                telegram(0) = &H10
                other.Send(telegram, 16, New IPEndPoint(IPAddress.Broadcast, 30718))
            End Using
        End If
        Assert.True(WaitFor(Function() Not d.IsBusy, 10000))
        Assert.True(completed)
        Return d
    End Function

    <Fact>
    Public Sub FindsTheSensorOnce()
        ' A reply that does not parse, already waiting on port 30718, is passed over.
        Dim u As New Ethernet.UDP
        ' Both ports are 30718, the discovery port, so the four-byte &H90 datagram sent next lands
        ' where discovery replies arrive.
        Assert.True(u.UDP_open(30718, 30718))
        While u.Readavailable() IsNot Nothing
        End While
        Using peer As New UdpClient()
            peer.Send(New Byte() {&H90, 0, 0, 0}, 4, "127.0.0.1", 30718)
        End Using
        ' The unparsable datagram must already be queued before discovery starts.
        Assert.True(WaitFor(Function() u.available > 0))

        ' The sensor answers twice and a junk datagram is queued, yet Assert.Single requires
        ' exactly one device in the result.
        Dim sensor = Assert.Single(Discover(askAgain:=True).AutoDiscovery_Get_found_Devices)
        Assert.Equal("00:06:77:0A:1B:02", sensor.MAC)
        Assert.Equal(SensorIP, sensor.IPaddress)
        Assert.Equal(SensorMask, sensor.SubnetMask)
        Assert.Equal("2111", sensor.Hostport)
        Assert.Equal("TiM5xx stand-in", sensor.DeviceType)
        Assert.True(sensor.HAsDHCPclient)
        Assert.False(sensor.DHCPenabled)
    End Sub

    <Fact>
    Public Sub ChangesTheSensorsIPSettings()
        Dim d = Discover()
        Dim sensor = Assert.Single(d.AutoDiscovery_Get_found_Devices)
        Try
            Assert.True(d.Discovery_ChangeIPSettings(sensor, "10.77.0.253", SensorMask))
            Assert.Equal("10.77.0.253", Assert.Single(Discover().AutoDiscovery_Get_found_Devices).IPaddress)
        Finally
            d.Discovery_ChangeIPSettings(sensor, SensorIP, SensorMask)
        End Try
    End Sub

End Class
