<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FirstStageControlfrm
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
        Me.Label3 = New System.Windows.Forms.Label()
        Me.PSetButton = New System.Windows.Forms.Button()
        Me.txtFirstStagePwrSet = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TSetButton = New System.Windows.Forms.Button()
        Me.txtFirstStageTempSet = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(245, 42)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(18, 13)
        Me.Label3.TabIndex = 20
        Me.Label3.Text = "W"
        '
        'PSetButton
        '
        Me.PSetButton.Location = New System.Drawing.Point(265, 39)
        Me.PSetButton.Name = "PSetButton"
        Me.PSetButton.Size = New System.Drawing.Size(56, 21)
        Me.PSetButton.TabIndex = 19
        Me.PSetButton.Text = "Set"
        Me.PSetButton.UseVisualStyleBackColor = True
        '
        'txtFirstStagePwrSet
        '
        Me.txtFirstStagePwrSet.Location = New System.Drawing.Point(201, 39)
        Me.txtFirstStagePwrSet.Name = "txtFirstStagePwrSet"
        Me.txtFirstStagePwrSet.Size = New System.Drawing.Size(38, 20)
        Me.txtFirstStagePwrSet.TabIndex = 18
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 42)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(141, 13)
        Me.Label4.TabIndex = 17
        Me.Label4.Text = "First Stage Heater Setpoint:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(245, 10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(14, 13)
        Me.Label2.TabIndex = 16
        Me.Label2.Text = "K"
        '
        'TSetButton
        '
        Me.TSetButton.Location = New System.Drawing.Point(265, 6)
        Me.TSetButton.Name = "TSetButton"
        Me.TSetButton.Size = New System.Drawing.Size(56, 21)
        Me.TSetButton.TabIndex = 15
        Me.TSetButton.Text = "Set"
        Me.TSetButton.UseVisualStyleBackColor = True
        '
        'txtFirstStageTempSet
        '
        Me.txtFirstStageTempSet.Location = New System.Drawing.Point(201, 6)
        Me.txtFirstStageTempSet.Name = "txtFirstStageTempSet"
        Me.txtFirstStageTempSet.Size = New System.Drawing.Size(38, 20)
        Me.txtFirstStageTempSet.TabIndex = 14
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(169, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "First Stage Temperature Setpoint:"
        '
        'FirstStageControlfrm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(328, 70)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtFirstStageTempSet)
        Me.Controls.Add(Me.TSetButton)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtFirstStagePwrSet)
        Me.Controls.Add(Me.PSetButton)
        Me.Controls.Add(Me.Label3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "FirstStageControlfrm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "First Stage Heater"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents PSetButton As System.Windows.Forms.Button
    Friend WithEvents txtFirstStagePwrSet As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TSetButton As System.Windows.Forms.Button
    Friend WithEvents txtFirstStageTempSet As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
