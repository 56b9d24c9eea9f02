' Finds devices and hosts on the local networks. Devicediscovery starts a worker thread when it is
' created. That thread opens UDP port 30718, broadcasts a 16-byte discovery telegram, and parses
' the XML replies into Discovery_Device objects, keeping one per MAC. Discovery_ChangeIPSettings
' broadcasts a telegram with an XML payload that sets a device's address. NetPopulation also
' starts a worker thread when it is created: the thread reads the adapters, lists every candidate
' address of each adapter's subnet, pings them all in parallel, and resolves the online ones to
' MAC addresses through ARP. Both classes report progress through events and fields, and they
' return results only after their busy flag is cleared.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Xml
Imports WelteRio
Imports WelteRio.Ethernet
Imports WelteRio.SICK_NetTools

Public Class NetTools
    ''' <summary>
    ''' Holds the address of the latest Resolve_IP2MAC call. It is shared by every caller and is
    ''' read only inside that method.
    ''' </summary>
    Private Shared _address As IPAddress

    ''' <summary>
    ''' Holds the Win32 interop declarations. The private constructors stop these holder classes
    ''' from being created.
    ''' </summary>
    Protected Friend NotInheritable Class NativeMethods
        Private Sub New()
        End Sub

        Protected Friend NotInheritable Class IPHelper
            ''' <summary>
            ''' These are Win32 error codes that SendARP can return. Resolve_IP2MAC compares the
            ''' result only with NO_ERROR; any other value counts as failure.
            ''' </summary>
            Friend Const NO_ERROR As Integer = 0
            Friend Const ERROR_BAD_NET_NAME As Integer = 67
            Friend Const ERROR_BUFFER_OVERFLOW As Integer = 111
            Friend Const ERROR_GEN_FAILURE As Integer = 31
            Friend Const ERROR_INVALID_PARAMETER As Integer = 87
            Friend Const ERROR_INVALID_USER_BUFFER As Integer = 1784
            Friend Const ERROR_NOT_FOUND As Integer = 1168
            Friend Const ERROR_NOT_SUPPORTED As Integer = 50

            Private Sub New()
            End Sub

            ''' <summary>
            ''' SendARP takes IPv4 addresses as UInt32 values laid out in network byte order in
            ''' memory. A SrcIP of 0 lets the system pick the interface. PhyAddrLen passes in the
            ''' buffer size and comes back as the number of bytes written.
            ''' </summary>
            <DllImport("iphlpapi.dll", EntryPoint:="SendARP", SetLastError:=True)>
            Friend Shared Function SendARP(ByVal DestIP As UInteger, ByVal SrcIP As UInteger, ByVal pMacAddr As Byte(), ByRef PhyAddrLen As Integer) As UInteger
            End Function
        End Class
    End Class


    ''' <summary>
    ''' Sends an ARP request for the address and returns the MAC as twelve hex digits without
    ''' separators, or Nothing if the address does not answer.
    ''' </summary>
    Public Shared Function Resolve_IP2MAC(ByVal address As IPAddress) As String

        _address = address
        ' GetAddressBytes is in network order, and BitConverter reads it in machine order, so the
        ' UInt32 keeps the memory layout SendARP expects. For an IPv6 address only the first four
        ' bytes are read.
        Dim longAddress As UInteger = BitConverter.ToUInt32(_address.GetAddressBytes(), 0)
        ' Six bytes hold a MAC. length passes in 6 and is updated by SendARP.
        Dim Address_Array(5) As Byte
        Dim length As Integer = Address_Array.Length
        Dim Result As Integer = NativeMethods.IPHelper.SendARP(longAddress, 0, Address_Array, length)
        ' An address that does not answer gives Nothing, not an all-zero MAC.
        If Result = NativeMethods.IPHelper.NO_ERROR Then
            ' PhysicalAddress.ToString gives uppercase hex with no separators, for example
            ' "0006770A0102". ResolveIPs relies on this exact twelve-character form.
            Return New PhysicalAddress(Address_Array).ToString()
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' IPAddress.Parse throws on a malformed string, and this overload does not catch it.
    ''' </summary>
    Public Shared Function Resolve_IP2MAC(ByVal address As String) As String
        Return Resolve_IP2MAC(IPAddress.Parse(address))
    End Function
    ''' <summary>
    ''' Returns True when both addresses give the same network part under the combined mask. Any
    ''' parse failure, including a Nothing argument, returns False.
    ''' </summary>
    Public Shared Function IsSameSubnet(ByVal IPHost As String, ByVal SubnetHost As String, ByVal IPGuest As String, ByVal SubnetGuest As String) As Boolean
        Try
            Dim Host_IP As IPAddress = IPAddress.Parse(IPHost)
            Dim Host_ipl As Long = BitConverter.ToUInt32(Host_IP.GetAddressBytes(), 0)
            Dim Subnet_Host_IP As IPAddress = IPAddress.Parse(SubnetHost)
            Dim Subnet_Host_ipl As Long = BitConverter.ToUInt32(Subnet_Host_IP.GetAddressBytes(), 0)

            Dim Guest_IP As IPAddress = IPAddress.Parse(IPGuest)
            Dim Guest_ipl As Long = BitConverter.ToUInt32(Guest_IP.GetAddressBytes(), 0)
            Dim Subnet_Guest_IP As IPAddress = IPAddress.Parse(SubnetGuest)
            Dim Subnet_Guest_ipl As Long = BitConverter.ToUInt32(Subnet_Guest_IP.GetAddressBytes(), 0)

            Dim network As Long = (Subnet_Host_ipl Or Subnet_Guest_ipl)
            If (network And Guest_ipl) = (network And Host_ipl) Then
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function


    Class Devicediscovery
        ''' <summary>
        ''' Progress is -1 before the thread runs and 0 to 100 while listening. It is -2 when the
        ''' port can't be opened and -3 when an ArgumentNullException ends the thread.
        ''' </summary>
        Public AutoDiscovery_ProcentCompleted As Integer = -1
        Public AutoDiscovery_Status As String = "Stop"
        ''' <summary>
        ''' A fresh queue is made at thread start. Replies are appended here while listening.
        ''' </summary>
        Private _Devicesfound As New Concurrent.ConcurrentQueue(Of Discovery_Device)
        Private T As Threading.Thread
        ''' <summary>
        ''' _Busy starts as True and is cleared only when listening finishes normally. On the
        ''' early-exit paths it stays True, so AutoDiscovery_Get_found_Devices keeps returning
        ''' Nothing.
        ''' </summary>
        Private _Busy As Boolean = True
        Public Event AutoDiscovery_Progress_Changed(ByVal PercentComplete As Integer)
        Public Event AutoDiscovery_Completed()
        Public ReadOnly Property IsBusy As Boolean
            Get
                Return _Busy
            End Get
        End Property
        ''' <summary>
        ''' Discovery begins as soon as the object is created; there is no separate start call.
        ''' </summary>
        Sub New()
            T = New Threading.Thread(AddressOf WorkerThread)
            T.Start()
        End Sub
        Private Sub WorkerThread()
            _Devicesfound = New Concurrent.ConcurrentQueue(Of Discovery_Device)
            Dim counter As Integer = 0
Retry:
            Dim U As New UDP
            Try
                ' A False return from UDP_open ends the thread without a retry. Only exceptions
                ' reach the retry path below.
                If Not U.UDP_open(30718, 30718) Then
                    AutoDiscovery_ProcentCompleted = -2
                    Exit Sub
                End If
                RaiseEvent AutoDiscovery_Progress_Changed(1)
                AutoDiscovery_Status = "UPD port 30718 opened"
            Catch ex As ArgumentNullException
                AutoDiscovery_Status = "Error, thread terminated"
                AutoDiscovery_ProcentCompleted = -3
                RaiseEvent AutoDiscovery_Progress_Changed(-3)
                Exit Sub
            Catch
                AutoDiscovery_Status = "UPD port 30718 error opening"
                AutoDiscovery_ProcentCompleted = -2
                U.UDP_Close()
                U = Nothing
                RaiseEvent AutoDiscovery_Progress_Changed(-2)
                ' counter runs 0 to 4 before each retry, so the port is tried at most six times,
                ' 25 ms apart. Each retry builds a new UDP object.
                If counter < 5 Then
                    Threading.Thread.Sleep(25)
                    counter += 1
                    GoTo Retry
                Else
                    Exit Sub
                End If
            End Try

            RaiseEvent AutoDiscovery_Progress_Changed(1)
            AutoDiscovery_Status = "Sending telegram"
            AutoDiscovery_ProcentCompleted = 0
            ' The telegram is built fresh for each run, so every run uses a new TelegramID.
            DiscoverByte = Discovery_CreateDiscoverTelegram()
            U.Send_BroadcastMessage(DiscoverByte)
            Threading.Thread.Sleep(10)
            AutoDiscovery_Status = "Listening for reply"
            ' Each pass with no data waits 50 ms, so a quiet network takes about 5 seconds to
            ' finish. Passes that read data do not wait, which lets many replies end the loop
            ' sooner.
            For a = 1 To 100
                RaiseEvent AutoDiscovery_Progress_Changed(a)
                AutoDiscovery_ProcentCompleted = a
                If U.available > 0 Then
                    returnbyte = U.Readavailable()
                    If IsNothing(returnbyte) Then
                    Else
                        ' Only replies whose first byte is &H90 are parsed. The &H10 discovery
                        ' telegram would fail this check.
                        If returnbyte(0) = &H90 Then
                            Try
                                ' When parsing fails, R is Nothing and that reply is dropped.
                                R = Discovery_ConvertBytesToDevice(System.Text.Encoding.ASCII.GetString(returnbyte))
                                doubledevice = False

                                ' Replies are deduplicated by MAC. The snapshot from ToArray lets
                                ' the loop read the queue while the MAC check runs.
                                If _Devicesfound.Count > 0 Then
                                    TempR = _Devicesfound.ToArray
                                    For Each x In TempR
                                        If x.MAC = R.MAC Then doubledevice = True
                                    Next
                                End If
                                If doubledevice = False AndAlso R IsNot Nothing Then
                                    RaiseEvent AutoDiscovery_Progress_Changed(a)
                                    AutoDiscovery_Status = "Device found Converting"

                                    _Devicesfound.Enqueue(R)
                                End If
                            Catch
                            End Try
                            AutoDiscovery_Status = "Listening for reply"
                        End If
                    End If
                Else
                    Threading.Thread.Sleep(50)
                End If
            Next
            AutoDiscovery_ProcentCompleted = 100
            RaiseEvent AutoDiscovery_Progress_Changed(100)
            AutoDiscovery_Status = "Done"
            U.UDP_Close()
            ' _Busy is cleared before AutoDiscovery_Completed is raised, so the handler can
            ' already read the found devices.
            _Busy = False
            RaiseEvent AutoDiscovery_Completed()
        End Sub

        ''' <summary>
        ''' Returns Nothing while the worker is still running. After that it returns a snapshot of
        ''' the queue in arrival order.
        ''' </summary>
        Public ReadOnly Property AutoDiscovery_Get_found_Devices As Discovery_Device()
            Get
                If Not _Busy Then
                    Return _Devicesfound.ToArray()
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' This counter is Shared, so it keeps counting across instances and across both telegram
        ''' builders. It starts at 50 and is written as four bytes in machine order.
        ''' </summary>
        Private Shared TelegramID As UInteger = 50
        Private DiscoverByte As Byte()
        Private returnbyte As Byte()
        Private R As Discovery_Device
        Private TempR As Discovery_Device()
        Private doubledevice As Boolean = False
        ''' <summary>
        ''' Layout of the 16-byte telegram: byte 0 is &amp;H10, bytes 1 to 3 are zero, and bytes 4
        ''' to 9 are all &amp;HFF in the slot where Discovery_ChangeIPSettings puts a device MAC.
        ''' Bytes 10 to 13 hold TelegramID and bytes 14 and 15 are random.
        ''' </summary>
        Private Function Discovery_CreateDiscoverTelegram() As Byte()
            Dim TempID As Byte() = BitConverter.GetBytes(TelegramID)
            TelegramID = TelegramID + 1
            Dim Telegram(15) As Byte
            Dim Rnd As New Random
            Telegram(0) = &H10
            Telegram(1) = &H0
            Telegram(2) = &H0
            Telegram(3) = &H0
            Telegram(4) = &HFF
            Telegram(5) = &HFF
            Telegram(6) = &HFF
            Telegram(7) = &HFF
            Telegram(8) = &HFF
            Telegram(9) = &HFF
            Telegram(10) = TempID(0)
            Telegram(11) = TempID(1)
            Telegram(12) = TempID(2)
            Telegram(13) = TempID(3)

            ' The upper bound of Random.Next is exclusive, so each random byte is 0 to 254.
            Telegram(14) = Rnd.Next(0, 255)
            Telegram(15) = Rnd.Next(0, 255)
            Return Telegram
        End Function
        ''' <summary>
        ''' Turns a reply into a Discovery_Device. Any exception, such as bad XML, too few
        ''' attributes or too few MAC groups, returns Nothing through the Catch.
        ''' </summary>
        Private Function Discovery_ConvertBytesToDevice(ByVal Input As String) As Discovery_Device
            Try
                Dim return_device As New Discovery_Device
                ' Drops the header bytes before the XML. If the reply has no "<", the string
                ' shrinks to empty and Substring throws, which returns Nothing.
                While Not Input.StartsWith("<")
                    Input = Input.Substring(1, Input.Length - 1)
                End While
                ' Null characters are removed only for parsing. RAWxmlString below keeps the text
                ' with them.
                Dim oReader As New System.IO.StringReader(Input.Replace(vbNullChar, ""))
                Dim oXmlDoc As New XmlDocument()
                ' With no resolver, the document can't pull in external entities or DTDs while
                ' loading.
                oXmlDoc.XmlResolver = Nothing
                oXmlDoc.Load(oReader)
                With return_device
                    .RAWxmlString = Input
                    Dim MAC() As String
                    Dim key As String
                    For Each oItem As XmlElement In oXmlDoc.DocumentElement
                        ' The MAC comes from the root element's first attribute and is reset on
                        ' every item. It is uppercased and padded per group, so "0:6:77:a:1:2"
                        ' becomes "00:06:77:0A:01:02", the fixed-width form
                        ' Discovery_ChangeIPSettings slices.
                        .MAC = oXmlDoc.DocumentElement.Attributes(0).Value.ToString.ToUpper
                        MAC = .MAC.Split(":")
                        For i = 0 To MAC.Length - 1
                            MAC(i) = MAC(i).PadLeft(2, "0")
                        Next
                        .MAC = MAC(0) & ":" & MAC(1) & ":" & MAC(2) & ":" & MAC(3) & ":" & MAC(4) & ":" & MAC(5)
                        ' Each item's first attribute is the key and the second is the value. The
                        ' key is lowercased, so matching ignores case.
                        key = oItem.Attributes(0).Value.ToString.ToLower
                        Select Case key
                            Case "ipaddress"
                                .IPaddress = oItem.Attributes(1).Value.ToString
                            Case "macaddr"
                                ' A macaddr item replaces the padded MAC, but the next item sets
                                ' it again from the root. The item's value is kept only when it is
                                ' the last item.
                                .MAC = oItem.Attributes(1).Value.ToString
                            Case "ipmask"
                                .SubnetMask = oItem.Attributes(1).Value.ToString
                            Case "ipgateway"
                                .GateWay = oItem.Attributes(1).Value.ToString
                            Case "hostportno"
                                .Hostport = oItem.Attributes(1).Value.ToString
                            Case "devicetype"
                                .DeviceType = oItem.Attributes(1).Value.ToString
                            Case "firmwareversion"
                                .FirmWareVersion = oItem.Attributes(1).Value.ToString
                            Case "serialnumber"
                                .SerialNumber = oItem.Attributes(1).Value.ToString
                            Case "ordernumber"
                                .Ordernumber = oItem.Attributes(1).Value.ToString
                            Case "locationname"
                                .LocationName = oItem.Attributes(1).Value.ToString
                            Case "hasdhcpclient"
                                ' Boolean.Parse accepts "true" or "false" in any case. Any other
                                ' text throws and drops the whole device.
                                .HAsDHCPclient = Boolean.Parse(oItem.Attributes(1).Value)
                            Case "dhcpclientenabled"
                                ' This check is case-sensitive and matches only "TRUE". The
                                ' read-only flag needs a third attribute on this item.
                                If oItem.Attributes(1).Value.ToString = "TRUE" Then .DHCPenabled = True : .HAsDHCPclient = True Else .DHCPenabled = False
                                If oItem.Attributes(2).Value.ToString = "TRUE" Then .DHCPisReadOnly = True Else .DHCPisReadOnly = False
                        End Select
                    Next
                End With
                Return return_device
            Catch
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Broadcasts the new address and mask for one device. It returns True once the telegram is
        ''' sent; no reply is awaited.
        ''' </summary>
        Public Function Discovery_ChangeIPSettings(ByVal Device As Discovery_Device, ByVal IPaddress As String, ByVal SubnetMask As String) As Boolean
            Dim IPconfigXML As String = Nothing
            ' For a device with a DHCP client, the payload also turns DHCP off, so the static
            ' values take effect.
            If Device.HAsDHCPclient = True Then
                IPconfigXML = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbNewLine & "<IPconfig MACAddr=""" & Device.MAC.ToLower & """>" & vbNewLine _
                     & "<Item key=""IPAddress"" value=""" & IPaddress & """/><Item key=""IPMask"" value=""" & SubnetMask & """/>" & vbNewLine _
                     & "<Item key=""DHCPClientEnabled"" value=""FALSE""/></IPconfig>"
            Else
                IPconfigXML = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbNewLine & "<IPconfig MACAddr=""" & Device.MAC.ToLower & """>" & vbNewLine _
                 & "<Item key=""IPAddress"" value=""" & IPaddress & """/><Item key=""IPMask"" value=""" & SubnetMask & """/>" & vbNewLine _
                 & "</IPconfig>"
            End If

            Dim Telegramlength As UInt16 = IPconfigXML.Length
            Dim LenArray As Byte() = BitConverter.GetBytes(Telegramlength)

            ' ASCII encoding gives one byte per character, so the payload matches the length
            ' written into the header.
            Dim XMLData As Byte() = System.Text.Encoding.ASCII.GetBytes(IPconfigXML)
            Dim TempID As Byte() = BitConverter.GetBytes(TelegramID)
            TelegramID = TelegramID + 1
            Dim Rnd As New Random

            Dim Telegram(15) As Byte
            Telegram(0) = &H11
            Telegram(1) = &H0
            ' The length goes out high byte first: LenArray is in machine order, so index 1 is
            ' read before index 0. IPconfigXML.Length equals the byte count only because ASCII gives
            ' one byte per character. Assigning a length over 65535 to UInt16 throws.
            Telegram(2) = LenArray(1)
            Telegram(3) = LenArray(0)
            ' Bytes 4 to 9 are the device MAC, parsed from the two hex digits at positions 0, 3,
            ' 6, 9, 12 and 15. This needs the "XX:XX:XX:XX:XX:XX" form that
            ' Discovery_ConvertBytesToDevice produces.
            Telegram(4) = Convert.ToByte(Device.MAC.Substring(0, 2), 16)
            Telegram(5) = Convert.ToByte(Device.MAC.Substring(3, 2), 16)
            Telegram(6) = Convert.ToByte(Device.MAC.Substring(6, 2), 16)
            Telegram(7) = Convert.ToByte(Device.MAC.Substring(9, 2), 16)
            Telegram(8) = Convert.ToByte(Device.MAC.Substring(12, 2), 16)
            Telegram(9) = Convert.ToByte(Device.MAC.Substring(15, 2), 16)


            Telegram(10) = TempID(0)
            Telegram(11) = TempID(1)
            Telegram(12) = TempID(2)
            Telegram(13) = TempID(3)
            Telegram(14) = Rnd.Next(0, 255)
            Telegram(15) = Rnd.Next(0, 255)
            ' The array grows so the XML follows the 16-byte header, starting at index 16.
            ReDim Preserve Telegram(0 To 16 + XMLData.Length)
            For i = 0 To XMLData.Length - 1
                Telegram(16 + i) = XMLData(i)
            Next
            ' A new socket is opened on port 30718 for this send only and closed right after. If a
            ' discovery thread still holds the port, UDP_open may fail and the method returns
            ' False.
            Dim U As New UDP
            Try
                If Not U.UDP_open(30718, 30718) Then Return False
                U.Send_BroadcastMessage(Telegram)
                U.UDP_Close()
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class
    Public Class NetPopulation
        Public Event AutoPopulate_NetWork_Status_Changed(ByVal PercentComplete As Integer)
        Public Event AutoPopulate_NetWork_Completed()
        ''' <summary>
        ''' Shared across instances and never cleared, so each adapter address seen in any run is
        ''' kept out of later candidate lists.
        ''' </summary>
        Private Shared CheckedIPs As Generic.Queue(Of String)
        ''' <summary>
        ''' Shared queues filled by the Ping threads. Whos_Online replaces them at the start of each
        ''' run.
        ''' </summary>
        Private Shared OnlineIP As New Concurrent.ConcurrentQueue(Of String)
        Private Shared OfflineIP As New Concurrent.ConcurrentQueue(Of String)

        Private Shared counter As Integer = 0

        Private NICs() As NICinfo
        Private IPstr() As String
        Private Class IPpopulation
            Public Online() As String
            Public Offline() As String
        End Class
        Private IPpop As IPpopulation
        Private ret As AutoNet
        Private _AutoPopulate_NetWork_ProcentCompleted As Integer = -1
        Private AutoPopulate_NetWork_Status As String = ""
        Private T As Threading.Thread
        Private _Netpopulation As AutoNet = Nothing
        Private _ThreadBusy As Boolean = False

        ''' <summary>
        ''' OnlineIPs, OfflineIPs and Netpopulation return Nothing while the worker runs. Busy tells
        ''' when they are ready.
        ''' </summary>
        ReadOnly Property OnlineIPs As String()
            Get
                If Not _ThreadBusy Then
                    Return IPpop.Online
                End If
                Return Nothing
            End Get
        End Property
        ReadOnly Property OfflineIPs As String()
            Get
                If Not _ThreadBusy Then
                    Return IPpop.Offline
                End If
                Return Nothing
            End Get
        End Property

        ReadOnly Property Netpopulation As AutoNet
            Get
                If Not _ThreadBusy Then
                    Return _Netpopulation
                End If
                Return Nothing
            End Get
        End Property

        ReadOnly Property Busy As Boolean
            Get
                Return _ThreadBusy
            End Get
        End Property

        ReadOnly Property PercentCompleted As Integer
            Get
                Return _AutoPopulate_NetWork_ProcentCompleted
            End Get
        End Property
        ReadOnly Property Status As String
            Get
                Return AutoPopulate_NetWork_Status
            End Get
        End Property

        ''' <summary>
        ''' _ThreadBusy is set before the thread starts, so Busy reads True from the moment New
        ''' returns.
        ''' </summary>
        Sub New()
            T = New Threading.Thread(AddressOf WorkerThread)
            _ThreadBusy = True
            T.Start()
        End Sub

        ''' <summary>
        ''' Steps run in a fixed order: adapters, then candidate addresses, then pings, then ARP.
        ''' Each step feeds the next, and progress moves in steps of 15.
        ''' </summary>
        Private Sub WorkerThread()
            _AutoPopulate_NetWork_ProcentCompleted = 0
            RaiseEvent AutoPopulate_NetWork_Status_Changed(0)
            AutoPopulate_NetWork_Status = "Creating array's"
            ret = New AutoNet
            _AutoPopulate_NetWork_ProcentCompleted = 15
            RaiseEvent AutoPopulate_NetWork_Status_Changed(15)

            IPpop = New IPpopulation
            _AutoPopulate_NetWork_ProcentCompleted = 30
            AutoPopulate_NetWork_Status = "Retrieving networkadapters"
            RaiseEvent AutoPopulate_NetWork_Status_Changed(30)
            NICs = NICinfo.GetNICs
            _AutoPopulate_NetWork_ProcentCompleted = 45
            AutoPopulate_NetWork_Status = "Calculating possible subnets"
            RaiseEvent AutoPopulate_NetWork_Status_Changed(45)
            IPstr = CalCulate_Subnet_IPs(NICs)
            _AutoPopulate_NetWork_ProcentCompleted = 60
            AutoPopulate_NetWork_Status = "Checking online IP's"
            RaiseEvent AutoPopulate_NetWork_Status_Changed(60)
            IPpop = Whos_Online(IPstr)
            'OnlineIP's zijn gevufd tijdens Whos_online.
            _AutoPopulate_NetWork_ProcentCompleted = 75
            AutoPopulate_NetWork_Status = "Resolving online IP's"
            RaiseEvent AutoPopulate_NetWork_Status_Changed(75)
            ret.Offline = IPpop.Offline
            ' _ThreadBusy is cleared before AutoPopulate_NetWork_Completed is raised, so the
            ' handler can read OnlineIPs, OfflineIPs and Netpopulation.
            ret.Online = ResolveIPs(IPpop.Online)
            _Netpopulation = ret
            _ThreadBusy = False
            RaiseEvent AutoPopulate_NetWork_Completed()
            ' Progress reaches 100 and "Done" only after the completed event, so a handler of that
            ' event still sees 75.
            _AutoPopulate_NetWork_ProcentCompleted = 100
            AutoPopulate_NetWork_Status = "Done"
            RaiseEvent AutoPopulate_NetWork_Status_Changed(100)
        End Sub

        ''' <summary>
        ''' Starts one ping thread per parseable address and waits for all of them. The result holds
        ''' the online and offline addresses in completion order, not input order.
        ''' </summary>
        Private Shared Function Whos_Online(ByVal IPnumbers() As String) As IPpopulation
            OnlineIP = New Concurrent.ConcurrentQueue(Of String)
            OfflineIP = New Concurrent.ConcurrentQueue(Of String)
            Dim ip As IPAddress = Nothing
            Dim ICMPthreads As New List(Of Thread)
            'ping
            For i = 0 To IPnumbers.Length - 1
                ' A string that does not parse as an address gets no thread and appears in neither
                ' list.
                If IPAddress.TryParse(IPnumbers(i), ip) Then
                    Dim ICMPthread As Thread = New Thread(AddressOf Ping)
                    ICMPthread.Start(IPnumbers(i))
                    ICMPthreads.Add(ICMPthread)
                End If
            Next
            ' Every ping thread is joined, and each ping waits up to 100 ms, so every address ends
            ' up in the online or the offline list.
            For Each ICMPthread In ICMPthreads
                ICMPthread.Join()
            Next

            Dim ret As New IPpopulation
            ret.Online = OnlineIP.ToArray
            ret.Offline = OfflineIP.ToArray
            Return ret


        End Function
        ''' <summary>
        ''' Any status other than Success, including a timeout, counts as offline.
        ''' </summary>
        Private Shared Sub Ping(ByVal IP As String)
            Dim myPing As New Ping()
            ' 100 is the timeout in milliseconds.
            Dim reply As PingReply = myPing.Send(IP, 100)
            myPing.Dispose()
            If reply.Status = IPStatus.Success Then
                OnlineIP.Enqueue(IP)
            Else
                OfflineIP.Enqueue(IP)
            End If
        End Sub
        Public Shared Function CalCulate_Subnet_IPs(ByVal EthernetAdapters() As NICinfo) As String()
            Dim ret As New Queue(Of String)
            Dim IPtoadd As String() = Nothing

            If IsNothing(CheckedIPs) Then CheckedIPs = New Queue(Of String)
            For Each x In EthernetAdapters
                If IsNothing(x) = False And x.AdapterActive = True Then

                    If x.SubnetMask = "0.0.0.0" = False And IsNothing(x.SubnetMask) = False Then
                        If x.IPaddress = "0.0.0.0" = False And IsNothing(x.IPaddress) = False Then
                            IPtoadd = CalcIT(x.IPaddress, x.SubnetMask)
                            ' The adapter's own address is recorded before filtering, so addresses
                            ' already held by other adapters are also skipped.
                            CheckedIPs.Enqueue(x.IPaddress)
                            For Each ip In IPtoadd
                                Dim Assigned_IPs As Boolean = False
                                For Each mem In CheckedIPs.ToArray
                                    If mem = ip And Assigned_IPs = False Then Assigned_IPs = True
                                Next
                                If Assigned_IPs = False Then
                                    ' Adapters on overlapping subnets would otherwise add the same
                                    ' candidate twice.
                                    If ret.Contains(ip) = False Then ret.Enqueue(ip)
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            Return ret.ToArray
        End Function

        ''' <summary>
        ''' Lists every address in the subnet of IPaddr, apart from IPaddr itself. Any exception
        ''' returns Nothing.
        ''' </summary>
        Private Shared Function CalcIT(ByVal IPaddr As String, ByVal Subnet As String) As String()

            Try
                Dim Parsed_IPaddress As IPAddress = IPAddress.Parse(IPaddr)
                Dim Parsed_Subnet As IPAddress = IPAddress.Parse(Subnet)

                counter = 0
                Dim ret As New Generic.Queue(Of String)
                'Subnet aanpassen
                Dim FirstOctets As New Queue(Of String)
                Dim SecondOctets As New Queue(Of String)
                Dim ThirdOctets As New Queue(Of String)
                Dim FourthOctets As New Queue(Of String)

                'verdelen van de strings. IP adres in array


                Dim AddressArray() As String = IPaddr.Split(".")
                Dim SubnetArray() As String = Subnet.Split(".")
                Dim Work As Queue(Of String) = Nothing
                Dim IPAddressNumber As Integer = Nothing
                Dim SubnetNumber As Integer = Nothing
                ' Each octet gets its own list of allowed values, and the lists are combined
                ' below.
                For a = 0 To 3
                    Select Case a
                        Case 0
                            Work = FirstOctets
                        Case 1
                            Work = SecondOctets
                        Case 2
                            Work = ThirdOctets
                        Case 3
                            Work = FourthOctets
                    End Select
                    ' The string octet is converted to a number for this comparison. Only a full
                    ' 255 keeps the address octet unchanged.
                    If SubnetArray(a) = 255 Then
                        'geen subnet toegevoegd
                        Work.Enqueue(AddressArray(a))

                    Else
                        ' Candidates run from 0 to 255. 0 and 255 are skipped in the first and last
                        ' octet. Example: octet 37 with mask octet 240 gives 37 And 240 = 32, so
                        ' i = 32 to 47 match, which is 16 values.
                        For i = 0 To 255
                            If ((a = 0 Or a = 3) And (i = 0 Or i = 255)) = False Then
                                IPAddressNumber = (i And SubnetArray(a))
                                SubnetNumber = (AddressArray(a) And SubnetArray(a))
                                If IPAddressNumber = SubnetNumber Then Work.Enqueue(i)
                            End If
                        Next
                    End If
                Next

                For Each a In FirstOctets
                    For Each b In SecondOctets
                        For Each c In ThirdOctets
                            For Each d In FourthOctets
                                Dim CandidateIP As String = String.Format("{0}.{1}.{2}.{3}", a, b, c, d)

                                If CandidateIP = IPaddr = False Then
                                    counter = counter + 1
                                    If counter = &H7FFF Then Return ret.ToArray
                                    ret.Enqueue(CandidateIP)
                                End If
                            Next
                        Next
                    Next
                Next
                Return ret.ToArray
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Shared Function ResolveIPs(ByVal IPnumbers() As String) As NetInfo()
            ' The result has one slot per input address, in the same order. The slot of an
            ' address whose MAC can't be resolved stays Nothing.
            Dim ret(IPnumbers.Length - 1) As NetInfo
            Dim curMac As String = Nothing
            For i = 0 To IPnumbers.Length - 1
                Dim MAC As String = Resolve_IP2MAC(IPnumbers(i))
                If IsNothing(MAC) = False Then
                    ' Example: "0006770A0102" becomes "00:06:77:0A:01:02".
                    curMac = String.Format("{0}:{1}:{2}:{3}:{4}:{5}", MAC.Substring(0, 2), MAC.Substring(2, 2), MAC.Substring(4, 2), MAC.Substring(6, 2), MAC.Substring(8, 2), MAC.Substring(10, 2))
                    ret(i) = New NetInfo
                    ret(i).IPaddress = IPnumbers(i)
                    ' Addresses that begin with this prefix have it replaced by a text tag, so
                    ' they no longer have six colon-separated groups.
                    If curMac.StartsWith("00:06:77:") Then
                        curMac = curMac.Replace("00:06:77:", "SICK_")
                    End If
                    ret(i).MACaddress = curMac
                End If
            Next

            Return ret
        End Function
    End Class
End Class
