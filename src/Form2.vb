''' <summary>
''' Asks for the agreement: Accept saves AcceptEULA as True and closes with OK; Decline closes with
''' Cancel, saving nothing.
''' </summary>
Public Class Form2
    Private Sub ButtonAccept_Click(sender As Object, e As EventArgs) Handles ButtonAccept.Click
        My.Settings.AcceptEULA = True
        My.Settings.Save()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub ButtonDecline_Click(sender As Object, e As EventArgs) Handles ButtonDecline.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
