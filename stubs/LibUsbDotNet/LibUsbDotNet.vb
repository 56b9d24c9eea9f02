' Stand-in for the LibUsbDotNet package, which the NuGet registry here does not serve. It holds
' only the members WelteRio's USB class calls and hands the real work on to libusb-1.0 through
' DllImport: open by VID/PID, set the configuration, claim and release an interface, bulk
' transfers with timeouts.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports LibUsbDotNet.Main

Namespace LibUsbDotNet

    Friend NotInheritable Class LibUsb
        Private Const LibraryName As String = "libusb-1.0.so.0"
        Friend Const ERROR_TIMEOUT As Integer = -7

        <DllImport(LibraryName)> Friend Shared Function libusb_init(ByRef ctx As IntPtr) As Integer
        End Function
        <DllImport(LibraryName)> Friend Shared Sub libusb_exit(ByVal ctx As IntPtr)
        End Sub
        <DllImport(LibraryName)> Friend Shared Function libusb_open_device_with_vid_pid(ByVal ctx As IntPtr, ByVal vid As UShort, ByVal pid As UShort) As IntPtr
        End Function
        <DllImport(LibraryName)> Friend Shared Function libusb_set_configuration(ByVal handle As IntPtr, ByVal configuration As Integer) As Integer
        End Function
        <DllImport(LibraryName)> Friend Shared Function libusb_claim_interface(ByVal handle As IntPtr, ByVal iface As Integer) As Integer
        End Function
        <DllImport(LibraryName)> Friend Shared Function libusb_release_interface(ByVal handle As IntPtr, ByVal iface As Integer) As Integer
        End Function
        <DllImport(LibraryName)> Friend Shared Sub libusb_close(ByVal handle As IntPtr)
        End Sub
        <DllImport(LibraryName)> Friend Shared Function libusb_bulk_transfer(ByVal handle As IntPtr, ByVal endpoint As Byte, ByVal data As Byte(), ByVal length As Integer, ByRef transferred As Integer, ByVal timeout As UInteger) As Integer
        End Function
        <DllImport(LibraryName)> Private Shared Function libusb_error_name(ByVal code As Integer) As IntPtr
        End Function

        Friend Shared Function ErrorName(ByVal code As Integer) As String
            Return Marshal.PtrToStringAnsi(libusb_error_name(code))
        End Function
    End Class

    Public Interface IUsbDevice
        Function SetConfiguration(ByVal config As Byte) As Boolean
        Function ClaimInterface(ByVal interfaceID As Integer) As Boolean
        Function ReleaseInterface(ByVal interfaceID As Integer) As Boolean
    End Interface

    ''' <summary>
    ''' One opened whole device: its caller sets the configuration and claims an interface.
    ''' </summary>
    Public Class UsbDevice
        Implements IUsbDevice

        Private Shared _Context As IntPtr = IntPtr.Zero
        Private Shared _LastErrorString As String = ""
        Private _Handle As IntPtr
        Private _Readers As New List(Of UsbEndpointReader)

        Public Shared ReadOnly Property LastErrorString As String
            Get
                Return _LastErrorString
            End Get
        End Property

        Friend Shared Sub SetError(ByVal code As Integer)
            _LastErrorString = LibUsb.ErrorName(code)
        End Sub

        Private Sub New(ByVal handle As IntPtr)
            _Handle = handle
        End Sub

        ''' <summary>
        ''' Returns Nothing when no attached device has the finder's VID and PID.
        ''' </summary>
        Public Shared Function OpenUsbDevice(ByVal finder As UsbDeviceFinder) As UsbDevice
            Dim rc As Integer
            If _Context = IntPtr.Zero Then
                rc = LibUsb.libusb_init(_Context)
                If rc <> 0 Then
                    SetError(rc)
                    _Context = IntPtr.Zero
                    Return Nothing
                End If
            End If
            Dim handle As IntPtr = LibUsb.libusb_open_device_with_vid_pid(_Context, CUShort(finder.Vid), CUShort(finder.Pid))
            If handle = IntPtr.Zero Then
                _LastErrorString = "Device not found"
                Return Nothing
            End If
            Return New UsbDevice(handle)
        End Function

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return _Handle <> IntPtr.Zero
            End Get
        End Property

        Public Function OpenEndpointWriter(ByVal endpoint As WriteEndpointID) As UsbEndpointWriter
            Return New UsbEndpointWriter(_Handle, CByte(endpoint))
        End Function

        Public Function OpenEndpointReader(ByVal endpoint As ReadEndpointID) As UsbEndpointReader
            Dim reader As New UsbEndpointReader(_Handle, CByte(endpoint))
            _Readers.Add(reader)
            Return reader
        End Function

        Public Function SetConfiguration(ByVal config As Byte) As Boolean Implements IUsbDevice.SetConfiguration
            Return Succeeded(LibUsb.libusb_set_configuration(_Handle, config))
        End Function

        Public Function ClaimInterface(ByVal interfaceID As Integer) As Boolean Implements IUsbDevice.ClaimInterface
            Return Succeeded(LibUsb.libusb_claim_interface(_Handle, interfaceID))
        End Function

        Public Function ReleaseInterface(ByVal interfaceID As Integer) As Boolean Implements IUsbDevice.ReleaseInterface
            Return Succeeded(LibUsb.libusb_release_interface(_Handle, interfaceID))
        End Function

        Private Shared Function Succeeded(ByVal rc As Integer) As Boolean
            If rc <> 0 Then SetError(rc)
            Return rc = 0
        End Function

        ''' <summary>
        ''' Stops the read loops first, so no transfer runs on the handle once it is closed.
        ''' </summary>
        Public Function Close() As Boolean
            If _Handle = IntPtr.Zero Then Return False
            For Each reader In _Readers
                reader.DataReceivedEnabled = False
            Next
            _Readers.Clear()
            LibUsb.libusb_close(_Handle)
            _Handle = IntPtr.Zero
            Return True
        End Function

        Public Shared Sub [Exit]()
            If _Context <> IntPtr.Zero Then
                LibUsb.libusb_exit(_Context)
                _Context = IntPtr.Zero
            End If
        End Sub
    End Class

    Public Class UsbEndpointWriter
        Implements IDisposable

        Private _Handle As IntPtr
        Private _Endpoint As Byte

        Friend Sub New(ByVal handle As IntPtr, ByVal endpoint As Byte)
            _Handle = handle
            _Endpoint = endpoint
        End Sub

        ''' <summary>
        ''' One bulk transfer that waits at most timeout ms.
        ''' </summary>
        Public Function Write(ByVal buffer As Byte(), ByVal timeout As Integer, ByRef transferLength As Integer) As ErrorCode
            transferLength = 0
            Dim rc As Integer = LibUsb.libusb_bulk_transfer(_Handle, _Endpoint, buffer, buffer.Length, transferLength, CUInt(timeout))
            If rc <> 0 Then UsbDevice.SetError(rc)
            Return CType(rc, ErrorCode)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _Handle = IntPtr.Zero
        End Sub
    End Class

    ''' <summary>
    ''' While DataReceivedEnabled is True a thread reads the endpoint and raises DataReceived for
    ''' every transfer that brings data. A read that times out is tried again; any other error ends
    ''' the loop.
    ''' </summary>
    Public Class UsbEndpointReader
        Private Const ReadTimeout As UInteger = 100

        Private _Handle As IntPtr
        Private _Endpoint As Byte
        Private _Buffer(4095) As Byte
        Private _Enabled As Boolean = False
        Private _Thread As Thread

        Public Event DataReceived(ByVal sender As Object, ByVal e As EndpointDataEventArgs)

        Friend Sub New(ByVal handle As IntPtr, ByVal endpoint As Byte)
            _Handle = handle
            _Endpoint = endpoint
        End Sub

        Public Property DataReceivedEnabled As Boolean
            Get
                Return _Enabled
            End Get
            Set(ByVal value As Boolean)
                If value = _Enabled Then Return
                _Enabled = value
                If value Then
                    _Thread = New Thread(AddressOf ReadLoop)
                    _Thread.IsBackground = True
                    _Thread.Start()
                ElseIf _Thread IsNot Thread.CurrentThread Then
                    _Thread.Join()
                End If
            End Set
        End Property

        Private Sub ReadLoop()
            Dim count As Integer
            While _Enabled
                Dim rc As Integer = LibUsb.libusb_bulk_transfer(_Handle, _Endpoint, _Buffer, _Buffer.Length, count, ReadTimeout)
                If rc = 0 Then
                    If count > 0 Then RaiseEvent DataReceived(Me, New EndpointDataEventArgs(_Buffer, count))
                ElseIf rc <> LibUsb.ERROR_TIMEOUT Then
                    UsbDevice.SetError(rc)
                    _Enabled = False
                End If
            End While
        End Sub
    End Class

End Namespace

Namespace LibUsbDotNet.Main

    ''' <summary>
    ''' None is success; any other value is libusb's own negative error code.
    ''' </summary>
    Public Enum ErrorCode
        ''' <summary>
        ''' LibUsbDotNet's ErrorCode names many failure values; this stub names only None, so a
        ''' failed transfer comes back as an unnamed number.
        ''' </summary>
        None = 0
    End Enum

    ''' <summary>
    ''' Only Ep02 is defined in this stub, while LibUsbDotNet's WriteEndpointID offers Ep01 through
    ''' Ep15.
    ''' </summary>
    Public Enum WriteEndpointID As Byte
        Ep02 = &H2
    End Enum

    ''' <summary>
    ''' Only Ep01 (&amp;H81) is defined in this stub, while LibUsbDotNet's ReadEndpointID offers
    ''' Ep01 through Ep15.
    ''' </summary>
    Public Enum ReadEndpointID As Byte
        Ep01 = &H81
    End Enum

    Public Class UsbDeviceFinder
        Public ReadOnly Vid As Integer
        Public ReadOnly Pid As Integer

        Public Sub New(ByVal vid As Integer, ByVal pid As Integer)
            Me.Vid = vid
            Me.Pid = pid
        End Sub
    End Class

    Public Class EndpointDataEventArgs
        Inherits EventArgs

        Public ReadOnly Buffer As Byte()
        Public ReadOnly Count As Integer

        Public Sub New(ByVal buffer As Byte(), ByVal count As Integer)
            Me.Buffer = buffer
            Me.Count = count
        End Sub
    End Class

End Namespace
