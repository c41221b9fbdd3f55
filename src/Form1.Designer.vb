<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    Friend WithEvents lblLicense As System.Windows.Forms.Label
    Friend WithEvents btnActivate As System.Windows.Forms.Button
    Friend WithEvents OpenLicenseDialog As System.Windows.Forms.OpenFileDialog

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblLicense = New System.Windows.Forms.Label()
        Me.btnActivate = New System.Windows.Forms.Button()
        Me.OpenLicenseDialog = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'lblLicense
        '
        Me.lblLicense.Location = New System.Drawing.Point(12, 9)
        Me.lblLicense.Name = "lblLicense"
        Me.lblLicense.Size = New System.Drawing.Size(300, 40)
        Me.lblLicense.TabIndex = 0
        Me.lblLicense.Text = "Choose the license file (license.xml) you received with your purchase to activate xCELLcolor."
        '
        'btnActivate
        '
        Me.btnActivate.Location = New System.Drawing.Point(200, 55)
        Me.btnActivate.Name = "btnActivate"
        Me.btnActivate.Size = New System.Drawing.Size(112, 23)
        Me.btnActivate.TabIndex = 1
        Me.btnActivate.Text = "&Activate..."
        '
        'OpenLicenseDialog
        '
        Me.OpenLicenseDialog.Filter = "License files (*.xml)|*.xml"
        Me.OpenLicenseDialog.Title = "xCELLcolor License File"
        '
        'Form1
        '
        Me.AcceptButton = Me.btnActivate
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(324, 90)
        Me.Controls.Add(Me.btnActivate)
        Me.Controls.Add(Me.lblLicense)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "xCELLcolor License"
        Me.ResumeLayout(False)

    End Sub

End Class
