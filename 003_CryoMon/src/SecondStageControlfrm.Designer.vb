<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SecondStageControlfrm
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
        Me.txtSecondStagePwrSet = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TSetButton = New System.Windows.Forms.Button()
        Me.txtSecondStageTempSet = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cbMode = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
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
        'txtSecondStagePwrSet
        '
        Me.txtSecondStagePwrSet.Location = New System.Drawing.Point(201, 39)
        Me.txtSecondStagePwrSet.Name = "txtSecondStagePwrSet"
        Me.txtSecondStagePwrSet.Size = New System.Drawing.Size(38, 20)
        Me.txtSecondStagePwrSet.TabIndex = 18
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 42)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(155, 13)
        Me.Label4.TabIndex = 17
        Me.Label4.Text = "Second Stage Heater Setpoint:"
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
        'txtSecondStageTempSet
        '
        Me.txtSecondStageTempSet.Location = New System.Drawing.Point(201, 6)
        Me.txtSecondStageTempSet.Name = "txtSecondStageTempSet"
        Me.txtSecondStageTempSet.Size = New System.Drawing.Size(38, 20)
        Me.txtSecondStageTempSet.TabIndex = 14
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(183, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Second Stage Temperature Setpoint:"
        '
        'cbMode
        '
        Me.cbMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbMode.FormattingEnabled = True
        Me.cbMode.Items.AddRange(New Object() {"1.2 W", "20 W"})
        Me.cbMode.Location = New System.Drawing.Point(393, 5)
        Me.cbMode.Name = "cbMode"
        Me.cbMode.Size = New System.Drawing.Size(60, 21)
        Me.cbMode.TabIndex = 21
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(327, 9)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(63, 13)
        Me.Label5.TabIndex = 22
        Me.Label5.Text = "Max Power:"
        '
        'SecondStageControlfrm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(458, 70)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cbMode)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.PSetButton)
        Me.Controls.Add(Me.txtSecondStagePwrSet)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TSetButton)
        Me.Controls.Add(Me.txtSecondStageTempSet)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "SecondStageControlfrm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Second Stage Heater"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents PSetButton As System.Windows.Forms.Button
    Friend WithEvents txtSecondStagePwrSet As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TSetButton As System.Windows.Forms.Button
    Friend WithEvents txtSecondStageTempSet As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cbMode As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
End Class
