Imports System.Net
Imports WelteRio
Imports Xunit

' These run inside the test network (stubs/testnet), with stubs/iphlpapi on LD_LIBRARY_PATH.
Public Class NetPopulationTests

    <Fact>
    Public Sub ScansTheSubnetAndNamesTheSensor()
        RequireTestNet()
        Dim onlineAtCompletion As String() = Nothing
        Dim population As New NetTools.NetPopulation
        ' Reading OnlineIPs inside the Completed handler checks that the list is already filled
        ' when the event is raised, not only afterwards.
        AddHandler population.AutoPopulate_NetWork_Completed, Sub() onlineAtCompletion = population.OnlineIPs
        Assert.True(WaitFor(Function() onlineAtCompletion IsNot Nothing AndAlso Not population.Busy, 15000))

        ' Of the subnet's hosts only the sensor answers.
        Assert.Equal(New String() {SensorIP}, onlineAtCompletion)
        Assert.Equal(New String() {SensorIP}, population.OnlineIPs)
        ' The /29 subnet minus the host's own 249 gives 248 and 250 to 254; without the online
        ' sensor at 250, five offline hosts remain. Sorting makes the comparison independent of
        ' scan order.
        Assert.Equal(New String() {"10.77.0.248", "10.77.0.251", "10.77.0.252", "10.77.0.253", "10.77.0.254"},
                     population.OfflineIPs.OrderBy(Function(ip) ip))
        Dim sensor = Assert.Single(population.Netpopulation.Online)
        Assert.Equal(SensorIP, sensor.IPaddress)
        ' The expected name is SICK_ followed by the last three bytes of the sensor's MAC
        ' 00:06:77:0A:1B:02.
        Assert.Equal("SICK_0A:1B:02", sensor.MACaddress)
        ' Netpopulation.Offline must hold the same entries, in the same order, as OfflineIPs.
        Assert.Equal(population.OfflineIPs, population.Netpopulation.Offline)
    End Sub

End Class

Public Class ResolveTests

    <Fact>
    Public Sub ResolvesTheSensorsMAC()
        RequireTestNet()
        ' The string and IPAddress overloads both give the MAC as twelve upper-case hex digits
        ' with no separators.
        Assert.Equal("0006770A1B02", NetTools.Resolve_IP2MAC(SensorIP))
        Assert.Equal("0006770A1B02", NetTools.Resolve_IP2MAC(IPAddress.Parse(SensorIP)))
        Assert.Null(NetTools.Resolve_IP2MAC("10.77.0.254"))
    End Sub

End Class

Public Class NICinfoTests

    <Fact>
    Public Sub ListsTheTestHostsAdapter()
        RequireTestNet()
        Dim nic = Assert.Single(Ethernet.NICinfo.GetNICs(), Function(n) n.IPaddress = HostIP)
        Assert.Equal(SensorMask, nic.SubnetMask)
        ' The adapter's MAC uses colons and upper case, unlike the bare form that Resolve_IP2MAC
        ' returns.
        Assert.Matches("^([0-9A-F]{2}:){5}[0-9A-F]{2}$", nic.MACaddress)
        Assert.True(nic.AdapterActive)
        ' With the real adapter as input, the host list leaves out the adapter's own 249 but keeps
        ' 248.
        Assert.Equal(New String() {"10.77.0.248", "10.77.0.250", "10.77.0.251", "10.77.0.252", "10.77.0.253", "10.77.0.254"},
                     NetTools.NetPopulation.CalCulate_Subnet_IPs({nic}))

        Dim assigned = nic.GetAssignedIPAddresses()
        Assert.Contains(IPAddress.Parse(HostIP), assigned)
        ' The adapter's assigned addresses must not include any loopback address.
        Assert.DoesNotContain(assigned, Function(a) IPAddress.IsLoopback(a))
    End Sub

End Class
