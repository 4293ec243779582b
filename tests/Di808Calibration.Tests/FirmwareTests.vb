Imports System.Reflection

Public Class FirmwareTests
    Private ReadOnly here As String = Path.GetDirectoryName(GetType(FirmwareTests).Assembly.Location)

    Private Shared Function CallPrivate(ByVal form As Calibration, ByVal name As String, ByVal ParamArray args As Object()) As Integer
        ' Reflection reaches a non-public instance method by name and casts its result to Integer;
        ' an exception inside arrives wrapped in TargetInvocationException.
        Return CInt(GetType(Calibration).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, args))
    End Function

    ' Connects the first instrument discovered, as the Update Firmware button does, and hands it to the form.
    Private Shared Function ConnectFirst(ByVal form As Calibration) As UsbConnection
        Dim device As UsbConnection = CType(Discovery.DiscoverUsb()(0), UsbConnection)
        device.Connect()
        ' Without this connection in the form's usbdevice property, the programming methods would
        ' have no instrument to talk to.
        GetType(Calibration).GetProperty("usbdevice", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, device)
        Return device
    End Function

    ' Each data record of the file must stand at its address in the image.
    Private Shared Sub AssertImageHolds(ByVal image As Byte(), ByVal address As String, ByVal data As String)
        ' Example: address "0010" and data "AB01" check that image(16) is &HAB and image(17) is 1.
        Dim start As Integer = Convert.ToInt32(address, 16)
        For n As Integer = 0 To data.Length \ 2 - 1
            Assert.Equal(Convert.ToByte(data.Substring(2 * n, 2), 16), image(start + n))
        Next
    End Sub

    <Fact>
    Public Sub UpdateWritesBothFirmwareFilesIntoTheInstrument()
        Using standIn As New PluggedStandIn, form As New Calibration
            Dim device As UsbConnection = ConnectFirst(form)
            Assert.Equal(0, CallPrivate(form, "ProgramMicro2008", Path.Combine(here, "data", "DI2008.mot")))
            device.Disconnect()
            device = ConnectFirst(form)
            Assert.Equal(0, CallPrivate(form, "ProgramADUCM808", Path.Combine(here, "data", "ADC.hex"), Calibration.ADUCM_NORMAL_MODE))
            device.Disconnect()
            Assert.Equal(0, standIn.Messages)
            Dim main As Byte() = File.ReadAllBytes(Path.Combine(standIn.Folder, "main.bin"))
            For Each line As String In File.ReadAllLines(Path.Combine(here, "data", "DI2008.mot")).Where(Function(l) l.StartsWith("S3"))
                ' An S3 line holds the count at 2, the 8-digit address at 4, then data up to the
                ' two checksum digits.
                AssertImageHolds(main, line.Substring(4, 8), line.Substring(12, line.Length - 14))
            Next
            Dim adc As Byte() = File.ReadAllBytes(Path.Combine(standIn.Folder, "adc.bin"))
            ' Intel HEX keeps the record type at index 7, so only "00" data records are checked,
            ' with their 4-digit address at index 3.
            For Each line As String In File.ReadAllLines(Path.Combine(here, "data", "ADC.hex")).Where(Function(l) l.Substring(7, 2) = "00")
                AssertImageHolds(adc, line.Substring(3, 4), line.Substring(9, line.Length - 11))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub UnacknowledgedLineFailsTheMainFirmwareUpdate()
        Using standIn As New PluggedStandIn, form As New Calibration
            ' The instrument does not acknowledge a record whose checksum (its last byte) is wrong.
            Dim firmware As String = Path.Combine(standIn.Folder, "bad.mot")
            File.WriteAllLines(firmware, {"S00900004449323030389F", "S31500000000000102030405060708090A0B0C0D0E0F73", "S70500000000FA"})
            Dim device As UsbConnection = ConnectFirst(form)
            Assert.Equal(-1, CallPrivate(form, "ProgramMicro2008", firmware))
            device.Disconnect()
            ' The failure shows as exactly one message box.
            Assert.Equal(1, standIn.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ConvertSMOTtoByteFillsFromIndexOneAndRejectsBadLines()
        Using form As New Calibration
            Dim bytes(100) As Byte
            Assert.Equal(4, CallPrivate(form, "ConvertSMOTtoByte", bytes, "F00200FD"))
            ' Index 0 holds 0 and the pairs 02 00 FD stand at indexes 1 to 3.
            Assert.Equal(New Byte() {0, 2, 0, &HFD}, bytes.Take(4).ToArray())
            Assert.Equal(-2, CallPrivate(form, "ConvertSMOTtoByte", bytes, ""))
            ' An empty line and one of 101 characters both give -2, while non-hex text gives -3.
            Assert.Equal(-2, CallPrivate(form, "ConvertSMOTtoByte", bytes, New String("0"c, 101)))
            Assert.Equal(-3, CallPrivate(form, "ConvertSMOTtoByte", bytes, "S3XY"))
        End Using
    End Sub

    <Fact>
    Public Sub FirmwareLookupFailsWithoutAFileInTheProgramFolder()
        Using form As New Calibration
            Dim name As String = "unchanged"
            ' No PluggedStandIn changes the working folder here, and both lookups must fail
            ' without touching name.
            Assert.Equal(-1, form.GetFilename(name))
            Assert.Equal(-1, form.GetADCFilename(name))
            Assert.Equal("unchanged", name)
        End Using
    End Sub
End Class
