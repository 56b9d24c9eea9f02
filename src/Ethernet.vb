Imports System.Linq
Imports System.Text
Imports LibUsbDotNet
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.IO
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Runtime.InteropServices
Imports System.Management

''' <summary>
''' The UDP socket, the broadcast endpoint, the receive state and both port numbers are Shared.
''' Every UDP instance therefore works on one socket and one port pair.
''' </summary>
Public Class Ethernet

    Private Shared EP As IPEndPoint
    Private Shared UDPlistener As UdpClient
    Private Shared state As UDP.UdpState
    ''' <summary>
    ''' This is the local port the UdpClient binds to in InitializeEP.
    ''' </summary>
    Private Shared ListenPort As Integer = 30718
    ''' <summary>
    ''' This is the destination port broadcasts are sent to.
    ''' </summary>
    Private Shared BroadcastPort As Integer = 30719

    ''' <summary>
    ''' Use of TCP is recommended. This class uses classic network sockets and is vulnarable to issues with timeout.
    ''' If the timeout is set to a small period, the stream of bytes will be cut off at the end of every timeout.
    ''' If the timeout is set to a large time the polling mechanism is inefficient.
    ''' </summary>
    ''' <remarks></remarks>
    <Obsolete("Use class with caution, on small timeout TCP buffers can be cut off at unspecific lengths")> _
    Public Class Socket_Client

        Private CB As New ConcurrentQueue(Of Byte())
        Private retval() As Byte
        Event NewDataAvailable()

        Private Retstring As String
        Private Client As Socket
        Private _Connected As Boolean = False
        Private _RecieveBuffer(4096) As Byte

        Public ReadOnly Property Available() As Integer
            Get
                Return CB.Count
            End Get
        End Property

        ''' <summary>
        ''' Reads all available data in readqueue 
        ''' </summary>
        ''' <returns>List of bytes</returns>
        ''' <remarks></remarks>

        Public Function Readavailable() As Byte()
            If CB.Count > 0 Then
                CB.TryDequeue(retval)
                Return retval
            End If
            Return Nothing
        End Function

        Public Function Readavailable_string() As String
            If CB.Count > 0 Then
                CB.TryDequeue(retval)
                Return ASCIIEncoding.ASCII.GetString(retval)
            Else
                Return Nothing
            End If
        End Function

        Private Sub AddData(ByVal input() As Byte)
            CB.Enqueue(input)
            RaiseEvent NewDataAvailable()
        End Sub

        Public Function Client_Connect(ByVal IPaddress As IPAddress, ByVal Port As Integer) As Boolean
            Try
                Me.Client = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                Dim remoteEP As New IPEndPoint(IPaddress, Port)
                Client.Connect(remoteEP)
                Dim state As New StateObject()
                state.workSocket = Client
                ' SendTimeout is in milliseconds. A send that times out throws, and Send turns
                ' that into False.
                Client.SendTimeout = 1
                Client.BeginReceive(state.buffer, 0, StateObject.BufferSize, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), state)
                _Connected = True
                Return True
            Catch ex As SocketException
                Return False
            End Try
        End Function

        Public Function Client_Connect(ByVal IPaddress As String, ByVal Port As Integer) As Boolean
            Try
                Me.Client = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                Dim remoteEP As New IPEndPoint(System.Net.IPAddress.Parse(IPaddress), Port)
                Client.Connect(remoteEP)
                Dim state As New StateObject()
                state.workSocket = Client
                Client.SendTimeout = 1
                Client.BeginReceive(state.buffer, 0, StateObject.BufferSize, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), state)
                _Connected = True
                Return True
            Catch ex As SocketException
                Return False
            End Try
        End Function

        Public Function Client_Disconnect() As Boolean
            Client.Disconnect(False)
            Return True
        End Function

        Public Function Send(ByVal S As String) As Boolean
            Try
                If Me.IsConnected = True Then
                    Me.Client.Send(ASCIIEncoding.ASCII.GetBytes(S))
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function Send(ByVal S As Byte()) As Boolean
            Try
                If Me.IsConnected = True Then
                    Me.Client.Send(S)
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function

        ' Receive single byte array from server.
        Private receiveDone As New Threading.ManualResetEvent(False)
        Private response As String = String.Empty
        Private DataBuff(0) As Byte
        Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
            Dim state As StateObject = CType(ar.AsyncState, StateObject)
            Dim client As Socket = state.workSocket
            Dim bytesRead As Integer = client.EndReceive(ar)

            ' A read of zero bytes means the peer closed the connection. No further receive is
            ' started then.
            If bytesRead > 0 Then
                ' There might be more data, so store the data received so far.
                state.sb.Append(ASCIIEncoding.ASCII.GetString(state.buffer, 0, bytesRead))

                ' ReDim allocates a new array for every read, so chunks already queued keep their
                ' contents.
                ReDim DataBuff(bytesRead - 1)
                Array.Copy(state.buffer, DataBuff, bytesRead)
                Me.AddData(DataBuff)
                ' Get the rest of the data. The next receive starts only once this chunk is
                ' copied out of the shared buffer.
                client.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, New AsyncCallback(AddressOf ReceiveCallback), state)
            Else
                ' All the data has arrived; put it in response.
                If state.sb.Length > 1 Then
                    response = state.sb.ToString()
                End If
                ' Signal that all bytes have been received.
                receiveDone.Set()
            End If
        End Sub 'ReceiveCallback

        ''' <summary>
        ''' Checks if a TCP client is connected.
        ''' check the network stream if data is avaible on this stream.
        ''' In case of disconnect this results in an unavailable stream
        ''' </summary>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsConnected

            Get
                Try
                    If _Connected = True Then
                        ' Poll reporting readable with nothing available means the peer closed or
                        ' reset the connection. And evaluates both sides, so Available is read
                        ' even when Poll returns False.
                        Return Not (Client.Poll(1, SelectMode.SelectRead) And Client.Available = 0)
                    End If
                    Return False
                Catch
                    Return False
                End Try
            End Get

        End Property

        ' State object for receiving data from remote device.
        Public Class StateObject
            ' Client socket.
            Public workSocket As Socket = Nothing
            ' Size of receive buffer.
            Public Const BufferSize As Integer = 4096
            ' Receive buffer.
            Public buffer(4096) As Byte
            ' Received data string.
            Public sb As New StringBuilder
        End Class 'StateObject

    End Class

    ''' <summary>
    ''' Class that handles all routines  for a Sick LMS communication over server client type TCP.
    ''' All read operations are performed over a callback method To fill a read buffer.
    ''' The read buffer is accessible over the "ReadNewData" Function.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class TCP_client

        Private _Connection As ConnectionInfo
        Private _ServerAddress As System.Net.IPAddress

        ''' <summary>
        ''' ClientBuffer (CB) queue.
        ''' </summary>
        ''' <remarks></remarks>
        Private CB As New ConcurrentQueue(Of Byte())
        Private retval() As Byte

        Public ReadOnly Property ConnectionActive() As Boolean
            Get
                Return _ConnectionActive
            End Get
        End Property
        ''' <summary>
        ''' This flag is Shared. All TCP_client instances, and the ConnectionInfo objects they
        ''' create, read and write this one flag.
        ''' </summary>
        Private Shared _ConnectionActive As Boolean = False

        ''' <summary>
        ''' Event that gets activated when a new package of data has been put in the 
        ''' </summary>
        ''' <remarks></remarks>
        Event NewDataAvailable()

        Private Retstring As String
        Private P As NetworkInformation.Ping
        Private pr As NetworkInformation.PingReply


        ''' <summary>
        ''' Returns the number of DataPackets in the queue. One Packet can be multiple messages read in 1 datagramm
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Available() As Integer
            Get
                Return CB.Count
            End Get
        End Property
        ''' <summary>
        ''' Reads all available data in readqueue 
        ''' </summary>
        ''' <returns>List of bytes</returns>
        ''' <remarks></remarks>
        Public Function Readavailable_bytes() As Byte()
            ' Returns one queued chunk per call, or Nothing when the queue is empty. Chunks follow
            ' read boundaries, so one chunk may hold part of a telegram or several telegrams.
            If CB.Count > 0 Then
                CB.TryDequeue(retval)
                Return retval
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Reads all available data and returns the string
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Readavailable_string() As String
            If CB.Count > 0 Then
                CB.TryDequeue(retval)
                Return ASCIIEncoding.ASCII.GetString(retval)
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Adds one package of data to the buffer.
        ''' </summary>
        ''' <param name="input"></param>
        ''' <remarks></remarks>
        Private Sub AddData(ByVal input() As Byte)
            CB.Enqueue(input)
            RaiseEvent NewDataAvailable()
        End Sub

        ''' <summary>
        ''' Establishes a connection to the to Sick LMS.
        ''' </summary>
        ''' <param name="IP">IP address</param>
        ''' <param name="port">TCP port</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Function Client_Connect(ByVal IP As IPAddress, ByVal port As Integer) As Boolean
            Try
                P = New NetworkInformation.Ping
                ' A host that does not answer ping is reported as unreachable, and no TCP
                ' connection is tried.
                pr = P.Send(IP)
                If pr.Status <> IPStatus.Success Then
                    Return False
                End If
                ' The constructor catches its own connect failure and leaves the stream Nothing
                ' and the active flag False.
                _Connection = New ConnectionInfo(IP, port, AddressOf InvokeAppendOutput)
                If _Connection.Stream Is Nothing Then Return False
                _Connection.AwaitData()
                _ConnectionActive = True
                Return True
            Catch ex As Exception
                _ConnectionActive = False
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Establishes a connection to the Sick laser analazyer
        ''' </summary>
        ''' <param name="IP">IP address</param>
        ''' <param name="port">TCP port</param>
        ''' <returns>Boolean</returns>
        ''' <remarks>Validity Not tested yet!</remarks>

        Public Function Client_Connect(ByVal IP As String, ByVal port As Integer) As Boolean
            Try
                P = New NetworkInformation.Ping
                pr = P.Send(IP)
                If pr.Status <> IPStatus.Success Then
                    Return False
                End If
                ' IPAddress.Parse accepts only a literal address. A host name throws here, and the
                ' Catch returns False.
                _Connection = New ConnectionInfo(System.Net.IPAddress.Parse(IP), port, AddressOf InvokeAppendOutput)
                If _Connection.Stream Is Nothing Then Return False
                _Connection.AwaitData()
                _ConnectionActive = True
                Return True
            Catch ex As Exception
                _ConnectionActive = False
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Disconnects the connection to the Sick laser analyzer
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>

        Public Function Client_Disconnect() As Boolean
            Try
                _Connection.Close()
                _Connection = Nothing
                _ConnectionActive = False
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Sub InvokeAppendOutput(ByVal message() As Byte)
            ' The queue is filled and NewDataAvailable is raised on the thread that completed the
            ' read, not the caller's thread.
            AppendOutput(message)
        End Sub


        ''' <summary>
        ''' Sends an ssddd command to the Sick LMS.
        ''' </summary>
        ''' <param name="Message">String to send</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>

        Public Function SendString(ByVal Message As String) As Boolean
            Try
                ' Returns False when the connection is down and nothing was written. When
                ' _Connection is Nothing, the Else branch dereferences it and the Catch returns
                ' False.
                If _Connection IsNot Nothing AndAlso _Connection.Client.Connected AndAlso _Connection.Stream IsNot Nothing Then
                    Dim bytesToWrite() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(Message)
                    _Connection.Stream.Write(bytesToWrite, 0, bytesToWrite.Length)
                Else
                    If _Connection.Client.Connected = False Then
                        _ConnectionActive = False
                    End If
                    Return False
                End If
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Sends an ssddd command to the Sick LMS
        ''' </summary>
        ''' <param name="Message">String to send</param>
        ''' <param name="FramingType">Determines type of framing. Options are no framing, STX ETX and Cola-B framing</param>
        ''' <example>An ssddd command is deviced to be framed with STX ETX.
        ''' This call to the method would look as follows: 
        ''' <code>SendString(TEST,EtherNetInterface.FramingTypes.Stx_Etx)</code></example>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Enum FramingTypes
            none
            Stx_Etx
            ColaB_Binairy
        End Enum
        Public Function SendString(ByVal Message As String, ByVal FramingType As FramingTypes) As Boolean

            Try
                ' Same return rule as the unframed overload. A FramingType outside the three enum
                ' values writes nothing and still returns True.
                If _Connection IsNot Nothing AndAlso _Connection.Client.Connected AndAlso _Connection.Stream IsNot Nothing Then
                    Dim bytesToWrite() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(Message)
                    If FramingType = FramingTypes.none Then
                        _Connection.Stream.Write(bytesToWrite, 0, bytesToWrite.Length)
                    ElseIf FramingType = FramingTypes.Stx_Etx Then
                        bytesToWrite = _Create_STXETX_Framing(bytesToWrite)
                        _Connection.Stream.Write(bytesToWrite, 0, bytesToWrite.Length)
                    ElseIf FramingType = FramingTypes.ColaB_Binairy Then
                        bytesToWrite = _Create_ColaB_Framing(bytesToWrite)
                        _Connection.Stream.Write(bytesToWrite, 0, bytesToWrite.Length)
                    End If
                Else
                    If _Connection.Client.Connected = False Then
                        _ConnectionActive = False
                    End If
                    Return False
                End If
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Sends a byte array.
        ''' </summary>
        ''' <param name="Message">Byte array to send</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Function SendString(ByVal Message As Byte()) As Boolean
            Try
                If _Connection IsNot Nothing AndAlso _Connection.Client.Connected AndAlso _Connection.Stream IsNot Nothing Then
                    _Connection.Stream.Write(Message, 0, Message.Length)
                Else
                    If _Connection.Client.Connected = False Then
                        _ConnectionActive = False
                    End If
                    Return False
                End If
                Return True
            Catch
                Return False
            End Try
        End Function

        Private buffer() As Byte
        Private TempBytes() As Byte
        Private RetBytes() As Byte
        Private TelegramBytes() As Byte
        Private Dlen As Integer
        Private DLenBytes() As Byte
        Private CRC As Byte

        ''' <summary>
        ''' Send byte array with framing.
        ''' </summary>
        ''' <param name="Message">Byte array to send</param>
        ''' <param name="FramingType">Determines type of framing. Options are no framing, STX ETX and Cola-B framing</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Function SendString(ByVal Message As Byte(), ByVal FramingType As FramingTypes) As Boolean
            Try

                If _Connection IsNot Nothing AndAlso _Connection.Client.Connected AndAlso _Connection.Stream IsNot Nothing Then
                    ' Both framing helpers build a new array, so the caller's Message is left
                    ' unchanged.
                    buffer = Message
                    If FramingType = FramingTypes.none Then

                        _Connection.Stream.Write(buffer, 0, buffer.Length)
                    ElseIf FramingType = FramingTypes.Stx_Etx Then
                        buffer = _Create_STXETX_Framing(buffer)
                        _Connection.Stream.Write(buffer, 0, buffer.Length)
                    ElseIf FramingType = FramingTypes.ColaB_Binairy Then
                        buffer = _Create_ColaB_Framing(buffer)
                        _Connection.Stream.Write(buffer, 0, buffer.Length)

                    End If
                Else
                    If _Connection.Client.Connected = False Then
                        _ConnectionActive = False
                    End If
                    Return False
                End If
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The ReDim upper bound of Length + 1 gives Length + 2 elements: STX at index 0, the
        ''' payload from index 1, and ETX last. The two payload bytes 41 42 become 02 41 42 03.
        ''' </summary>
        Private Function _Create_STXETX_Framing(ByVal Input() As Byte) As Byte()
            ReDim TempBytes(Input.Length + 1)
            TempBytes(0) = 2 'STX
            Input.CopyTo(TempBytes, 1)
            TempBytes(TempBytes.Length - 1) = 3 'ETX
            Return TempBytes
        End Function

        ''' <summary>
        ''' Cola-B layout: four 0x02 bytes, then the payload length as four bytes with the most
        ''' significant first, then the payload, then one XOR checksum byte. The ReDim upper bound
        ''' of Dlen + 8 gives Dlen + 9 elements. A 3-byte payload becomes 12 bytes, with length
        ''' bytes 00 00 00 03.
        ''' </summary>
        Private Function _Create_ColaB_Framing(ByVal Input() As Byte) As Byte()
            TelegramBytes = Input
            Dlen = Input.Length
            ReDim RetBytes(Dlen + 4 + 4)
            CRC = Calc_CRC(TelegramBytes)
            RetBytes(0) = 2
            RetBytes(1) = 2
            RetBytes(2) = 2
            RetBytes(3) = 2
            ' BitConverter returns the bytes in host order. On a little-endian machine the reverse
            ' puts the most significant length byte first, so a length of 300 is sent as 00 00 01
            ' 2C.
            DLenBytes = BitConverter.GetBytes(Dlen)
            Array.Reverse(DLenBytes)
            Array.Copy(DLenBytes, 0, RetBytes, 4, 4)
            Array.Copy(TelegramBytes, 0, RetBytes, 8, TelegramBytes.Length)
            RetBytes(RetBytes.Length - 1) = CRC
            Return RetBytes
        End Function

        ''' <summary>
        ''' The checksum is the XOR of every payload byte, so 01 02 04 gives 07. An empty payload
        ''' returns 0. The result is also left in the CRC field.
        ''' </summary>
        Private Function Calc_CRC(ByVal Bytes() As Byte) As Byte
            If Bytes.Length > 0 Then
                CRC = Bytes(0)
                For n As Integer = 1 To Bytes.Length - 1
                    CRC = CRC Xor Bytes(n)
                Next
                Return CRC
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Method that will be evoked on a receive callback. Appends received data to the readbuffer in a threadsafe way.
        '''
        ''' </summary>
        ''' <param name="message">Part or whole data package</param>
        ''' <remarks></remarks>
        Private Sub AppendOutput(ByVal message As Byte())
            Me.AddData(message)
        End Sub


        ''' <summary>
        ''' Class that contains client information such as readbuffer etc. Also methods of polling the data.
        ''' </summary>
        ''' <remarks></remarks>
        Private Class ConnectionInfo
            ''' <summary>
            ''' Owns one TcpClient and its stream for TCP_client. It runs the receive loop and hands
            ''' every chunk read to the append delegate.
            ''' </summary>
            Private _AppendMethod As Action(Of Byte())

            Public ReadOnly Property AppendMethod() As Action(Of Byte())
                Get
                    Return _AppendMethod
                End Get
            End Property

            ''' <summary>
            ''' TCP network client
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property Client() As TcpClient
                Get
                    Return _Client
                End Get
            End Property
            Private _Client As TcpClient

            Public ReadOnly Property Stream() As NetworkStream
                Get
                    Return _Stream
                End Get
            End Property
            Private _Stream As NetworkStream

            Public ReadOnly Property LastReadLength() As Integer
                Get
                    Return _LastReadLength
                End Get
            End Property
            Private _LastReadLength As Integer

            ''' <summary>
            ''' An upper bound of 65535 gives 65536 bytes. A longer burst arrives as several queue
            ''' entries.
            ''' </summary>
            Private _Buffer(65535) As Byte

            Public Sub New(ByVal address As System.Net.IPAddress, ByVal port As Integer, ByVal append As Action(Of Byte()))
                Try
                    _AppendMethod = append
                    _Client = New TcpClient
                    _Client.ReceiveTimeout = 25
                    _Client.Connect(address, port)
                    _Stream = _Client.GetStream()

                    _ConnectionActive = True
                Catch
                    _ConnectionActive = False
                End Try
            End Sub

            ''' <summary>
            ''' Clears the buffer and starts one asynchronous read. DoReadData starts the next read
            ''' itself, so the loop runs until the stream is cleared, the device closes the
            ''' connection or a read fails.
            ''' </summary>
            Public Sub AwaitData()
                If _Stream IsNot Nothing Then
                    Array.Clear(_Buffer, 0, _Buffer.Length)
                    _Stream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf DoReadData, Me)
                End If
            End Sub

            Public Sub Close()
                If _Client IsNot Nothing Then
                    _Client.Close()
                End If
                ' Clearing the fields makes the pending read's callback skip EndRead, which ends
                ' the loop.
                _Client = Nothing
                _Stream = Nothing
            End Sub

            ''' <summary>
            ''' Callback method that does the actual readinf of bytes from the stream.
            ''' </summary>
            ''' <param name="result"></param>
            ''' <remarks></remarks>
            Private Sub DoReadData(ByVal result As IAsyncResult)

                Dim info = DirectCast(result.AsyncState, ConnectionInfo)
                Try
                    If info._Stream IsNot Nothing AndAlso info._Stream.CanRead Then
                        info._LastReadLength = info._Stream.EndRead(result)
                        If info._LastReadLength > 0 Then
                            ' Copies exactly the bytes read into a fresh array. The queued chunk
                            ' therefore stays intact when the buffer is cleared for the next read.
                            Dim _ReadBytes(info._LastReadLength - 1) As Byte
                            Array.Copy(info._Buffer, _ReadBytes, info._LastReadLength)
                            info._AppendMethod.Invoke(_ReadBytes)
                            info.AwaitData()
                        Else
                            ' A read of zero bytes means the device closed the connection. The
                            ' shared active flag is cleared, and no further read is started.
                            _ConnectionActive = False
                        End If
                    End If
                Catch ex As Exception
                    ' -1 marks a failed read. The shared active flag is cleared, and no further
                    ' read is started.
                    info._LastReadLength = -1
                    _ConnectionActive = False
                End Try

            End Sub

        End Class

    End Class


    ''' <summary>
    ''' TCP serversocket implementation For reading multiple sockets over Ethernet.
    ''' </summary>
    ''' <remarks></remarks>

    Public Class TCP_server

        Private _ActiveConnections As Integer = 0
        Private ActiveClientArray() As ConnectedClient
        Private _ActiveClients As New List(Of ConnectedClient)
        Private _Listener As TcpListener
        Private _Connections As New List(Of ConnectionInfo)
        Private _ConnectionMonitor As Task


        Public ReadOnly Property ActiveConnections() As Integer
            Get
                Return _ActiveConnections
            End Get

        End Property

        Public ReadOnly Property GetActiveClients() As ConnectedClient()
            Get
                Return ActiveClientArray
            End Get
        End Property

        Public Structure ConnectedClient
            Public IPadd As System.Net.IPAddress
            Public RemotePort As Integer
        End Structure

        Public Event ActiveClientsChanged()
        Public Event NewDataAvailable()

        Public ReadOnly Property ConnectionActive() As Boolean
            Get
                Return _ServerActive
            End Get
        End Property
        Private _ServerActive As Boolean

        ' people will most likely want to be informed whenever items are added to the log

        '-------------------buffer-----------------------------

        Private CB As New ConcurrentQueue(Of ClientMessage)

        ''' <summary> 
        ''' Returns the number of DataPackets in the queue. One Packet can be multiple messages read in 1 datagramm
        ''' </summary>
        ''' <value></value> 
        ''' <returns></returns> 
        ''' <remarks></remarks> 
        Public ReadOnly Property available() As Integer
            Get
                Return CB.Count
            End Get
        End Property


        Private Retval As ClientMessage


        ''' <summary> 
        ''' Reads all available data in readqueue. 
        ''' </summary> 
        ''' <returns>List of bytes</returns>
        ''' <remarks></remarks> 

        Public Function Readavailable() As ClientMessage

            ' When the queue is empty the function ends without Return. It then gives a default
            ' ClientMessage whose ip and Message are Nothing.
            If CB.Count > 0 Then
                CB.TryDequeue(Retval)
                Return Retval
            End If

        End Function

        ''' <summary> 
        ''' Reads all available data in readqueue 
        ''' </summary> 
        ''' <returns>List of bytes</returns>
        ''' <remarks></remarks> 
        Public Function Readavailable_string() As String
            ' Only the payload is decoded. The sender's address and port are dropped.
            If CB.Count > 0 Then
                CB.TryDequeue(Retval)
                Return Text.ASCIIEncoding.ASCII.GetString(Retval.Message)
            Else
                Return Nothing
            End If
        End Function

        Private Sub AddData(ByVal input As ClientMessage)
            CB.Enqueue(input)
            RaiseEvent NewDataAvailable()
        End Sub

        Public Structure ClientMessage
            Public ip As System.Net.IPAddress
            Public port As Integer
            Public Message() As Byte
        End Structure
        '------------------------------------------------------

        Public Function Server_start(ByVal Port As Integer, Optional ByVal RebootServer As Boolean = True) As Boolean
            Try
                Trace.WriteLine("start server by Sam")
                ' A second start while a listener exists builds a new listener only when
                ' RebootServer is True. Otherwise it returns False.
                If _Listener Is Nothing Then
                    _Listener = New TcpListener(IPAddress.Any, Port)
                    _Listener.Start()

                    Try
                        Trace.WriteLine("test start initial loop")
                        ' DoMonitorConnections takes no parameter. The MonitorInfo passed here is
                        ' reached through _ConnectionMonitor.AsyncState by the monitor, the accept
                        ' callback, Server_Send and UpdateActiveConnections, so accepting starts
                        ' only after the task is assigned. LongRunning asks the scheduler for a
                        ' dedicated thread for the endless poll loop.
                        _ConnectionMonitor = New Task(AddressOf DoMonitorConnections,
                                                     New MonitorInfo(_Listener, _Connections),
                                                     TaskCreationOptions.LongRunning)
                        _ConnectionMonitor.Start()
                    Catch ex As Exception
                        Trace.WriteLine(ex)
                    End Try
                    ListenForNewClient()
                    _ServerActive = True
                    Return True
                Else
                    If RebootServer Then
                        Try
                            ' The running monitor is cancelled and its listener stopped, which
                            ' frees the port; that monitor then closes the old clients. The new
                            ' monitor gets a connection list of its own.
                            DirectCast(_ConnectionMonitor.AsyncState, MonitorInfo).Cancel = True
                            _Listener.Stop()
                            _Connections = New List(Of ConnectionInfo)
                            _Listener = Nothing
                            _Listener = New TcpListener(IPAddress.Any, Port)
                            _Listener.Start()
                            Try
                                Trace.WriteLine("test rebootserver loop")
                                _ConnectionMonitor = New Task(AddressOf DoMonitorConnections,
                                                             New MonitorInfo(_Listener, _Connections),
                                                             TaskCreationOptions.LongRunning)
                                _ConnectionMonitor.Start()
                            Catch ex As Exception
                                Trace.WriteLine(ex)
                            End Try
                            ListenForNewClient()
                            Return True
                        Catch
                            Return False
                        End Try
                    Else
                        Return False
                    End If


                End If
            Catch ex As SocketException
                Return False
            Catch
                Return False
            End Try
        End Function

        Public Function Server_stop() As Boolean

            Try
                If _Listener IsNot Nothing Then
                    ' Cancel is set before the listener stops. The pending accept completes when
                    ' the listener stops, and with Cancel already set DoAcceptClient neither
                    ' registers it nor starts another accept. The monitor loop then exits and
                    ' closes every client.
                    DirectCast(_ConnectionMonitor.AsyncState, MonitorInfo).Cancel = True
                    _Listener.Stop()
                    _Listener = Nothing
                    _ServerActive = False
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try

        End Function

        Public Sub Server_Send(ByVal message As String, Optional ByVal Cl As ConnectedClient = Nothing)

            ' A ConnectedClient left at its default has RemotePort 0, which selects sending to
            ' every connected client.
            If Cl.RemotePort = 0 Then 'no specified client is used
                '  try sends to all clients
                Dim dataToSend() As Byte = Text.ASCIIEncoding.ASCII.GetBytes(message)

                Dim Info As MonitorInfo = DirectCast(_ConnectionMonitor.AsyncState, MonitorInfo)
                ' The lock keeps an accepted client from being added while the loop runs.
                SyncLock Info.Connections
                    For Each cInfo As ConnectionInfo In Info.Connections
                        If cInfo.Client.Connected Then
                            cInfo.Client.GetStream().Write(dataToSend, 0, dataToSend.Length)
                        Else

                        End If
                    Next
                End SyncLock
            Else 'use of specified client (sending targeted is faster)
                Dim dataToSend() As Byte = Text.ASCIIEncoding.ASCII.GetBytes(message)

                Dim Info As MonitorInfo = DirectCast(_ConnectionMonitor.AsyncState, MonitorInfo)
                ' A client's position in _ActiveClients is used as its position in
                ' Info.Connections, so both lists must keep the same order. An index of -1, or one
                ' beyond the connection list, sends nothing.
                Dim Index As Integer = _ActiveClients.IndexOf(Cl)
                If Index <= (Info.Connections.Count - 1) And Index > -1 Then
                    If Info.Connections(Index).Client.Connected Then
                        Info.Connections(Index).Client.GetStream().Write(dataToSend, 0, dataToSend.Length)
                    End If
                End If
            End If

        End Sub

        Public Sub Server_Send(ByVal message() As Byte, Optional ByVal Cl As ConnectedClient = Nothing)
            ' Same rule as the string overload: RemotePort 0 sends to every connected client.
            If Cl.RemotePort = 0 Then 'not specified client use post all data
                Dim Info As MonitorInfo = DirectCast(_ConnectionMonitor.AsyncState, MonitorInfo)
                SyncLock Info.Connections
                    For Each cInfo As ConnectionInfo In Info.Connections
                        If cInfo.Client.Connected Then
                            cInfo.Client.GetStream().Write(message, 0, message.Length)
                        Else

                        End If
                    Next
                End SyncLock
            Else
                Dim Info As MonitorInfo = DirectCast(_ConnectionMonitor.AsyncState, MonitorInfo)
                Dim Index As Integer = _ActiveClients.IndexOf(Cl)
                If Index <= (Info.Connections.Count - 1) And Index > -1 Then
                    If Info.Connections(Index).Client.Connected Then
                        Info.Connections(Index).Client.GetStream().Write(message, 0, message.Length)
                    Else

                    End If
                End If
            End If
        End Sub

        Private Sub ListenForNewClient()
            Dim info As New ConnectionInfo(_Listener)
            _Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, info)
        End Sub

        ''' <summary>
        ''' Each accepted client is added to the shared list first. Its read loop starts only after
        ''' the active client list has been refreshed.
        ''' </summary>
        Private Sub DoAcceptClient(ByVal result As IAsyncResult)
            Dim Info As MonitorInfo = DirectCast(_ConnectionMonitor.AsyncState, MonitorInfo)
            Dim connectionInfo = DirectCast(result.AsyncState, ConnectionInfo)
            ' The accept of a listener that a restart replaced completes when that listener stops;
            ' it belongs to no running monitor.
            If Info.Listener Is connectionInfo.Listener AndAlso Not Info.Cancel Then
                connectionInfo.AcceptClient(result)
                SyncLock Info.Connections
                    Info.Connections.Add(connectionInfo)
                End SyncLock
                ' Accepting again right away lets the next client connect while this one is being
                ' set up.
                ListenForNewClient()
                Dim RemoteEP As IPEndPoint = CType(connectionInfo.Client.Client.RemoteEndPoint, IPEndPoint)
                Trace.WriteLine("New Client at: " + RemoteEP.Address.ToString + ":" + RemoteEP.Port.ToString)
                UpdateActiveConnections()

                connectionInfo.AwaitData()
            End If
        End Sub
        ''' <summary>
        ''' Passed as the monitor task's state. Cancel is the only stop signal for the monitor loop
        ''' and the accept chain. Connections is the same list object as the server's _Connections.
        ''' </summary>
        Private Class MonitorInfo
            Public Property Cancel() As Boolean
                Get
                    Return _Cancel
                End Get
                Set(ByVal value As Boolean)
                    _Cancel = value
                End Set
            End Property
            Private _Cancel As Boolean

            Public ReadOnly Property Connections() As List(Of ConnectionInfo)
                Get
                    Return _Connections
                End Get
            End Property
            Private _Connections As List(Of ConnectionInfo)

            Public ReadOnly Property Listener() As TcpListener
                Get
                    Return _Listener
                End Get
            End Property
            Private _Listener As TcpListener

            Public Sub New(ByVal tcpListener As TcpListener, ByVal connectionInfoList As List(Of ConnectionInfo))
                Me._Listener = tcpListener
                Me._Connections = connectionInfoList
            End Sub
        End Class

        ''' <summary>
        ''' Runs on its own task until MonitorInfo.Cancel is set. Each pass drains every
        ''' connection's byte queue into one ClientMessage tagged with the sender's address and
        ''' port, so one message can hold several reads.
        ''' </summary>
        Private Sub DoMonitorConnections()
            Try
                Dim Info As MonitorInfo = DirectCast(_ConnectionMonitor.AsyncState, MonitorInfo)


                Do

                    Try
                        Dim closedConnectionsList As New List(Of ConnectionInfo)()
                        ' The pass walks a copy, because clients are added to the list meanwhile.
                        Dim Connections() As ConnectionInfo
                        SyncLock Info.Connections
                            Connections = Info.Connections.ToArray
                        End SyncLock

                        For Each cInfo As ConnectionInfo In Connections
                            Try

                                ' RemoteEndPoint is read before the Connected check. A socket that
                                ' throws here lands in the Catch and is dropped as closed.
                                Dim RemoteEP As IPEndPoint = CType(cInfo.Client.Client.RemoteEndPoint, IPEndPoint)
                                If cInfo.Client.Connected Then

                                    If cInfo.DataQueue.Count > 0 Then

                                        Trace.WriteLine("Current Client at: " + RemoteEP.Address.ToString + ":" + RemoteEP.Port.ToString)
                                        Trace.WriteLine("In buffer" & cInfo.DataQueue.Count & " Bytes")

                                        Dim DataList As New List(Of Byte)


                                        ' Everything queued so far for this connection is taken at
                                        ' once. Message boundaries from the peer are not kept. The
                                        ' read callback fills the queue under the same lock.
                                        SyncLock cInfo.DataQueue
                                            While cInfo.DataQueue.Count > 0
                                                DataList.Add(cInfo.DataQueue.Dequeue)
                                            End While
                                        End SyncLock


                                        'dump this data in a callback or in a buffer here. Needs to be smart for multi client scenario.
                                        Dim message As New ClientMessage

                                        If DataList.Count > 0 Then
                                            message.ip = RemoteEP.Address
                                            message.port = RemoteEP.Port
                                            message.Message = DataList.ToArray
                                            AddData(message)
                                        End If

                                    Else


                                    End If
                                Else

                                    closedConnectionsList.Add(cInfo)
                                End If
                            Catch ex As Exception
                                Trace.WriteLine(ex)
                                closedConnectionsList.Add(cInfo)
                            End Try
                        Next

                        ' Closed connections are removed only after the For Each ends, because
                        ' changing a List while enumerating it throws InvalidOperationException.
                        If closedConnectionsList.Count > 0 Then
                            SyncLock Info.Connections
                                Do While closedConnectionsList.Count > 0
                                    Info.Connections.Remove(closedConnectionsList(0))
                                    closedConnectionsList.RemoveAt(0)
                                Loop
                            End SyncLock
                            UpdateActiveConnections()
                        End If

                        ' This waits on the monitor's own task, which cannot finish while it is
                        ' running, so the call acts as a pause of about 1 ms between polling
                        ' passes.
                        _ConnectionMonitor.Wait(1)
                    Catch ex As Exception
                        Trace.WriteLine(ex)

                    End Try
                Loop Until Info.Cancel
                For Each cInfo As ConnectionInfo In Info.Connections
                    cInfo.Client.Close()
                    Trace.WriteLine("CLient close")
                Next
                Info.Connections.Clear()

                UpdateActiveConnections()

            Catch ex As Exception
                Trace.WriteLine(ex)
            End Try

        End Sub


        ''' <summary>
        ''' Rebuilds ActiveClientArray from the connections that pass the send probe and still
        ''' report Connected, then raises ActiveClientsChanged.
        ''' </summary>
        Private Sub UpdateActiveConnections()
            _ActiveConnections = _Connections.Count


            Dim ActiveClientsTemp As List(Of ConnectedClient) = New List(Of ConnectedClient)
            Dim ActiveClientTemp As New ConnectedClient

            Dim Info As MonitorInfo = DirectCast(_ConnectionMonitor.AsyncState, MonitorInfo)
            ' One update at a time, so the newest connection list is the one written last. The loop
            ' walks a copy: dead connections are removed from the list itself, and other threads
            ' add to it meanwhile.
            SyncLock Info.Connections
            For Each cInfo As ConnectionInfo In Info.Connections.ToArray
                Try
                    'find out if the client was disconnected
                    Dim socket As Socket = cInfo.Client.Client
                    Dim blockingState As Boolean = socket.Blocking

                    ' A zero-byte non-blocking send probes the socket. WSAEWOULDBLOCK still counts
                    ' as connected; any other error means the peer is gone. The previous blocking
                    ' mode is restored in Finally whatever happens.
                    Try
                        Dim tmp(0) As Byte
                        socket.Blocking = False
                        socket.Send(tmp, 0, SocketFlags.None)
                    Catch e As SocketException
                        ' 10035 == WSAEWOULDBLOCK
                        If Not e.NativeErrorCode.Equals(10035) Then
                            Trace.WriteLine("Disconnected: error code: " & e.NativeErrorCode)
                            Info.Connections.Remove(cInfo)
                        End If
                    Finally
                        socket.Blocking = blockingState
                    End Try

                    If cInfo.Client.Connected Then


                        Dim RemoteEP As IPEndPoint = CType(cInfo.Client.Client.RemoteEndPoint, IPEndPoint)
                        ActiveClientTemp.IPadd = RemoteEP.Address
                        ActiveClientTemp.RemotePort = RemoteEP.Port

                        ' ConnectedClient is a Structure, so Add stores a copy, and one variable
                        ' can be refilled for every connection.
                        ActiveClientsTemp.Add(ActiveClientTemp)
                        Trace.WriteLine("Current active client :" + RemoteEP.Address.ToString + ":" + RemoteEP.Port.ToString)
                    Else

                        Info.Connections.Remove(cInfo)
                    End If

                Catch ex As Exception
                    Trace.WriteLine(ex)
                    Info.Connections.Remove(cInfo)
                End Try
            Next

            ' This replaces the raw list count taken at the start with the number of clients that
            ' passed the checks.
            _ActiveConnections = ActiveClientsTemp.Count
            ActiveClientArray = ActiveClientsTemp.ToArray
            _ActiveClients = ActiveClientsTemp
            End SyncLock
            RaiseEvent ActiveClientsChanged()

        End Sub

        ''' <summary>
        ''' One instance is created per accept attempt, before any client exists. AcceptClient fills
        ''' in the client and stream; after that, reads go into DataQueue until the connection
        ''' closes.
        ''' </summary>
        Private Class ConnectionInfo

            Public ReadOnly Property Listener() As TcpListener
                Get
                    Return _Listener
                End Get
            End Property
            Private _Listener As TcpListener

            Public ReadOnly Property Client() As TcpClient
                Get
                    Return _Client
                End Get
            End Property
            Private _Client As TcpClient

            Public ReadOnly Property Stream() As NetworkStream
                Get
                    Return _Stream
                End Get
            End Property
            Private _Stream As NetworkStream

            Public ReadOnly Property DataQueue() As Queue(Of Byte)
                Get
                    Return _DataQueue
                End Get
            End Property
            Private _DataQueue As Queue(Of Byte)


            Public ReadOnly Property LastReadLength() As Integer
                Get
                    Return _LastReadLength
                End Get
            End Property
            Private _LastReadLength As Integer
            ''' <summary>
            ''' An upper bound of 1024 gives 1025 bytes, so one read delivers at most 1025 bytes to
            ''' DataQueue.
            ''' </summary>
            Private _Buffer(1024) As Byte

            Public Sub New(ByVal tcpListener As TcpListener)
                _Listener = tcpListener
                _DataQueue = New Queue(Of Byte)
            End Sub

            Public Sub AcceptClient(ByVal result As IAsyncResult)
                _Client = _Listener.EndAcceptTcpClient(result)
                If _Client IsNot Nothing AndAlso _Client.Connected Then
                    _Stream = _Client.GetStream()
                End If

            End Sub

            Public Sub AwaitData()
                _Stream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf DoReadData, Me)
            End Sub

            ''' <summary>
            ''' adds databytes to the datalist
            ''' </summary>
            ''' <param name="result"></param>
            ''' <remarks></remarks>
            Private Sub DoReadData(ByVal result As IAsyncResult)
                Dim Info = DirectCast(result.AsyncState, ConnectionInfo)
                Try
                    If Info IsNot Nothing AndAlso Info.Stream IsNot Nothing AndAlso Info.Stream.CanRead Then
                        Info._LastReadLength = Info.Stream.EndRead(result)
                        If Info._LastReadLength > 0 Then

                            Dim RemoteEP As IPEndPoint = CType(Info.Client.Client.RemoteEndPoint, IPEndPoint)
                            Trace.WriteLine(RemoteEP.Address)
                            Trace.WriteLine("in stream buffer" & Info._LastReadLength & " Bytes")

                        End If

                        ' Copies the bytes of this read into the connection's queue, which the
                        ' monitor task drains under the same lock.
                        SyncLock Info._DataQueue
                            For n As Integer = 0 To _LastReadLength - 1
                                Info._DataQueue.Enqueue(Info._Buffer(n))
                            Next
                        End SyncLock
                        If Info._LastReadLength > 0 Then
                            Info.AwaitData()
                        Else
                            ' A read of zero bytes means the peer closed the connection. The client
                            ' is closed, so the monitor sees it as disconnected and drops it.
                            Info.Client.Close()
                        End If
                    Else
                        ' The stream is missing or unreadable, so the client is closed. The
                        ' monitor then sees it as disconnected and drops it.
                        Trace.WriteLine("info client close on read")
                        Info.Client.Close()
                    End If
                Catch ex As Exception
                    Trace.WriteLine(ex)
                    ' -1 marks a failed read. No further read is started for this connection.
                    Info._LastReadLength = -1
                End Try

            End Sub

            Private Sub SendMessage(ByVal message As String)
                If _Stream IsNot Nothing Then
                    Dim dat As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(message)
                    Stream.Write(dat, 0, dat.Length)
                End If
            End Sub
        End Class

    End Class

    Public Class UDP

        ''' <summary>
        ''' This queue is Shared, so all UDP instances fill and drain one queue.
        ''' </summary>
        Private Shared CB As New ConcurrentQueue(Of Byte())
        Private retval() As Byte

        Private _udp_started As Boolean = False
        Public ReadOnly Property UDP_Started() As Boolean
            Get
                Return _udp_started
            End Get
        End Property
        '-------------------Events-----------------------------
        ' people will most likely want to be informed whenever items are added to the log
        Event NewDataAvailable()

        '------------------Methodes----------------------------


        ''' <summary>
        ''' Opens series of stream readers for UDP
        ''' </summary>
        ''' <param name="Destinationport"></param>
        ''' <param name="Localport"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function UDP_open(ByVal Destinationport As Integer, ByVal Localport As Integer) As Boolean
            ' Both settings are shared by all instances.
            If Not (BroadcastPort = Destinationport) Or Not (ListenPort = Localport) Then
                ListenPort = Localport
                BroadcastPort = Destinationport
            End If
            _udp_started = True
            Return Me.InitializeEP()
        End Function

        ''' <summary>
        ''' Closes UDP connection.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>

        Public Function UDP_Close()
            Try
                If UDPlistener IsNot Nothing Then
                    UDPlistener.Close()
                End If
                UDPlistener = Nothing
                _udp_started = False
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Sends a bytearray to broadcast adres
        ''' </summary>
        ''' <param name="Messagebytes">Bytes to send</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Send_BroadcastMessage(ByVal Messagebytes() As Byte)
            If EP Is Nothing Then
                If InitializeEP() = False Then
                    Return False
                End If
            End If

            Try
                UDPlistener.Send(Messagebytes, Messagebytes.Length, EP)
                Return True
            Catch
                ' Makes one retry: after 100 ms the socket is rebuilt and the send repeated. An
                ' exception on the retry is not caught here.
                System.Threading.Thread.Sleep(100)
                If InitializeEP() Then
                    UDPlistener.Send(Messagebytes, Messagebytes.Length, EP)
                    Return True
                Else
                    Return False
                End If
            End Try
        End Function

        ''' <summary>
        ''' Sends message to UDP broadcast address.
        ''' </summary>
        ''' <param name="Message">String to send</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Send_BroadcastMessage(ByVal Message As String)
            If EP Is Nothing Then
                If InitializeEP() = False Then
                    Return False
                End If
            End If

            Try
                ' ASCII gives one byte per character, so Message.Length equals the byte count.
                UDPlistener.Send(ASCIIEncoding.ASCII.GetBytes(Message), Message.Length, EP)
                Return True
            Catch
                System.Threading.Thread.Sleep(100)
                If InitializeEP() Then
                    UDPlistener.Send(ASCIIEncoding.ASCII.GetBytes(Message), Message.Length, EP)
                    Return True
                Else
                    Return False
                End If
            End Try
        End Function

        ''' <summary>
        ''' Creates the UDP broadcast address
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function InitializeEP() As Boolean
            Try
                If UDPlistener IsNot Nothing Then
                    UDPlistener.Close()
                    UDPlistener = Nothing
                End If
                ' The previous client is closed first so its local port is free again. Binding a
                ' port that is already in use throws, and the function returns False.
                UDPlistener = New UdpClient(ListenPort)

                EP = New IPEndPoint(IPAddress.Broadcast, BroadcastPort)
                state = New UdpState(UDPlistener, EP)
                ' The receive loop runs on the same socket that sends, so anything addressed to
                ' the local port is queued.
                UDPlistener.BeginReceive(AddressOf DataReceived, state)
                Return True
            Catch ex As SocketException
                Return False
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Data receive Callback for UDP
        ''' </summary>
        ''' <param name="ar"></param>
        ''' <remarks></remarks>
        Private Sub DataReceived(ByVal ar As IAsyncResult)
            Try
                Dim c As UdpClient = CType(ar.AsyncState, UdpState).c
                Dim e As IPEndPoint = CType(ar.AsyncState, UdpState).e
                ' EndReceive writes the sender's endpoint into the local e, not the one held in
                ' UdpState. After UDP_Close, EndReceive throws, and the empty Catch ends the loop
                ' without starting another receive.
                Dim receivedBytes() As Byte = c.EndReceive(ar, e)
                AddData(receivedBytes)
                c.BeginReceive(New AsyncCallback(AddressOf DataReceived), ar.AsyncState)
            Catch ex As Exception

            End Try
        End Sub


        Private Sub AddData(ByVal input() As Byte)
            CB.Enqueue(input)
            RaiseEvent NewDataAvailable()
        End Sub

        ''' <summary>
        ''' Returns the number of DataPackets in the queue. One Packet can be multiple messages read in 1 datagramm
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property available() As Integer
            Get
                Return CB.Count
            End Get
        End Property
        ''' <summary>
        ''' Reads all available data in readqueue 
        ''' </summary>
        ''' <returns>List of bytes</returns>
        ''' <remarks></remarks>

        Public Function Readavailable() As Byte()
            If CB.Count > 0 Then
                CB.TryDequeue(retval)
                Return retval


            Else
                Return Nothing
            End If

        End Function

        Public Function Readavailable_string() As String

            If CB.Count > 0 Then

                CB.TryDequeue(retval)
                Return Text.ASCIIEncoding.ASCII.GetString(retval)
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Stores the state of a udp client/endpoint
        ''' </summary>
        ''' <remarks></remarks>
        Friend Class UdpState
            Friend Sub New(ByVal c As UdpClient, ByVal e As IPEndPoint)
                Me.c = c
                Me.e = e
            End Sub
            Friend c As UdpClient
            Friend e As IPEndPoint
        End Class

    End Class

    ''' <summary>
    ''' A plain record for one adapter, filled in by GetNICs.
    ''' </summary>
    Public Class NICinfo

        ''' <summary>
        ''' Networkcard name
        ''' </summary>
        ''' <remarks></remarks>
        Public Adaptername As String

        ''' <summary>
        ''' Assigned IP address
        ''' </summary>
        ''' <remarks></remarks>
        Public IPaddress As String

        ''' <summary>
        ''' hardware address of the NIC (MAC adress)
        ''' </summary>
        ''' <remarks></remarks>
        Public MACaddress As String

        ''' <summary>
        ''' Ethernet, Wireless LAN Etc.
        ''' </summary>
        ''' <remarks></remarks>
        Public NICtype As String

        ''' <summary>
        ''' True if NIC is set to use DHCP
        ''' </summary>
        ''' <remarks></remarks>
        Public DHCPenabled As Boolean

        ''' <summary>
        ''' True if cable is connected
        ''' </summary>
        ''' <remarks></remarks>
        Public AdapterActive As Boolean

        ''' <summary>
        ''' Speed in bits per second.
        ''' </summary>
        ''' <remarks></remarks>
        Public AdapterSpeed As Long

        ''' <summary>
        ''' Ipv4 subnet mask
        ''' </summary>
        ''' <remarks></remarks>
        Public SubnetMask As String

        ''' <summary>
        ''' Short hand method for getting valid ip adresses assigned to the NIC
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetAssignedIPAddresses() As IPAddress()
            ' Covers every interface on the machine, not only this adapter, and includes IPv6
            ' addresses. Only loopback addresses are removed.
            Dim interfaces() As System.Net.NetworkInformation.NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()
            Dim interfaceIPProperties() = interfaces.Select(Function(net)
                                                                Return net.GetIPProperties()
                                                            End Function).ToArray()
            Dim allIPs() = interfaceIPProperties.SelectMany(Function(prop)
                                                                Return prop.UnicastAddresses.Select(Function(a)
                                                                                                        Return a.Address
                                                                                                    End Function)
                                                            End Function).ToArray()
            'filtering
            Return allIPs.Where(Function(a)
                                    Return Not System.Net.IPAddress.IsLoopback(a)
                                End Function).ToArray()

        End Function

        ''' <summary>
        ''' Returns an array with network cars and their settings.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetNICs() As NICinfo()
            ' Returns Nothing, not an empty array, if any lookup throws.
            Try
                Dim mEthernetIsUp As Boolean
                'First, get hold of the IP info of the machine...Note: this'll reveal all configured IP addresses.
                'my.NICinfo.ipaddress provides only the first one configured.
                Dim hiptable As IPHostEntry
                hiptable = Dns.GetHostEntry(Dns.GetHostName)
                Dim hipaddresses As IPAddress() = hiptable.AddressList

                'Second, we Have To get hold of the Ethernet adapter, Using IP properties
                'We need to do this to obtain the current status of the adapter. This information is not available
                'from the standard My.PC.Network object.
                Dim interfaces() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces

                Dim NICI As New List(Of NICinfo)
                Dim cnt As Integer = 0

                For Each Adapter In interfaces
                    Dim mEthernetAdapterDHCPEnabled As Boolean = False

                    'if the current adapter doesn't have any network IP properties, then get the next adapter...
                    Dim adapterProperties As IPInterfaceProperties = Adapter.GetIPProperties()
                    'This checks if there is a network cable plugged in:
                    If Adapter.OperationalStatus = OperationalStatus.Up Then
                        mEthernetIsUp = True
                    Else
                        mEthernetIsUp = False
                    End If
                    'lets get the DHCP information:
                    Dim p = Adapter.GetIPProperties.GetIPv4Properties
                    ' Adapters without IPv4 properties keep DHCPenabled False.
                    If IsNothing(p) Then
                    Else
                        mEthernetAdapterDHCPEnabled = p.IsDhcpEnabled
                    End If


                    'At last, we now have to figure out which Adaptor has been configured with the first of the IP addresses available
                    NICI.Add(New NICinfo)
                    ' cnt always equals the index of the entry just added.
                    With NICI(cnt)
                        .Adaptername = Adapter.Description

                        ' PhysicalAddress.ToString gives hex digits without separators. Padding to
                        ' 12 keeps the six Substring calls in range. Twelve digits become six
                        ' colon-separated pairs; a longer address keeps only its first six pairs.
                        Dim mac As String = Adapter.GetPhysicalAddress().ToString.PadLeft(12, "0"c)
                        Dim macString As String = ""
                        For n As Integer = 0 To 5
                            macString += (mac.Substring(n * 2, 2)) + ":"
                        Next
                        macString = macString.Substring(0, macString.Length - 1)

                        .MACaddress = macString
                        .NICtype = Adapter.NetworkInterfaceType.ToString

                        If adapterProperties.UnicastAddresses.Count > 0 Then

                            .IPaddress = Adapter.GetIPProperties().UnicastAddresses(Adapter.GetIPProperties().UnicastAddresses.Count - 1).Address.ToString

                        Else

                            .IPaddress = "0.0.0.0"
                        End If

                        .DHCPenabled = mEthernetAdapterDHCPEnabled
                        .AdapterActive = mEthernetIsUp
                        .AdapterSpeed = Adapter.Speed

                        'obtaining the subnet mask is a little complex.
                        For Each que In Adapter.GetIPProperties().UnicastAddresses
                            If IsNothing(que.IPv4Mask) Then
                                .SubnetMask = Nothing
                            Else
                                .SubnetMask = que.IPv4Mask.ToString
                            End If
                        Next


                    End With

                    cnt += 1
                Next
                Return NICI.ToArray


            Catch
                Return Nothing
            End Try


        End Function

    End Class
End Class
