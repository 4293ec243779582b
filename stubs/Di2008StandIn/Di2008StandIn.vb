' Stand-in for a DI-2008 data logger: the instrument is a device and can't be had here. Run by mono
' with the program's folder as argument, it plugs in as Windows shows a usbser device: a
' pseudo-terminal linked as COM<n> in that folder and registered under HKEY_LOCAL_MACHINE. It takes
' the main firmware (S3 records) and then the ADC chip's firmware (aducmfirmware commands) the way
' Calibration.vb sends them, writes each flash as main.bin and adc.bin in that folder, and unplugs
' (removes the link and its registry entries) when its standard input ends.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Module Di2008StandIn
    Const O_RDWR As Integer = 2
    Const O_NOCTTY As Integer = &H100
    Const SERVICE_ENUM As String = "SYSTEM\CurrentControlSet\Services\usbser\Enum"
    Const DEVICE As String = "USB\VID_0683&PID_2009\STANDIN"

    <DllImport("libc.so.6")> Private Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc.so.6")> Private Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc.so.6")> Private Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc.so.6")> Private Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <DllImport("libc.so.6")> Private Function open(ByVal path As String, ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc.so.6")> Private Function tcgetattr(ByVal fd As Integer, ByVal termios() As Byte) As Integer
    End Function
    <DllImport("libc.so.6")> Private Sub cfmakeraw(ByVal termios() As Byte)
    End Sub
    <DllImport("libc.so.6")> Private Function tcsetattr(ByVal fd As Integer, ByVal actions As Integer, ByVal termios() As Byte) As Integer
    End Function
    <DllImport("libc.so.6")> Private Function read(ByVal fd As Integer, ByVal buffer() As Byte, ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc.so.6")> Private Function write(ByVal fd As Integer, ByVal buffer() As Byte, ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc.so.6")> Private Function symlink(ByVal target As String, ByVal linkpath As String) As Integer
    End Function

    Private master As Integer
    Private folder As String
    Private link As String
    Private flash As New Dictionary(Of Long, Byte)
    Private records As Integer

    Sub Main(ByVal args() As String)
        folder = Path.GetFullPath(args(0))
        master = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then
            Console.Error.WriteLine("DI-2008 stand-in: no pseudo-terminal")
            Environment.Exit(1)
        End If
        Dim slaveName As String = Marshal.PtrToStringAnsi(ptsname(master))
        ' Holding the slave open keeps the pseudo-terminal alive while the program closes and
        ' reopens its port; raw mode passes the firmware's bytes unchanged.
        Dim slave As Integer = open(slaveName, O_RDWR Or O_NOCTTY)
        Dim termios(63) As Byte
        tcgetattr(slave, termios)
        cfmakeraw(termios)
        tcsetattr(slave, 0, termios)
        Dim port As String = "COM" & Path.GetFileName(slaveName)
        link = Path.Combine(folder, port)
        File.Delete(link)
        symlink(slaveName, link)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(SERVICE_ENUM)
            key.SetValue("Count", 1)
            key.SetValue("0", DEVICE)
            key.Flush()
        End Using
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Enum\" & DEVICE & "\Device Parameters")
            key.SetValue("PortName", port)
            key.Flush()
        End Using
        Dim unplug As New Threading.Thread(AddressOf WaitForUnplug)
        unplug.IsBackground = True
        unplug.Start()
        Console.WriteLine("DI-2008 stand-in plugged in as " & port & " (" & slaveName & ")")
        Do
            MainFirmwarePhase()
            AdcPhase()
        Loop
    End Sub

    Private Sub WaitForUnplug()
        Console.In.ReadToEnd()
        File.Delete(link)
        ' Unplugging takes the device off the driver's list; the driver's Enum key stays.
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(SERVICE_ENUM)
            key.SetValue("Count", 0)
            key.DeleteValue("0", False)
        End Using
        Registry.LocalMachine.DeleteSubKeyTree("SYSTEM\CurrentControlSet\Enum\" & DEVICE, False)
        Registry.LocalMachine.Flush()
        Console.WriteLine("DI-2008 stand-in unplugged")
        Environment.Exit(0)
    End Sub

    Private Function ReadByte() As Byte
        Dim b(0) As Byte
        Do While read(master, b, New IntPtr(1)).ToInt64() <> 1
            Threading.Thread.Sleep(10)
        Loop
        Return b(0)
    End Function

    Private Sub Send(ByVal data() As Byte)
        write(master, data, New IntPtr(data.Length))
    End Sub

    ' Packets of a command byte, a count byte and count bytes (an S-record's count, address, data
    ' and checksum): 0x00 erases, 0x0F stores one S3 record and answers 0xFC, 0xF0 resets into the
    ' ADC phase, as if re-plugged with the button pressed 5 times.
    Private Sub MainFirmwarePhase()
        flash.Clear()
        records = 0
        Do
            Dim command As Byte = ReadByte()
            Dim count As Integer = ReadByte()
            Dim body(count - 1) As Byte
            Dim sum As Integer = count
            For n As Integer = 0 To count - 1
                body(n) = ReadByte()
                sum += body(n)
            Next
            Select Case command
                Case &H0
                    flash.Clear()
                Case &HF
                    ' An S-record's checksum makes count, address, data and itself sum to 0xFF.
                    If (sum And &HFF) = &HFF Then
                        Store(ToAddress(body, 0), body, 4, count - 5)
                        Send(New Byte() {&HFC})
                    End If
                Case &HF0
                    SaveImage("main.bin", "main firmware")
                    Return
            End Select
        Loop
    End Sub

    ' Text commands ending in CR, each echoed. "aducmfirmware 070E" carries length, command,
    ' 4 address bytes, data and a checksum that sum to 0; E erases, W writes, R resets.
    Private Sub AdcPhase()
        flash.Clear()
        records = 0
        Do
            Dim line As String = ""
            Dim b As Byte = ReadByte()
            Do Until b = 13
                line &= Chr(b)
                b = ReadByte()
            Loop
            Send(Text.Encoding.ASCII.GetBytes(line & vbCr))
            If line = "initaducm 0" Then Return
            If Not line.StartsWith("aducmfirmware ") Then Continue Do
            Dim argument As String = line.Substring(14)
            Send(New Byte() {If(argument = "08" OrElse AdcCommand(argument), CByte(6), CByte(7))})
        Loop
    End Sub

    Private Function AdcCommand(ByVal argument As String) As Boolean
        If Not argument.StartsWith("070E") OrElse argument.Length < 16 OrElse argument.Length Mod 2 <> 0 Then Return False
        Dim body((argument.Length - 4) \ 2 - 1) As Byte
        Dim sum As Integer = 0
        Try
            For n As Integer = 0 To body.Length - 1
                body(n) = Convert.ToByte(argument.Substring(4 + 2 * n, 2), 16)
                sum += body(n)
            Next
        Catch ex As FormatException
            Return False
        End Try
        If (sum And &HFF) <> 0 OrElse body(0) + 2 <> body.Length Then Return False
        Select Case Chr(body(1))
            Case "E"
                flash.Clear()
            Case "W"
                Store(ToAddress(body, 2), body, 6, body(0) - 5)
            Case "R"
                SaveImage("adc.bin", "ADC firmware")
        End Select
        Return True
    End Function

    Private Function ToAddress(ByVal body() As Byte, ByVal start As Integer) As Long
        Return (CLng(body(start)) << 24) Or (CLng(body(start + 1)) << 16) Or (CLng(body(start + 2)) << 8) Or body(start + 3)
    End Function

    Private Sub Store(ByVal address As Long, ByVal body() As Byte, ByVal start As Integer, ByVal length As Integer)
        For n As Integer = 0 To length - 1
            flash(address + n) = body(start + n)
        Next
        records += 1
    End Sub

    ' The image runs from address 0 to the highest byte stored; bytes never written stay 0xFF.
    Private Sub SaveImage(ByVal name As String, ByVal phase As String)
        Dim size As Long = 0
        For Each address As Long In flash.Keys
            size = Math.Max(size, address + 1)
        Next
        Dim image(CInt(size) - 1) As Byte
        For n As Integer = 0 To image.Length - 1
            image(n) = &HFF
        Next
        For Each pair As KeyValuePair(Of Long, Byte) In flash
            image(CInt(pair.Key)) = pair.Value
        Next
        File.WriteAllBytes(Path.Combine(folder, name), image)
        Console.WriteLine("DI-2008 stand-in: " & phase & ", " & records & " records taken, " & flash.Count & " bytes stored in " & name)
    End Sub
End Module
