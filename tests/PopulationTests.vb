Imports System.Net
Imports WelteRio
Imports Xunit

' These run inside the test network (stubs/testnet), with stubs/iphlpapi on LD_LIBRARY_PATH.
Public Class NetPopulationTests

    <Fact>
    Public Sub ScansTheSubnetAndNamesTheSensor()
        RequireTestNet()
        Dim completed As Boolean = False
        Dim population As New NetTools.NetPopulation
        AddHandler population.AutoPopulate_NetWork_Completed, Sub() completed = True
        Assert.True(WaitFor(Function() Not population.Busy, 15000))
        Assert.True(completed)

        Assert.Equal(New String() {SensorIP}, population.OnlineIPs)
        ' Only the last ping is waited for, so an address with no host may be missing here.
        Assert.NotEmpty(population.OfflineIPs)
        Assert.All(population.OfflineIPs, Sub(ip) Assert.Contains(ip, {"10.77.0.248", "10.77.0.251", "10.77.0.252", "10.77.0.253", "10.77.0.254"}))
        Dim sensor = Assert.Single(population.Netpopulation.Online)
        Assert.Equal(SensorIP, sensor.IPaddress)
        Assert.Equal("SICK_0A:1B:02", sensor.MACaddress)
        Assert.Equal(population.OfflineIPs, population.Netpopulation.Offline)
    End Sub

End Class

Public Class ResolveTests

    <Fact>
    Public Sub ResolvesTheSensorsMAC()
        RequireTestNet()
        Assert.Equal("0006770A1B02", NetTools.Resolve_IP2MAC(SensorIP))
        Assert.Equal("0006770A1B02", NetTools.Resolve_IP2MAC(IPAddress.Parse(SensorIP)))
        Assert.Equal("000000000000", NetTools.Resolve_IP2MAC("10.77.0.254"))
    End Sub

End Class

Public Class NICinfoTests

    <Fact>
    Public Sub ListsTheTestHostsAdapter()
        RequireTestNet()
        Dim nic = Assert.Single(Ethernet.NICinfo.GetNICs(), Function(n) n.IPaddress = HostIP)
        Assert.Equal(SensorMask, nic.SubnetMask)
        Assert.Matches("^([0-9A-F]{2}:){5}[0-9A-F]{2}$", nic.MACaddress)
        Assert.True(nic.AdapterActive)
        Assert.Equal(New String() {"10.77.0.248", "10.77.0.250", "10.77.0.251", "10.77.0.252", "10.77.0.253", "10.77.0.254"},
                     NetTools.NetPopulation.CalCulate_Subnet_IPs({nic}))

        Dim assigned = nic.GetAssignedIPAddresses()
        Assert.Contains(IPAddress.Parse(HostIP), assigned)
        Assert.DoesNotContain(assigned, Function(a) IPAddress.IsLoopback(a))
    End Sub

End Class
