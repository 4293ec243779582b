Public Class ConnectionTests
    <Fact>
    Public Sub ReadReturnsTheBytesThatArrived()
        Using standIn As New PluggedStandIn
            Dim device As UsbConnection = CType(Discovery.DiscoverUsb()(0), UsbConnection)
            device.Connect()
            ' An S3 record with no data (count 5, address 0, checksum FA), which the instrument acknowledges with one byte.
            device.Write(New Byte() {&HF, 5, 0, 0, 0, 0, &HFA}, 0, 7)
            Dim buffer(9) As Byte
            Assert.Equal(1, device.Read(buffer, 0, 10))
            Assert.Equal(&HFC, buffer(0))
            device.Disconnect()
        End Using
    End Sub
End Class
