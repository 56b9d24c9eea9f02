Imports WelteRio
Imports Xunit

' Runs against the USB sensor stand-in (stubs/usb-device) on LD_LIBRARY_PATH.
Public Class UsbTests

    ''' <summary>
    ''' Builds a device record with description "TiM" and the given vendor and product IDs; the
    ''' tests differ only in product ID, which decides whether opening succeeds.
    ''' </summary>
    Private Shared Function Sensor(ByVal vid As String, ByVal pid As String) As USB.USBdev
        Dim dev As New USB.USBdev
        dev.Device_Description = "TiM"
        dev.Vendor_ID = vid
        dev.Product_ID = pid
        Return dev
    End Function

    <Fact>
    Public Sub SendsAndReadsBackThroughTheSensor()
        Dim raised As Integer = 0
        ' Interlocked keeps the count right if the event fires off the test thread.
        Dim handler As USB.NewDataAvailableEventHandler = Sub() Threading.Interlocked.Increment(raised)
        AddHandler USB.NewDataAvailable, handler
        Try
            Assert.True(USB.USB_Connect(Sensor("19A2", "5001")))
            Assert.True(USB.ConnectionActive)

            Assert.True(USB.Send("sRN DeviceIdent"))
            ' Reads only once bytes are available; the text read must equal the text sent.
            Assert.True(WaitFor(Function() USB.available > 0))
            Assert.Equal("sRN DeviceIdent", USB.Readavailable_string())
            Assert.True(USB.Send(New Byte() {2, 0, 255, 3}))
            Assert.True(WaitFor(Function() USB.available > 0))
            Assert.Equal(New Byte() {2, 0, 255, 3}, USB.Readavailable())
            ' Two sends must raise the event exactly twice, once per received block.
            Assert.Equal(2, raised)

            Assert.True(USB.USB_Disconnect())
            Assert.False(USB.ConnectionActive)
        Finally
            ' Runs even after a failed assertion, so the handler and connection on the shared USB
            ' class don't carry into the other test.
            RemoveHandler USB.NewDataAvailable, handler
            USB.USB_Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub ReportsErrors()
        ' Disconnecting with nothing open returns False instead of throwing.
        Assert.False(USB.USB_Disconnect())
        Dim ex = Assert.Throws(Of Exception)(Function() USB.USB_Connect(Sensor("19A2", "5002")))
        Assert.Equal("Error opening device", ex.Message)
        Assert.False(USB.USB_Disconnect())
        ' With no connection, Send throws rather than returning False.
        ex = Assert.Throws(Of Exception)(Function() USB.Send(""))
        Assert.StartsWith("Writer Error: ", ex.Message)
    End Sub

End Class
