Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' Parts of the library keep Shared state (the UDP socket, TCP_client's flag, USB), so no two
' tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Helpers

    ' The project's own test network (stubs/testnet).
    Public Const HostIP As String = "10.77.0.249"
    Public Const SensorIP As String = "10.77.0.250"
    Public Const SensorMask As String = "255.255.255.248"

    ''' <summary>
    ''' Broadcasts and scans go out only inside stubs/testnet: elsewhere the test fails first.
    ''' </summary>
    Sub RequireTestNet()
        Dim inside = NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().Any(
            Function(n) n.GetIPProperties().UnicastAddresses.Any(Function(a) a.Address.ToString() = HostIP))
        If Not inside Then Throw New InvalidOperationException("run this test inside stubs/testnet")
    End Sub

    ''' <summary>
    ''' Polls the condition every 20 ms for at most the given time.
    ''' </summary>
    Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal milliseconds As Integer = 5000) As Boolean
        Dim until As Date = Date.Now.AddMilliseconds(milliseconds)
        While Date.Now < until
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' A listener on a free loopback port.
    ''' </summary>
    Function Listen() As TcpListener
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Return l
    End Function

    Function FreePort() As Integer
        Dim l As TcpListener = Listen()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Reads exactly count bytes, failing the test when they don't arrive within two seconds.
    ''' </summary>
    Function ReadBytes(ByVal peer As TcpClient, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim got As Integer = 0
        peer.ReceiveTimeout = 2000
        While got < count
            Dim n As Integer = peer.GetStream().Read(buffer, got, count - got)
            If n = 0 Then Throw New Exception("peer closed after " & got & " bytes")
            got += n
        End While
        Return buffer
    End Function

    ''' <summary>
    ''' Writes 200 numbered pieces from the peer, pausing briefly after every tenth, and checks
    ''' that what read takes out of the receiver arrives whole and in order.
    ''' </summary>
    Sub AssertArrivesWhole(ByVal peer As TcpClient, ByVal available As Func(Of Integer), ByVal read As Func(Of String))
        Dim sent As String = ""
        For i = 0 To 199
            Dim piece As String = i.ToString("D3") & ";"
            peer.GetStream().Write(Ascii(piece), 0, piece.Length)
            sent &= piece
            If i Mod 10 = 0 Then Threading.Thread.Sleep(2)
        Next
        Dim received As String = ""
        Assert.True(WaitFor(Function()
                                While available() > 0
                                    received &= read()
                                End While
                                Return received.Length >= sent.Length
                            End Function))
        Assert.Equal(sent, received)
    End Sub

    Function Ascii(ByVal s As String) As Byte()
        Return Text.Encoding.ASCII.GetBytes(s)
    End Function

End Module
