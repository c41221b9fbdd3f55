Friend Class frmProxyAuth

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
        ' Packs "user,password", both trimmed, for webRegister to split on the comma.
        PassedText = UsernameTextBox.Text.Trim & "," & PasswordTextBox.Text.Trim
        Close()
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        PassedText = "CANCEL"
        Close()
    End Sub

    Property PassedText() As String

    Private Sub frmProxyAuth_closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.FormClosing
        ' Closing any other way, such as the title-bar button, leaves the comma-free proxy text,
        ' so it becomes "CANCEL".
        If PassedText.Contains(",") = False Then
            PassedText = "CANCEL"
        End If
    End Sub

    Private Sub frmProxyAuth_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Needs at least seven characters on entry, else Substring throws.
        Label2.Text = PassedText.Substring(7)
    End Sub
End Class
