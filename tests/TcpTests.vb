Imports System.Net
Imports System.Net.Sockets
Imports WelteRio
Imports Xunit

Public Class TcpClientTests

    <Fact>
    Public Sub SendsEachFramingAndReceivesTheReply()
        Dim listener As TcpListener = Listen()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim client As New Ethernet.TCP_client
        Dim raised As Boolean = False
        AddHandler client.NewDataAvailable, Sub() raised = True
        Try
            ' SendString before any connection must return False.
            Assert.False(client.SendString("sRN DeviceIdent"))
            ' A port that refuses the connection is reported, and nothing is sent.
            Assert.False(client.Client_Connect("127.0.0.1", FreePort()))
            Assert.False(client.ConnectionActive)
            Assert.False(client.SendString("sRN DeviceIdent"))

            Assert.True(client.Client_Connect("127.0.0.1", port))
            Dim peer As TcpClient = listener.AcceptTcpClient()
            Assert.True(client.ConnectionActive)

            ' With framing none the three command bytes go out unchanged.
            Assert.True(client.SendString("sRN", Ethernet.TCP_client.FramingTypes.none))
            Assert.Equal(Ascii("sRN"), ReadBytes(peer, 3))
            Assert.True(client.SendString("sRN", Ethernet.TCP_client.FramingTypes.Stx_Etx))
            ' Stx_Etx wraps the bytes as 2, payload, 3.
            Assert.Equal(New Byte() {2, &H73, &H52, &H4E, 3}, ReadBytes(peer, 5))
            Assert.True(client.SendString(Ascii("sRN"), Ethernet.TCP_client.FramingTypes.ColaB_Binairy))
            ' CoLa-B framing sends four 2 bytes, a four-byte big-endian length (0,0,0,3), the
            ' payload, then the XOR of the payload bytes: &H73 Xor &H52 = &H21, and &H21 Xor &H4E
            ' = &H6F.
            Assert.Equal(New Byte() {2, 2, 2, 2, 0, 0, 0, 3, &H73, &H52, &H4E, &H73 Xor &H52 Xor &H4E}, ReadBytes(peer, 12))

            peer.GetStream().Write(Ascii("reply"), 0, 5)
            ' The reply must be queued and must raise NewDataAvailable.
            Assert.True(WaitFor(Function() client.Available > 0 AndAlso raised))
            Assert.Equal("reply", client.Readavailable_string())

            Assert.True(client.Client_Disconnect())
            Assert.False(client.ConnectionActive)
            peer.ReceiveTimeout = 2000
            ' A zero-byte read means the peer saw the connection close; ReceiveTimeout makes a
            ' missing close fail after two seconds instead of hanging.
            Assert.Equal(0, peer.GetStream().Read(New Byte(0) {}, 0, 1))

            ' The sensor closing its side ends the connection.
            Assert.True(client.Client_Connect("127.0.0.1", port))
            ' The server side accepts and closes at once, and ConnectionActive must drop to False
            ' without any call on the client.
            listener.AcceptTcpClient().Close()
            Assert.True(WaitFor(Function() Not client.ConnectionActive))
        Finally
            ' This second disconnect runs even when an assertion failed, so no socket outlives the
            ' test.
            client.Client_Disconnect()
            listener.Stop()
        End Try
    End Sub

End Class

Public Class SocketClientTests

    <Fact>
    Public Sub SendsReceivesAndSeesThePeerClose()
        Dim listener As TcpListener = Listen()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim client As New Ethernet.Socket_Client
        Try
            Assert.True(client.Client_Connect("127.0.0.1", port))
            Dim peer As TcpClient = listener.AcceptTcpClient()
            ' IsConnected is converted with CBool before the assertion.
            Assert.True(CBool(client.IsConnected))

            Assert.True(client.Send("ping"))
            Assert.Equal(Ascii("ping"), ReadBytes(peer, 4))

            peer.GetStream().Write(Ascii("pong"), 0, 4)
            Assert.True(WaitFor(Function() client.Available > 0))
            ' Readavailable returns the received bytes, not a string.
            Assert.Equal(Ascii("pong"), client.Readavailable())

            ' A stream sent in many small writes arrives whole and in order.
            AssertArrivesWhole(peer, Function() client.Available, Function() client.Readavailable_string())

            peer.Close()
            Assert.True(WaitFor(Function() Not CBool(client.IsConnected)))
            Assert.False(client.Send("late"))
        Finally
            listener.Stop()
        End Try
    End Sub

End Class

