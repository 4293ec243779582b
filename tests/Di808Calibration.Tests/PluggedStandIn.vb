' Plugs in the DI-2008 stand-in with a new folder as the working folder, where Mono opens a port
' name such as COM7 and the stand-in links it. The update reports its errors in message boxes:
' they are counted and closed instead of waited on. Dispose unplugs the stand-in.
Public Class PluggedStandIn
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public Messages As Integer = 0
    Private ReadOnly previous As String = Environment.CurrentDirectory
    Private ReadOnly standIn As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim here As String = Path.GetDirectoryName(GetType(PluggedStandIn).Assembly.Location)
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(here, "Di2008StandIn.exe") & """ """ & Folder & """")
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        standIn = Process.Start(info)
        Assert.StartsWith("DI-2008 stand-in plugged in as COM", standIn.StandardOutput.ReadLine())
        Environment.CurrentDirectory = Folder
        AddHandler Application.Idle, AddressOf Answer
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            Messages += 1
            box.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Application.Idle, AddressOf Answer
        Environment.CurrentDirectory = previous
        standIn.StandardInput.Close()
        standIn.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class
