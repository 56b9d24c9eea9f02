Imports System.IO.Ports
''' <summary>
''' Wraps one SerialPort. Each receive burst is queued as one byte array, and NewDataAvailable is
''' raised for each array on the thread that raises the port's DataReceived event.
''' </summary>
Public Class Serial

    Private CB As New System.Collections.Concurrent.ConcurrentQueue(Of Byte())
    Private Retval As Byte()
    Event NewDataAvailable()

    Private SP As New SerialPort
    Private _SerialStarted As Boolean = False


    Private HeaderBytes As Byte = 0
    Private UseHeaderbytes As Boolean = False
    Private FramedReadTimeOut As Integer = 500

    Public Enum baudrate
        _1200 = 1200
        _2400 = 2400
        _4800 = 4800
        _9600 = 9600
        _19200 = 19200
        _38400 = 38400
        _57600 = 57600
        _115200 = 115200
    End Enum

    Public Enum SerialParity
        none = 0
        odd = 1
        even = 2
    End Enum
    Public Enum databits
        _8 = 8
        _7 = 7
    End Enum

    Public Enum Stopbits
        none = 0
        one = 1
        two = 2
    End Enum

    ''' <summary>
    ''' Counts queued arrays, not bytes.
    ''' </summary>
    Public ReadOnly Property available As Integer
        Get
            Return CB.Count

        End Get
    End Property
    'This will return all data in the circular buffer


    Public Function Readavailable() As Byte()
        If CB.Count > 0 Then
            ' Takes only the oldest queued array, so call again until available is 0 to drain the
            ' queue. Returns Nothing when the queue is empty.
            CB.TryDequeue(Retval)
            Return Retval
        End If
        Return Nothing
    End Function

    'This will return all data in the circular buffer
    Public Function Readavailable_string() As String

        If CB.Count > 0 Then
            CB.TryDequeue(Retval)
            ' ASCII decoding turns every byte above 127 into '?'.
            Return System.Text.Encoding.ASCII.GetString(Retval)
        End If
        Return Nothing
    End Function

    'Adds data into the circular buffer
    Private Sub AddData(ByVal input As Byte())
        CB.Enqueue(input) 'might throw excption here if the object gets disposed
        ' The event is raised after the enqueue so a handler can read the array that triggered it.
        RaiseEvent NewDataAvailable()
    End Sub


    Public ReadOnly Property ConnectionActive As Boolean
        Get
            Return _SerialStarted
        End Get

    End Property

    'Easy function witht only the baud rate and com port
    Public Function Serial_Open(ByVal comport As String, ByVal Baudr As baudrate, ByVal parity As Parity, ByVal databits As databits, ByVal stopbits As Stopbits, ByVal timeout As Integer) As Boolean

        UseHeaderbytes = False
        ' The old port is closed first so the same COM name can be opened again by the new
        ' SerialPort.
        If SP IsNot Nothing Then
            SP.Close()
        End If
        _SerialStarted = False

        Try
            ' The constructor refuses an empty port name or Stopbits.none; that returns False too.
            SP = New SerialPort(comport, Baudr, parity, databits, stopbits)
            ' A threshold of 1 makes DataReceived fire as soon as any byte arrives.
            SP.ReceivedBytesThreshold = 1
            SP.ReadTimeout = timeout
            SP.Open()
        Catch ex As Exception
            Return False
        End Try
        ' The handler is attached only after a successful open. A failed open returns False and
        ' leaves the previous port closed.
        AddHandler SP.DataReceived, AddressOf RS232_Recieve_available
        _SerialStarted = True
        Return True
    End Function

    ''' <summary>
    ''' ReadFrom is the header byte that starts each frame.
    ''' </summary>
    Public Function Serial_Open(ByVal comport As String, ByVal Baudr As baudrate, ByVal parity As Parity, ByVal databits As databits, ByVal stopbits As Stopbits, ByVal ReadFrom As Byte, ByVal ReadTo As Byte, ByVal Timeout As Integer) As Boolean

        UseHeaderbytes = True
        HeaderBytes = ReadFrom
        If SP IsNot Nothing Then
            SP.Close()
        End If
        _SerialStarted = False

        Try
            SP = New SerialPort(comport, Baudr, parity, databits, stopbits)
            SP.ReceivedBytesThreshold = 1
            SP.ReadTimeout = Timeout
            ' NewLine only affects ReadLine and WriteLine. The receive handler reads byte by byte.
            SP.NewLine = Chr(ReadTo)
            SP.Open()

        Catch ex As Exception
            Return False
        End Try
        AddHandler SP.DataReceived, AddressOf RS232_Recieve_available
        _SerialStarted = True
        Return True
    End Function

    Public Function Serial_Close() As Boolean
        If SP IsNot Nothing Then
            SP.Close()
            _SerialStarted = False
            SP = Nothing
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns False instead of throwing when no port is open, including after Serial_Close.
    ''' </summary>
    Public Function Send(ByVal str As String) As Boolean
        If SP IsNot Nothing Then

            If SP.IsOpen Then
                SP.Write(str)
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Public Function Send(ByVal str() As Byte) As Boolean
        If SP IsNot Nothing Then

            If SP.IsOpen Then
                SP.Write(str, 0, str.Length)
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Private Sub RS232_Recieve_available() 'This runs when we have some data on the serial port
        Dim bufferQ As New System.Collections.Concurrent.ConcurrentQueue(Of Byte)
        Dim Buffer(SP.BytesToRead) As Byte

        Try
            ' Keeps reading until the port has stayed empty for 20 ms, so a reply arriving in
            ' several pieces ends up in one array.
            If UseHeaderbytes = False Then 'Use default logic
RecieveData:
                Do
                    While SP.BytesToRead > 0
                        bufferQ.Enqueue(SP.ReadByte)
                    End While
                    ' I tried to sleep the thread when no data was recieved because system was using 100% of the CPU. It did not seem to work.
                    System.Threading.Thread.Sleep(20)
                Loop While SP.BytesToRead > 0

                'Data is lost if <> no ack bytes
                'I somehow doubt that there is only one read in this data. For now the check has been inputted at the back of the function.
            Else 'Data is lost if < 1 ack byte, otherwise data is shifted down the stream
FindHeader:

                ' Bytes before the header are read and discarded. The header itself is consumed by
                ' ReadByte, which is why it is queued again next. A burst without the header
                ' queues nothing.
                Dim HeaderFound As Boolean = False
                While SP.BytesToRead > 0
                    If SP.ReadByte = HeaderBytes Then HeaderFound = True : Exit While
                End While
                If Not HeaderFound Then Exit Sub


                bufferQ.Enqueue(HeaderBytes)

                ' Only bytes already received are taken, with no wait for more.
                While SP.BytesToRead > 0
                    bufferQ.Enqueue(SP.ReadByte)
                End While

            End If

            ' A burst that yields no bytes queues nothing and raises no event.
            If bufferQ.Count > 0 Then AddData(bufferQ.ToArray)

        Catch ex As Exception

        End Try

    End Sub

    'Returns the available COM ports sorted by their number
    Public Function ListComPorts() As String()
        '  Get a list of available ComPorts...
        Dim i As Integer
        Dim p As String()
        p = SerialPort.GetPortNames()
        'Pad any strings with leading zeros to force the string sort to produce correct result when there are more than 9 COM ports
        'Significantly faster than adding 0 and using numeric sort
        For i = 0 To p.Length - 1
            ' Zero padding makes the string sort numeric, e.g. "COM12" becomes "00012" and sorts
            ' after "00003" from "COM3".
            p(i) = p(i).Replace("COM", "").PadLeft(5, "0")
        Next

        'Sort the COM ports
        Array.Sort(p)

        'Write new COM Port List
        Dim p2 As String()
        ReDim p2(0 To p.Length - 1)

        For i = 0 To p.Length - 1
            ' The implicit conversion drops the padding ("00012" to 12). A port name that is not
            ' COM followed by digits makes it throw.
            Dim LngPort As Integer = p(i)
            p2(i) = "COM" & LngPort
        Next

        '  Add formatted names to list
        Return p2

    End Function
End Class
