Imports WelteRio
Imports Xunit

Public Class SubnetTests

    <Fact>
    Public Sub ComparesUnderBothMasks()
        Assert.True(NetTools.IsSameSubnet("10.77.0.249", "255.255.255.248", "10.77.0.250", "255.255.255.248"))
        ' 241 AND 248 gives 240, a different network from 248, so the hosts are not in the same
        ' subnet.
        Assert.False(NetTools.IsSameSubnet("10.77.0.249", "255.255.255.248", "10.77.0.241", "255.255.255.248"))
        ' An octet of 999 is not a valid address, and the comparison must report False rather than
        ' throw.
        Assert.False(NetTools.IsSameSubnet("10.77.0.249", "255.255.255.248", "10.77.0.999", "255.255.255.248"))
    End Sub

    <Fact>
    Public Sub ListsTheHostsBehindAShortMask()
        Dim nic As New Ethernet.NICinfo With {.IPaddress = "10.78.254.9", .SubnetMask = "255.255.254.0", .AdapterActive = True}
        Dim hosts = NetTools.NetPopulation.CalCulate_Subnet_IPs({nic})
        Assert.Equal(2 * 254 - 1, hosts.Length)
        Assert.Contains("10.78.254.1", hosts)
        Assert.Contains("10.78.255.254", hosts)
    End Sub

End Class

Public Class SerialTests

    <Fact>
    Public Sub SendWithoutAnOpenPortReturnsFalse()
        Dim port As New Serial
        ' No port was ever opened, so both Send overloads must refuse.
        Assert.False(port.Send("sRN DeviceIdent"))
        ' Closing a port that was never opened still reports success.
        Assert.True(port.Serial_Close())
        Assert.False(port.Send(New Byte() {2, 3}))
    End Sub

    <Fact>
    Public Sub OpenWithSettingsTheConstructorRefusesReturnsFalse()
        Dim port As New Serial
        Assert.False(port.Serial_Open("", Serial.baudrate._9600, IO.Ports.Parity.None, Serial.databits._8, Serial.Stopbits.one, 500))
        ' SerialPort refuses StopBits.None, so Serial_Open must turn that refusal into False
        ' rather than let it escape.
        Assert.False(port.Serial_Open("COM1", Serial.baudrate._9600, IO.Ports.Parity.None, Serial.databits._8, Serial.Stopbits.none, 2, 3, 500))
        Assert.False(port.ConnectionActive)
    End Sub

End Class
