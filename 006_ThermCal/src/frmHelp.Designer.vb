<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHelp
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tbHelp = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'tbHelp
        '
        Me.tbHelp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbHelp.Multiline = True
        Me.tbHelp.Name = "tbHelp"
        Me.tbHelp.ReadOnly = True
        Me.tbHelp.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbHelp.TabIndex = 0
        '
        'frmHelp
        '
        Me.ClientSize = New System.Drawing.Size(480, 320)
        Me.Controls.Add(Me.tbHelp)
        Me.Name = "frmHelp"
        Me.Text = "ThermCal Help"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tbHelp As System.Windows.Forms.TextBox
End Class
