<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HeartBeatFrm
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SetButton = New System.Windows.Forms.Button()
        Me.txtHeartbeatTimeout = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(178, 10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(12, 13)
        Me.Label2.TabIndex = 16
        Me.Label2.Text = "s"
        '
        'SetButton
        '
        Me.SetButton.Location = New System.Drawing.Point(214, 6)
        Me.SetButton.Name = "SetButton"
        Me.SetButton.Size = New System.Drawing.Size(56, 21)
        Me.SetButton.TabIndex = 15
        Me.SetButton.Text = "Set"
        Me.SetButton.UseVisualStyleBackColor = True
        '
        'txtHeartbeatTimeout
        '
        Me.txtHeartbeatTimeout.Location = New System.Drawing.Point(122, 6)
        Me.txtHeartbeatTimeout.Name = "txtHeartbeatTimeout"
        Me.txtHeartbeatTimeout.Size = New System.Drawing.Size(50, 20)
        Me.txtHeartbeatTimeout.TabIndex = 14
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(97, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Heartbeat Timeout:"
        '
        'HeartBeatFrm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(282, 36)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtHeartbeatTimeout)
        Me.Controls.Add(Me.SetButton)
        Me.Controls.Add(Me.Label2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "HeartBeatFrm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Heartbeat"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents SetButton As System.Windows.Forms.Button
    Friend WithEvents txtHeartbeatTimeout As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
