Imports System
Imports System.Threading
Imports System.IO.Ports
Imports System.Windows.Forms
Imports LibUsbDotNet
Imports LibUsbDotNet.Main


''' <summary>
''' All state is Shared, so one process holds at most one USB connection and one receive queue.
''' Subscribe to NewDataAvailable on the class itself.
''' </summary>
Public Class USB
    Private Shared ec As ErrorCode = ErrorCode.None
    ''' <summary>
    ''' Matched against the exact WMI Description, both when listing devices and when connecting.
    ''' </summary>
    Private Shared SupportedDevices() As String = {"TiM"}
    Private Shared _isconnected As Boolean = False

    Shared Event NewDataAvailable()

    Private Shared MyUsbFinder As Object
    Private Shared MyUsbDevice As UsbDevice
    Private Shared VID, PID As Integer

    'When dealing with multiple endpoints, be sure to split your pipe declarations
    Private Shared writer As UsbEndpointWriter

    Private Shared reader As UsbEndpointReader

    Private Shared CB As New System.Collections.Concurrent.ConcurrentQueue(Of Byte())

    Public Shared ReadOnly Property available As Integer
        Get
            Return CB.Count

        End Get
    End Property

    'This will return all data in the circular buffer


    Public Shared Function Readavailable() As Byte()
        ' Each call dequeues into its own variable, so readers on other threads don't overwrite it.
        Dim Retval As Byte() = Nothing
        If CB.TryDequeue(Retval) Then
            Return Retval
        End If
        Return Nothing
    End Function

    'This will return all data in the circular buffer
    Public Shared Function Readavailable_string() As String

        Dim Retval As Byte() = Nothing
        If CB.TryDequeue(Retval) Then
            Return System.Text.Encoding.ASCII.GetString(Retval)
        End If
        Return Nothing
    End Function

    'Adds data into the circular buffer
    Private Shared Sub AddData(ByVal input As Byte())
        CB.Enqueue(input) 'might throw excption here if the object gets disposed
        RaiseEvent NewDataAvailable()
    End Sub

    Public Shared ReadOnly Property ConnectionActive As Boolean
        Get
            Return _isconnected
        End Get

    End Property

    Public Shared Function USB_Connect(ByVal Dev As USBdev) As Boolean
        ' An unsupported description only shows a message box. The connect attempt still goes on.
        If SupportedDevices.Contains(Dev.Device_Description) = False Then
            MessageBox.Show("Unsupported Device")
        End If

        Try
            ' The IDs are hex text, so the "&h" prefix lets CInt parse them, e.g. "&h00FF" gives
            ' 255.
            MyUsbFinder = New UsbDeviceFinder(CInt("&h" & Dev.Vendor_ID), CInt("&h" & Dev.Product_ID))
            ' Find and open the usb device.
            MyUsbDevice = UsbDevice.OpenUsbDevice(MyUsbFinder)

            ' A whole device (libusb) needs its configuration selected and interface #0 claimed
            ' before any transfer; USB_Disconnect releases that interface again.
            Dim wholeUsbDevice As IUsbDevice = TryCast(MyUsbDevice, IUsbDevice)
            If Not wholeUsbDevice Is Nothing Then
                wholeUsbDevice.SetConfiguration(1)
                wholeUsbDevice.ClaimInterface(0)
            End If

            'When dealing with multiple endpoints, be sure to split your pipe declarations
            writer = MyUsbDevice.OpenEndpointWriter(WriteEndpointID.Ep02)

            ' Commands go out on endpoint 2 and data comes in on endpoint 1.
            reader = MyUsbDevice.OpenEndpointReader(ReadEndpointID.Ep01)

            AddHandler reader.DataReceived, AddressOf OnRxEndPointData
            ' Reception is enabled only after the handler is attached, so no early data is raised
            ' without it.
            reader.DataReceivedEnabled = True

            _isconnected = True

            Return True
        Catch ex As Exception
            ' Any failure is thrown as this generic exception rather than returned as False, with
            ' the cause inside. A device that was opened is closed again.
            If MyUsbDevice IsNot Nothing Then MyUsbDevice.Close()
            Throw New Exception("Error opening device", ex)
        End Try
    End Function

    Public Shared Function USB_Disconnect() As Boolean

        If (MyUsbDevice IsNot Nothing) Then
            If (MyUsbDevice.IsOpen) Then
                ' If this is a "whole" usb device (libusb-win32, linux libusb)
                ' it exposes an IUsbDevice interface. If not (WinUSB) the 
                ' 'wholeUsbDevice' variable will be null indicating this is 
                ' an interface of a device; it does not require or support 
                ' configuration and interface selection.
                Dim wholeUsbDevice As IUsbDevice = TryCast(MyUsbDevice, IUsbDevice)
                ' Only a whole device exposes IUsbDevice. A WinUSB interface has no interface to
                ' release.
                If Not wholeUsbDevice Is Nothing Then
                    ' Release interface #0.
                    wholeUsbDevice.ReleaseInterface(0)
                End If
                writer.Dispose()
                MyUsbDevice.Close()
            End If
            MyUsbDevice = Nothing

            ' Free usb resources
            UsbDevice.Exit()
            _isconnected = False
            Return True
        End If
        ' Returns False when no device was ever opened.
        Return False
    End Function

    ''' <summary>
    ''' Never returns False. Empty input, a missing connection and write errors are all thrown as
    ''' "Writer Error: " exceptions.
    ''' </summary>
    Public Shared Function Send(ByVal str As String) As Boolean

        Dim bytesWritten As Integer
        Try
            ' 5 second Write Timeout.
            If Not String.IsNullOrEmpty(str) Then

                ' Encoding.Default is the system ANSI code page, not ASCII. The write waits up to
                ' 5000 ms.
                ec = writer.Write(Text.Encoding.Default.GetBytes(str), 5000, bytesWritten) 'Default pipe error, possibly can overwrite to allow more pipe space
                If (ec <> ErrorCode.None) Then
                    Throw New Exception(UsbDevice.LastErrorString)
                End If
                Return True
            Else
                Throw New Exception("Nothing to do.")
            End If
        Catch ex As Exception
            Throw New Exception("Writer Error: " + ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' A Nothing array fails on Length and comes back wrapped as "Writer Error: " too.
    ''' </summary>
    Public Shared Function Send(ByVal str() As Byte) As Boolean

        Dim bytesWritten As Integer
        Try
            ' 5 second Write Timeout.
            If str.Length <> 0 Then
                ec = writer.Write(str, 5000, bytesWritten)
                If (ec <> ErrorCode.None) Then
                    Throw New Exception(UsbDevice.LastErrorString)
                End If
                Return True
            Else
                Throw New Exception("Nothing to do.")
            End If
        Catch ex As Exception
            Throw New Exception("Writer Error: " + ex.ToString)
        End Try

    End Function

    ' Event handler fires as data is received.
    Private Shared Sub OnRxEndPointData(ByVal sender As Object, ByVal e As Main.EndpointDataEventArgs)

        ' Copies exactly e.Count bytes, so the queued array does not share the reader's receive
        ' buffer.
        Dim buffer(e.Count - 1) As Byte
        Array.Copy(e.Buffer, buffer, e.Count)
        AddData(buffer)

    End Sub
    ''' <summary>
    ''' Vendor_ID and Product_ID hold the four hex characters that follow VID_ and PID_ in
    ''' USB_String.
    ''' </summary>
    Structure USBdev
        Public Device_Description As String
        Public Vendor_ID As String
        Public Product_ID As String
        Public Class_GUID As String
        Public USB_String As String
    End Structure
    ''' <summary>
    ''' Returns an empty array when no supported device is attached.
    ''' </summary>
    Public Shared Function getDevices() As USBdev()
        Dim mgmntObjSearcher As New Management.ManagementObjectSearcher("Select * from Win32_USBControllerDevice")
        Dim mgmntObjCollection As Management.ManagementObjectCollection = mgmntObjSearcher.Get()

        Dim mgmntObjSearcher1 As Management.ManagementObjectSearcher
        Dim mgmntObjCollection1 As Management.ManagementObjectCollection
        Dim T As New List(Of USBdev)

        For Each mgmntObj As Management.ManagementObject In mgmntObjCollection
            ' Dependent is a WMI object path ending in DeviceID="..."; removing quotes and taking
            ' the text after the first '=' leaves the ID. It keeps its doubled backslashes, which
            ' is the escaped form the WQL string literal below needs.
            Dim subStr As String = mgmntObj("Dependent").ToString.Replace("""", "")
            Dim strDeviceId As String = subStr.Substring(subStr.IndexOf("=") + 1)

            mgmntObjSearcher1 = New Management.ManagementObjectSearcher("Select * From Win32_PnPEntity Where DeviceID = '" & strDeviceId & "'")
            mgmntObjCollection1 = mgmntObjSearcher1.Get

            For Each mgmntObj1 As Management.ManagementObject In mgmntObjCollection1
                Try
                    ' Entities without SERVICE or PNPDeviceID throw here or below and are skipped
                    ' silently by the empty Catch. Hubs are excluded.
                    If (mgmntObj1("SERVICE").tolower <> "usbhub") AndAlso (SupportedDevices.Contains(CStr(mgmntObj1("Description")))) Then

                        Dim newdev As New USBdev
                        Dim strPNPDeviceID As String = CStr(mgmntObj1("PNPDeviceID"))
                        Dim VID As String = strPNPDeviceID.Substring(strPNPDeviceID.IndexOf("VID_") + 4, 4)
                        Dim PID As String = strPNPDeviceID.Substring(strPNPDeviceID.IndexOf("PID_") + 4, 4)
                        newdev.Device_Description = CStr(mgmntObj1("Description"))
                        newdev.Vendor_ID = VID
                        newdev.Product_ID = PID
                        newdev.Class_GUID = CStr(mgmntObj1("CLASSGUID"))


                        newdev.USB_String = strPNPDeviceID
                        T.Add(newdev)
                    End If
                Catch
                End Try
            Next
            mgmntObjCollection1.Dispose()
            mgmntObjSearcher1.Dispose()
        Next
        mgmntObjCollection.Dispose()
        mgmntObjSearcher.Dispose()
        Return T.ToArray
    End Function

End Class
