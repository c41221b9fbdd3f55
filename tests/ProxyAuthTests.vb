' Drives frmProxyAuth as a user would, with PassedText carrying the proxy address in and the
' answer out: OK is expected to give the credentials, while Cancel and closing the window both
' give "CANCEL".
Imports xCELLcolor

''' <summary>
''' frmProxyAuth hands back what webRegister splits (opened with Show; needs a display).
''' </summary>
Public Class ProxyAuthTests

    Private Shared Function Opened() As frmProxyAuth
        Dim form As New frmProxyAuth With {.PassedText = "http://proxy.test:3128/"}
        form.Show()
        Return form
    End Function

    <Fact>
    Public Sub ProxyAuth_HandsBackCredentialsOrCancel()
        Dim form As frmProxyAuth = Opened()
        ' The label is expected to show the address without its scheme.
        Assert.Equal("proxy.test:3128/", form.Label2.Text)
        form.UsernameTextBox.Text = " user "
        form.PasswordTextBox.Text = " secret "
        form.OK.PerformClick()
        ' Both fields are expected to come back trimmed and joined by a comma.
        Assert.Equal("user,secret", form.PassedText)

        form = Opened()
        form.Cancel.PerformClick()
        Assert.Equal("CANCEL", form.PassedText)

        form = Opened()
        form.Close()
        Assert.Equal("CANCEL", form.PassedText)
    End Sub

End Class
