Option Compare Text
Option Explicit On
Option Strict On
Option Infer Off

Imports System.IO.Ports
Imports Microsoft.Win32
Imports System.Management

Public NotInheritable Class Discovery
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns an empty array when USB discovery yields Nothing.
    ''' </summary>
    Public Shared Function DiscoverAll() As IConnection()
        Dim connectionlist As New List(Of IConnection)
        Dim discovered() As IConnection
        discovered = Discovery.DiscoverUsb
        If Not (discovered Is Nothing) Then connectionlist.AddRange(discovered)
        Return connectionlist.ToArray

    End Function

    ''' <summary>
    ''' Checks the usbser and FTSER2K service lists in turn and merges the results. Returns an
    ''' empty array when nothing matches, or Nothing if reading the registry throws.
    ''' </summary>
    Public Shared Function DiscoverUsb() As IConnection()
        Dim connectionlist As New List(Of IConnection)
        Dim discoveredUsb() As IConnection
        Try
            'Discover NT SER.SYS (usbser) driver based devices
            Using installed As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\"), connected As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\usbser\Enum\")
                discoveredUsb = UsbComEnumerateRegistry(installed, connected)
            End Using
            If Not (discoveredUsb Is Nothing) Then connectionlist.AddRange(discoveredUsb)

            'Discover FTSER2K driver based devices
            Using installed As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\"), connected As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\FTSER2K\Enum\")
                discoveredUsb = UsbComEnumerateRegistry(installed, connected)
            End Using
            If Not (discoveredUsb Is Nothing) Then connectionlist.AddRange(discoveredUsb)

            'Return completed list
            Return connectionlist.ToArray
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    'This function enumerates entries in the logical configuration table
    Private Shared Function UsbComEnumerateRegistry(ByVal regKeyInstalled As RegistryKey, ByVal regKeyConnected As RegistryKey) As IConnection()
        ' Reads each service Enum entry by index and returns one UsbConnection per recognised
        ' product ID. An entry is skipped when its ID is unknown or not hexadecimal.
        Dim ConnectionList As New List(Of IConnection)
        Dim regKey As RegistryKey
        Dim pid As Integer
        Dim ports As Integer
        Dim port As Integer
        Dim device As String
        Dim connection As UsbConnection
        Dim digitIndex As Integer
        Dim productStr As String

        ' OpenSubKey gives Nothing when the key does not exist. The result is then Nothing
        ' rather than an empty array.
        If regKeyConnected Is Nothing Or regKeyInstalled Is Nothing Then
            UsbComEnumerateRegistry = Nothing
            Exit Function
        End If

        'Exit on older operating systems.
        If Environment.OSVersion.Version.Major <= 4 Then
            UsbComEnumerateRegistry = Nothing
            Exit Function
        End If

        Try
            connection = Nothing

            'Loop through the USB port registry searching for all DI-related entries
            ports = CInt(regKeyConnected.GetValue("Count")) - 1
            ' A missing Count converts to 0, giving an upper bound of -1, so the loop body
            ' never runs.
            For port = 0 To ports
                device = CStr(regKeyConnected.GetValue(port.ToString))
                ' String.Contains is case-sensitive regardless of Option Compare, so the entry
                ' is upper-cased first.
                If device.ToUpper().Contains(UsbConnection.VID_Pribero_S) Then
                    'We found the PRIBERO VID, now check for empty device strings or invalid data.
                    If device.Length < 21 Then
                        'An invalid device string was found.
                        Continue For
                    End If

                    If device.ToUpper().Contains("PID_") Then
                        'Extract the Product ID
                        digitIndex = device.ToUpper().IndexOf("PID_") + 4 'PID_XXXX
                        productStr = device.Substring(digitIndex, 4)
                        Try
                            ' For example, an entry holding PID_1450 yields the four
                            ' characters 1450, which parse as hex to 5200 and select DI-145.
                            pid = CInt(UInt32.Parse(productStr, Globalization.NumberStyles.HexNumber))
                        Catch ex As Exception
                            Continue For
                        End Try

                        Select Case pid
                            Case 5200 ' 0x1450
                                connection = New UsbConnection("DI-145")
                            Case 5264 ' 0x1490
                                connection = New UsbConnection("DI-149")
                            Case 5456 ' 0x1550
                                connection = New UsbConnection("DI-155")
                            Case 9296 ' 0x2450
                                connection = New UsbConnection("DI-245")
                            Case 8201 ' 0x2009
                                connection = New UsbConnection("DI-2008")
                            Case Else
                                'If the Product ID is unknown then skip this entry.
                                connection = Nothing
                        End Select

                        If Not (connection Is Nothing) Then
                            ' A missing Device Parameters key or PortName value skips this entry.
                            Try
                                regKey = regKeyInstalled.OpenSubKey(device & "\Device Parameters")
                                ' Keeps the text after the first three characters of PortName, so
                                ' a value of COM12 yields COM12.
                                connection.Port = "COM" & CStr(regKey.GetValue("PortName")).Substring(3)
                                regKey.Close()
                            Catch ex As Exception
                                Continue For
                            End Try
                            ConnectionList.Add(connection)
                        End If
                    End If

                Else
                    Continue For
                End If
            Next port
        Catch ex As Exception
            ' Any other failure, such as an entry value that is Nothing, makes the whole scan
            ' return Nothing rather than a partial list.
            UsbComEnumerateRegistry = Nothing
            Exit Function
        End Try

        'Return a collection containing all of the detected instruments.
        Return ConnectionList.ToArray

    End Function

    Public Shared Function DiscoverSerial(ByVal SerialNumber As String) As IConnection
        Dim devices() As IConnection
        Dim connection As IConnection
        Dim index As Integer

        devices = DiscoverAll()

        For index = 0 To devices.Length - 1
            connection = devices(index)
            If Not (connection Is Nothing) Then

            End If
        Next
        Return Nothing
    End Function

End Class
