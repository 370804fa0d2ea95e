Partial Class ExportResultDialog
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        Me.ClientSize = New System.Drawing.Size(284, 261)
        Me.Name = "ExportResultDialog"
        Me.ResumeLayout(False)

    End Sub
End Class
