<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InitialisatonForm
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.txtSummary = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'txtSummary
        '
        Me.txtSummary.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSummary.Multiline = True
        Me.txtSummary.Name = "txtSummary"
        Me.txtSummary.ReadOnly = True
        Me.txtSummary.ScrollBars = System.Windows.Forms.ScrollBars.Both
        '
        'InitialisatonForm
        '
        Me.ClientSize = New System.Drawing.Size(640, 320)
        Me.Controls.Add(Me.txtSummary)
        Me.Name = "InitialisatonForm"
        Me.Text = "InitialisatonForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents txtSummary As System.Windows.Forms.TextBox
End Class