Public Class TcpServerTests

    <Fact>
    Public Sub ServesTwoClientsAndSendsToAllOrOne()
        Dim server As New Ethernet.TCP_server
        Dim changed As Integer = 0
        ' The event is raised off the test thread, so the count is raised with Interlocked.
        AddHandler server.ActiveClientsChanged, Sub() Threading.Interlocked.Increment(changed)
        Dim port As Integer = FreePort()
        Assert.True(server.Server_start(port))
        Dim a As New TcpClient("127.0.0.1", port)
        Dim b As New TcpClient("127.0.0.1", port)
        Dim portA As Integer = CType(a.Client.LocalEndPoint, IPEndPoint).Port
        Dim portB As Integer = CType(b.Client.LocalEndPoint, IPEndPoint).Port
        Try
            ' The event count, ActiveConnections and the client list are each waited for, since
            ' they may not all update at the same moment.
            Assert.True(WaitFor(Function() changed >= 2 AndAlso server.ActiveConnections = 2 AndAlso server.GetActiveClients.Length = 2))
            ' The server's RemotePort for each entry is the client socket's local port, which is
            ' how a and b are told apart.
            Dim ports = server.GetActiveClients.Select(Function(c) c.RemotePort).ToArray()
            Assert.Contains(portA, ports)
            Assert.Contains(portB, ports)

            a.GetStream().Write(Ascii("from a"), 0, 6)
            Assert.True(WaitFor(Function() server.available = 1))
            b.GetStream().Write(Ascii("from b"), 0, 6)
            Assert.True(WaitFor(Function() server.available = 2))
            ' Each Readavailable removes one ClientMessage, which carries the sender's port and
            ' its bytes.
            Dim first As Ethernet.TCP_server.ClientMessage = server.Readavailable()
            Dim second As Ethernet.TCP_server.ClientMessage = server.Readavailable()
            Assert.Equal(portA, first.port)
            Assert.Equal(Ascii("from a"), first.Message)
            Assert.Equal(portB, second.port)
            Assert.Equal(Ascii("from b"), second.Message)

            ' A stream sent in many small writes arrives whole and in order.
            AssertArrivesWhole(a, Function() server.available, Function() server.Readavailable_string())

            ' Server_Send without a client goes to every connected client.
            server.Server_Send("all")
            Assert.Equal(Ascii("all"), ReadBytes(a, 3))
            Assert.Equal(Ascii("all"), ReadBytes(b, 3))

            ' Only b, addressed by its ConnectedClient, gets the second message.
            Dim toB = server.GetActiveClients.First(Function(c) c.RemotePort = portB)
            server.Server_Send(Ascii("only b"), toB)
            Assert.Equal(Ascii("only b"), ReadBytes(b, 6))
            ' Once b has its six bytes, a must have nothing waiting.
            Assert.Equal(0, a.Available)

            ' Stopping closes every client connection, so both clients read zero bytes; a second
            ' stop returns False.
            Assert.True(server.Server_stop())
            Assert.Equal(0, a.GetStream().Read(New Byte(0) {}, 0, 1))
            Assert.Equal(0, b.GetStream().Read(New Byte(0) {}, 0, 1))
            Assert.False(server.Server_stop())
        Finally
            a.Close()
            b.Close()
            ' This stop in Finally runs even if the test passed and the server is already stopped.
            server.Server_stop()
        End Try
    End Sub

    <Fact>
    Public Sub ListsClientsThatConnectTogether()
        Dim server As New Ethernet.TCP_server
        Dim changed As Integer = 0
        AddHandler server.ActiveClientsChanged, Sub() Threading.Interlocked.Increment(changed)
        Dim port As Integer = FreePort()
        Assert.True(server.Server_start(port))
        ' Twenty clients connect at nearly the same moment, which tests that concurrent accepts
        ' all reach the list.
        Dim clients = Enumerable.Range(0, 20).Select(Function(i) New TcpClient("127.0.0.1", port)).ToArray()
        Try
            ' Each accepted client refreshes the list and raises ActiveClientsChanged once.
            Assert.True(WaitFor(Function() changed >= 20 AndAlso server.ActiveConnections = 20 AndAlso server.GetActiveClients.Length = 20))
            Dim ports = server.GetActiveClients.Select(Function(c) c.RemotePort).ToArray()
            Assert.All(clients, Sub(c) Assert.Contains(CType(c.Client.LocalEndPoint, IPEndPoint).Port, ports))

            ' Clients that close are dropped from the list.
            For Each c In clients.Take(5)
                c.Close()
            Next
            ' After five clients close, the count and the list must both fall to 15.
            Assert.True(WaitFor(Function() server.ActiveConnections = 15 AndAlso server.GetActiveClients.Length = 15))
        Finally
            For Each c In clients
                c.Close()
            Next
            server.Server_stop()
        End Try
    End Sub

    <Fact>
    Public Sub RestartsOnItsPort()
        Dim server As New Ethernet.TCP_server
        Dim port As Integer = FreePort()
        Assert.True(server.Server_start(port))
        Dim old As New TcpClient("127.0.0.1", port)
        Dim client As TcpClient = Nothing
        Try
            Assert.True(WaitFor(Function() server.ActiveConnections = 1))
            Assert.True(server.Server_start(port))
            old.ReceiveTimeout = 2000
            Assert.Equal(0, old.GetStream().Read(New Byte(0) {}, 0, 1))

            client = New TcpClient("127.0.0.1", port)
            Dim clientPort As Integer = CType(client.Client.LocalEndPoint, IPEndPoint).Port
            ' GetActiveClients may be Nothing just after the restart, so it is checked before
            ' Length; the only entry must be the new client.
            Assert.True(WaitFor(Function() server.GetActiveClients IsNot Nothing AndAlso server.GetActiveClients.Length = 1 AndAlso server.GetActiveClients(0).RemotePort = clientPort))
            client.GetStream().Write(Ascii("again"), 0, 5)
            Assert.True(WaitFor(Function() server.available = 1))
            ' Data from the client connected after the restart still reaches the queue.
            Assert.Equal("again", server.Readavailable_string())
        Finally
            old.Close()
            If client IsNot Nothing Then client.Close()
            server.Server_stop()
        End Try
    End Sub

End Class
