Friend Class Form1

    Private Sub btnActivate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnActivate.Click
        ' The chosen license file is checked and installed by ActivateApp; its refusal is shown
        ' and the dialog stays open for another try.
        If OpenLicenseDialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub

        Try
            ActivateApp(OpenLicenseDialog.FileName)
            MsgBox("xCELLcolor has been activated.", MsgBoxStyle.OkOnly, "xCELLcolor")
            Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "xCELLcolor")
        End Try
    End Sub
End Class
