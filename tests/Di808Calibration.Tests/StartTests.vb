''' <summary>
''' Runs the program's Main with an Idle handler that, once a Calibration form is open, records its
''' title and the sorted names of its visible controls and closes it, which lets Main return. The
''' shown check stops a second capture, and Finally removes the handler.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub MainShowsOnlyTheUpdateButtonAndStatusUntilTheWindowIsClosed()
        Dim title As String = Nothing
        Dim shown As String() = Nothing
        Dim inspect As EventHandler =
            Sub(sender, e)
                Dim form As Form = Application.OpenForms.OfType(Of Calibration)().FirstOrDefault()
                If form Is Nothing OrElse shown IsNot Nothing Then Return
                title = form.Text
                shown = form.Controls.Cast(Of Control)().Where(Function(c) c.Visible).Select(Function(c) c.Name).OrderBy(Function(n) n).ToArray()
                form.Close()
            End Sub
        AddHandler Application.Idle, inspect
        Try
            Module1.Main()
        Finally
            RemoveHandler Application.Idle, inspect
        End Try
        Assert.Equal("DI-2008 Firmware Update", title)
        Assert.Equal({"btnProgramDFU", "Label33", "lblStatus"}, shown)
    End Sub
End Class
