<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StatusControlfrm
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
        Me.btnSet = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.comboLoopStatus = New System.Windows.Forms.ComboBox
        Me.comboCaseStatus = New System.Windows.Forms.ComboBox
        Me.comboStartupRegen = New System.Windows.Forms.ComboBox
        Me.StatusControlActivate = New System.Windows.Forms.LinkLabel
        Me.btnSetCold = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'btnSet
        '
        Me.btnSet.Location = New System.Drawing.Point(134, 95)
        Me.btnSet.Name = "btnSet"
        Me.btnSet.Size = New System.Drawing.Size(56, 21)
        Me.btnSet.TabIndex = 7
        Me.btnSet.Text = "Set"
        Me.btnSet.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Location = New System.Drawing.Point(14, 60)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(97, 23)
        Me.Label3.TabIndex = 68
        Me.Label3.Text = "Startup Regen:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Location = New System.Drawing.Point(3, 34)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(108, 16)
        Me.Label4.TabIndex = 67
        Me.Label4.Text = "Case Status:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Location = New System.Drawing.Point(39, 9)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(72, 14)
        Me.Label5.TabIndex = 66
        Me.Label5.Text = "Loop Status:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'comboLoopStatus
        '
        Me.comboLoopStatus.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboLoopStatus.FormattingEnabled = True
        Me.comboLoopStatus.Location = New System.Drawing.Point(117, 7)
        Me.comboLoopStatus.Name = "comboLoopStatus"
        Me.comboLoopStatus.Size = New System.Drawing.Size(223, 21)
        Me.comboLoopStatus.TabIndex = 69
        '
        'comboCaseStatus
        '
        Me.comboCaseStatus.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboCaseStatus.FormattingEnabled = True
        Me.comboCaseStatus.Location = New System.Drawing.Point(117, 34)
        Me.comboCaseStatus.Name = "comboCaseStatus"
        Me.comboCaseStatus.Size = New System.Drawing.Size(223, 21)
        Me.comboCaseStatus.TabIndex = 70
        '
        'comboStartupRegen
        '
        Me.comboStartupRegen.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboStartupRegen.FormattingEnabled = True
        Me.comboStartupRegen.Location = New System.Drawing.Point(117, 62)
        Me.comboStartupRegen.Name = "comboStartupRegen"
        Me.comboStartupRegen.Size = New System.Drawing.Size(223, 21)
        Me.comboStartupRegen.TabIndex = 71
        '
        'StatusControlActivate
        '
        Me.StatusControlActivate.AutoSize = True
        Me.StatusControlActivate.BackColor = System.Drawing.Color.Transparent
        Me.StatusControlActivate.Location = New System.Drawing.Point(301, 103)
        Me.StatusControlActivate.Name = "StatusControlActivate"
        Me.StatusControlActivate.Size = New System.Drawing.Size(39, 13)
        Me.StatusControlActivate.TabIndex = 76
        Me.StatusControlActivate.TabStop = True
        Me.StatusControlActivate.Text = "refresh"
        '
        'btnSetCold
        '
        Me.btnSetCold.Location = New System.Drawing.Point(208, 95)
        Me.btnSetCold.Name = "btnSetCold"
        Me.btnSetCold.Size = New System.Drawing.Size(56, 21)
        Me.btnSetCold.TabIndex = 77
        Me.btnSetCold.Text = "Set Cold"
        Me.btnSetCold.UseVisualStyleBackColor = True
        '
        'StatusControlfrm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(346, 124)
        Me.Controls.Add(Me.btnSetCold)
        Me.Controls.Add(Me.StatusControlActivate)
        Me.Controls.Add(Me.comboStartupRegen)
        Me.Controls.Add(Me.comboCaseStatus)
        Me.Controls.Add(Me.comboLoopStatus)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.btnSet)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "StatusControlfrm"
        Me.Text = "Status Control"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnSet As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents comboLoopStatus As System.Windows.Forms.ComboBox
    Friend WithEvents comboCaseStatus As System.Windows.Forms.ComboBox
    Friend WithEvents comboStartupRegen As System.Windows.Forms.ComboBox
    Friend WithEvents StatusControlActivate As System.Windows.Forms.LinkLabel
    Friend WithEvents btnSetCold As System.Windows.Forms.Button
End Class
