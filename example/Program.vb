' Discovers SICK sensors, prints each one, then sends one CoLa-A command framed STX/ETX to the
' first sensor's host port and prints the reply.
' Usage: Example.exe [command]   (default: sRN DeviceIdent)
Imports WelteRio

Module Program

    ' Ends the process with Run's exit code at once: otherwise Mono may wait up to a minute at
    ' shutdown for an idle thread-pool worker that ran the library's asynchronous callbacks.
    Sub Main(ByVal args() As String)
        Environment.Exit(Run(args))
    End Sub

    Function Run(ByVal args() As String) As Integer
        Dim command As String = If(args.Length > 0, String.Join(" ", args), "sRN DeviceIdent")

        Console.WriteLine("Discovering SICK sensors...")
        Dim discovery As New NetTools.Devicediscovery
        Dim until As Date = Date.Now.AddSeconds(15)
        While discovery.IsBusy AndAlso Date.Now < until
            Threading.Thread.Sleep(100)
        End While
        Dim sensors As SICK_NetTools.Discovery_Device() = discovery.AutoDiscovery_Get_found_Devices
        If sensors Is Nothing OrElse sensors.Length = 0 Then
            Console.WriteLine("No sensor found.")
            Return 1
        End If
        For Each sensor In sensors
            Console.WriteLine("{0}  {1}  {2}", sensor.MAC, sensor.IPaddress, sensor.DeviceType)
        Next

        Dim first As SICK_NetTools.Discovery_Device = sensors(0)
        Dim client As New Ethernet.TCP_client
        If Not client.Client_Connect(first.IPaddress, CInt(first.Hostport)) Then
            Console.WriteLine("Could not connect to {0}:{1}", first.IPaddress, first.Hostport)
            Return 1
        End If
        Console.WriteLine("Sent:  " & command)
        client.SendString(command, Ethernet.TCP_client.FramingTypes.Stx_Etx)

        ' The reply ends with ETX; it may come in several chunks.
        Dim reply As String = ""
        until = Date.Now.AddSeconds(3)
        While Not reply.EndsWith(ChrW(3)) AndAlso Date.Now < until
            If client.Available > 0 Then reply &= client.Readavailable_string() Else Threading.Thread.Sleep(20)
        End While
        Console.WriteLine("Reply: " & reply.Trim(ChrW(2), ChrW(3)))
        client.Client_Disconnect()
        Return If(reply.EndsWith(ChrW(3)), 0, 1)
    End Function

End Module
