''' <summary>
''' Checks how USB discovery reads the serial drivers' device lists from the registry. Each test
''' clears the usbser and FTSER2K Enum keys and the device keys it made, writes its own entries with
''' Register, calls Discovery, and clears them again in Finally so no entry reaches another test.
''' The registered list collects the device key paths so Unplug can delete them.
''' </summary>
Public Class DiscoveryTests
    Private Const SERVICES As String = "SYSTEM\CurrentControlSet\Services\"
    Private Const INSTALLED As String = "SYSTEM\CurrentControlSet\Enum\"
    Private ReadOnly registered As New List(Of String)

    ' Lists the devices under the driver's Enum key as Windows does; a port number gives the device
    ' its Device Parameters\PortName.
    Private Sub Register(ByVal driver As String, ByVal devices As String(), ByVal ports As Integer())
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(SERVICES & driver & "\Enum")
            ' Count and the values named 0, 1, 2 follow the Windows layout, so Count must equal
            ' the number of names written.
            key.SetValue("Count", devices.Length)
            For n As Integer = 0 To devices.Length - 1
                key.SetValue(n.ToString(), devices(n))
                ' A port of 0 writes no Device Parameters key, so that device has no PortName.
                If ports(n) > 0 Then
                    Using parameters As RegistryKey = Registry.LocalMachine.CreateSubKey(INSTALLED & devices(n) & "\Device Parameters")
                        parameters.SetValue("PortName", "COM" & ports(n))
                    End Using
                    ' Only devices given a port get a key under Enum, so only those need removing
                    ' later.
                    registered.Add(INSTALLED & devices(n))
                End If
            Next
        End Using
    End Sub

    ' Takes the drivers' lists and the devices' keys away again.
    Private Sub Unplug()
        ' The False argument makes a missing key no error, so Unplug can run before anything was
        ' registered.
        Registry.LocalMachine.DeleteSubKeyTree(SERVICES & "usbser\Enum\", False)
        Registry.LocalMachine.DeleteSubKeyTree(SERVICES & "FTSER2K\Enum\", False)
        For Each key As String In registered
            Registry.LocalMachine.DeleteSubKeyTree(key, False)
        Next
    End Sub

    <Fact>
    Public Sub KnownProductsOfBothDriversAreListedAndOtherEntriesSkipped()
        Unplug()
        Try
            Register("usbser", {"USB\VID_0683&PID_1450\A", "USB\VID_0403&PID_6001\B", "USB\VID_0683&PID_1490\C", "USB\VID_0683&PID_20",
                                "USB\VID_0683&PID_1550\D", "USB\VID_0683&PID_9999\E", "USB\VID_0683&PID_2450\F"}, {1, 0, 2, 0, 3, 0, 4})
            Register("FTSER2K", {"USB\VID_0683&PID_2009\G"}, {12})
            Dim found As String() = Discovery.DiscoverUsb().Select(Function(c) c.Model & " " & CType(c, UsbConnection).Port).ToArray()
            ' Expected are the entries with a port, usbser's in index order and then FTSER2K's; B,
            ' the short PID_20 and PID_9999 are left out.
            Assert.Equal({"DI-145 COM1", "DI-149 COM2", "DI-155 COM3", "DI-245 COM4", "DI-2008 COM12"}, found)
            Assert.Equal(found.Length, Discovery.DiscoverAll().Length)
        Finally
            Unplug()
        End Try
    End Sub

    <Fact>
    Public Sub MissingKeysSkipOnlyTheirDevices()
        Unplug()
        ' With both lists cleared, discovery must find nothing.
        Assert.Empty(Discovery.DiscoverUsb())
        Try
            ' Both devices have the same product, but B has no PortName, so only A's COM1 may be
            ' found.
            Register("usbser", {"USB\VID_0683&PID_2009\A", "USB\VID_0683&PID_2009\B"}, {1, 0})
            Assert.Equal({"COM1"}, Discovery.DiscoverUsb().Select(Function(c) CType(c, UsbConnection).Port).ToArray())
        Finally
            Unplug()
        End Try
    End Sub
End Class
