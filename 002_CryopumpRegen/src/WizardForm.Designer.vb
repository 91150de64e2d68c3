<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WizardForm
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
        Me.components = New System.ComponentModel.Container()
        Me.btnAbort = New System.Windows.Forms.Button()
        Me.btnBack = New System.Windows.Forms.Button()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.tbMain = New System.Windows.Forms.TextBox()
        Me.tbUpdate = New System.Windows.Forms.TextBox()
        Me.startTimer = New System.Windows.Forms.Timer(Me.components)
        Me.rb1 = New System.Windows.Forms.RadioButton()
        Me.gbRadio = New System.Windows.Forms.GroupBox()
        Me.rb2 = New System.Windows.Forms.RadioButton()
        Me.waitTimer = New System.Windows.Forms.Timer(Me.components)
        Me.pbMain = New System.Windows.Forms.PictureBox()
        Me.btnUtility = New System.Windows.Forms.Button()
        Me.gbRadio.SuspendLayout()
        CType(Me.pbMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnAbort
        '
        Me.btnAbort.Location = New System.Drawing.Point(12, 327)
        Me.btnAbort.Name = "btnAbort"
        Me.btnAbort.Size = New System.Drawing.Size(75, 23)
        Me.btnAbort.TabIndex = 0
        Me.btnAbort.Text = "Abort"
        Me.btnAbort.UseVisualStyleBackColor = True
        '
        'btnBack
        '
        Me.btnBack.Enabled = False
        Me.btnBack.Location = New System.Drawing.Point(271, 328)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(75, 23)
        Me.btnBack.TabIndex = 1
        Me.btnBack.Text = "<< Back"
        Me.btnBack.UseVisualStyleBackColor = True
        '
        'btnNext
        '
        Me.btnNext.Location = New System.Drawing.Point(352, 328)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(75, 23)
        Me.btnNext.TabIndex = 2
        Me.btnNext.Text = "Next >>"
        Me.btnNext.UseVisualStyleBackColor = True
        '
        'tbMain
        '
        Me.tbMain.Cursor = System.Windows.Forms.Cursors.Default
        Me.tbMain.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbMain.Location = New System.Drawing.Point(12, 12)
        Me.tbMain.Multiline = True
        Me.tbMain.Name = "tbMain"
        Me.tbMain.ReadOnly = True
        Me.tbMain.Size = New System.Drawing.Size(415, 265)
        Me.tbMain.TabIndex = 3
        '
        'tbUpdate
        '
        Me.tbUpdate.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbUpdate.Location = New System.Drawing.Point(12, 283)
        Me.tbUpdate.Multiline = True
        Me.tbUpdate.Name = "tbUpdate"
        Me.tbUpdate.ReadOnly = True
        Me.tbUpdate.Size = New System.Drawing.Size(415, 38)
        Me.tbUpdate.TabIndex = 4
        Me.tbUpdate.Text = "Test line 1" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Test line2"
        '
        'startTimer
        '
        Me.startTimer.Interval = 10
        '
        'rb1
        '
        Me.rb1.AutoSize = True
        Me.rb1.Location = New System.Drawing.Point(6, 19)
        Me.rb1.Name = "rb1"
        Me.rb1.Size = New System.Drawing.Size(90, 17)
        Me.rb1.TabIndex = 6
        Me.rb1.TabStop = True
        Me.rb1.Text = "RadioButton1"
        Me.rb1.UseVisualStyleBackColor = True
        '
        'gbRadio
        '
        Me.gbRadio.Controls.Add(Me.rb2)
        Me.gbRadio.Controls.Add(Me.rb1)
        Me.gbRadio.Location = New System.Drawing.Point(434, 12)
        Me.gbRadio.Name = "gbRadio"
        Me.gbRadio.Size = New System.Drawing.Size(225, 75)
        Me.gbRadio.TabIndex = 7
        Me.gbRadio.TabStop = False
        '
        'rb2
        '
        Me.rb2.AutoSize = True
        Me.rb2.Location = New System.Drawing.Point(6, 42)
        Me.rb2.Name = "rb2"
        Me.rb2.Size = New System.Drawing.Size(90, 17)
        Me.rb2.TabIndex = 7
        Me.rb2.TabStop = True
        Me.rb2.Text = "RadioButton1"
        Me.rb2.UseVisualStyleBackColor = True
        '
        'waitTimer
        '
        '
        'pbMain
        '
        Me.pbMain.Location = New System.Drawing.Point(434, 13)
        Me.pbMain.Name = "pbMain"
        Me.pbMain.Size = New System.Drawing.Size(225, 338)
        Me.pbMain.TabIndex = 5
        Me.pbMain.TabStop = False
        '
        'btnUtility
        '
        Me.btnUtility.Enabled = False
        Me.btnUtility.Location = New System.Drawing.Point(124, 328)
        Me.btnUtility.Name = "btnUtility"
        Me.btnUtility.Size = New System.Drawing.Size(124, 23)
        Me.btnUtility.TabIndex = 8
        Me.btnUtility.Text = "Utility"
        Me.btnUtility.UseVisualStyleBackColor = True
        Me.btnUtility.Visible = False
        '
        'WizardForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(671, 362)
        Me.Controls.Add(Me.btnUtility)
        Me.Controls.Add(Me.gbRadio)
        Me.Controls.Add(Me.tbUpdate)
        Me.Controls.Add(Me.tbMain)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.btnBack)
        Me.Controls.Add(Me.btnAbort)
        Me.Controls.Add(Me.pbMain)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WizardForm"
        Me.Text = "Replace DynaCool Sample Chamber"
        Me.gbRadio.ResumeLayout(False)
        Me.gbRadio.PerformLayout()
        CType(Me.pbMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnAbort As System.Windows.Forms.Button
    Friend WithEvents btnBack As System.Windows.Forms.Button
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents tbMain As System.Windows.Forms.TextBox
    Friend WithEvents tbUpdate As System.Windows.Forms.TextBox
    Friend WithEvents startTimer As System.Windows.Forms.Timer
    Friend WithEvents pbMain As System.Windows.Forms.PictureBox
    Friend WithEvents rb1 As System.Windows.Forms.RadioButton
    Friend WithEvents gbRadio As System.Windows.Forms.GroupBox
    Friend WithEvents rb2 As System.Windows.Forms.RadioButton
    Friend WithEvents waitTimer As System.Windows.Forms.Timer
    Friend WithEvents btnUtility As System.Windows.Forms.Button
End Class
