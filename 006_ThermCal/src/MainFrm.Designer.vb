<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainFrm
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
        Me.startTimer = New System.Windows.Forms.Timer(Me.components)
        Me.tbMain = New System.Windows.Forms.TextBox()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.btnBack = New System.Windows.Forms.Button()
        Me.btnAbort = New System.Windows.Forms.Button()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.tbState = New System.Windows.Forms.TextBox()
        Me.lblPrompt1 = New System.Windows.Forms.Label()
        Me.lblPrompt2 = New System.Windows.Forms.Label()
        Me.tbInput1 = New System.Windows.Forms.TextBox()
        Me.tbInput2 = New System.Windows.Forms.TextBox()
        Me.timeoutTimer = New System.Windows.Forms.Timer(Me.components)
        Me.tbUpdate = New System.Windows.Forms.TextBox()
        Me.waitTimer = New System.Windows.Forms.Timer(Me.components)
        Me.UpdateTextWorker = New System.ComponentModel.BackgroundWorker()
        Me.multiVuReadTimer = New System.Windows.Forms.Timer(Me.components)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ThermCalHelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ThermCalHelpToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbRefThermFileName = New System.Windows.Forms.TextBox()
        Me.btnBrowseRefTherm = New System.Windows.Forms.Button()
        Me.lblRefThermFile = New System.Windows.Forms.Label()
        Me.lblCalTherm1File = New System.Windows.Forms.Label()
        Me.btnBrowseCalTherm1 = New System.Windows.Forms.Button()
        Me.tbCalTherm1FileName = New System.Windows.Forms.TextBox()
        Me.lblCalTherm2File = New System.Windows.Forms.Label()
        Me.btnBrowseCalTherm2 = New System.Windows.Forms.Button()
        Me.tbCalTherm2FileName = New System.Windows.Forms.TextBox()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'startTimer
        '
        Me.startTimer.Interval = 10
        '
        'tbMain
        '
        Me.tbMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbMain.Cursor = System.Windows.Forms.Cursors.Default
        Me.tbMain.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbMain.Location = New System.Drawing.Point(12, 27)
        Me.tbMain.Multiline = True
        Me.tbMain.Name = "tbMain"
        Me.tbMain.ReadOnly = True
        Me.tbMain.Size = New System.Drawing.Size(628, 290)
        Me.tbMain.TabIndex = 4
        '
        'btnNext
        '
        Me.btnNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnNext.Location = New System.Drawing.Point(565, 395)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(75, 23)
        Me.btnNext.TabIndex = 7
        Me.btnNext.Text = "Next >>"
        Me.btnNext.UseVisualStyleBackColor = True
        '
        'btnBack
        '
        Me.btnBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBack.Enabled = False
        Me.btnBack.Location = New System.Drawing.Point(484, 395)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(75, 23)
        Me.btnBack.TabIndex = 6
        Me.btnBack.Text = "<< Back"
        Me.btnBack.UseVisualStyleBackColor = True
        '
        'btnAbort
        '
        Me.btnAbort.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnAbort.Location = New System.Drawing.Point(12, 395)
        Me.btnAbort.Name = "btnAbort"
        Me.btnAbort.Size = New System.Drawing.Size(75, 23)
        Me.btnAbort.TabIndex = 5
        Me.btnAbort.Text = "Abort"
        Me.btnAbort.UseVisualStyleBackColor = True
        '
        'btnBrowse
        '
        Me.btnBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnBrowse.Location = New System.Drawing.Point(254, 395)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowse.TabIndex = 8
        Me.btnBrowse.Text = "Browse..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        Me.btnBrowse.Visible = False
        '
        'tbState
        '
        Me.tbState.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbState.Location = New System.Drawing.Point(354, 285)
        Me.tbState.Name = "tbState"
        Me.tbState.ReadOnly = True
        Me.tbState.Size = New System.Drawing.Size(261, 20)
        Me.tbState.TabIndex = 9
        Me.tbState.Visible = False
        '
        'lblPrompt1
        '
        Me.lblPrompt1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblPrompt1.Location = New System.Drawing.Point(11, 333)
        Me.lblPrompt1.Name = "lblPrompt1"
        Me.lblPrompt1.Size = New System.Drawing.Size(438, 20)
        Me.lblPrompt1.TabIndex = 10
        Me.lblPrompt1.Text = "Label1"
        Me.lblPrompt1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPrompt1.Visible = False
        '
        'lblPrompt2
        '
        Me.lblPrompt2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblPrompt2.Location = New System.Drawing.Point(11, 359)
        Me.lblPrompt2.Name = "lblPrompt2"
        Me.lblPrompt2.Size = New System.Drawing.Size(438, 20)
        Me.lblPrompt2.TabIndex = 11
        Me.lblPrompt2.Text = "Label2"
        Me.lblPrompt2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPrompt2.Visible = False
        '
        'tbInput1
        '
        Me.tbInput1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tbInput1.Location = New System.Drawing.Point(455, 334)
        Me.tbInput1.Name = "tbInput1"
        Me.tbInput1.Size = New System.Drawing.Size(112, 20)
        Me.tbInput1.TabIndex = 12
        Me.tbInput1.Visible = False
        '
        'tbInput2
        '
        Me.tbInput2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tbInput2.Location = New System.Drawing.Point(455, 360)
        Me.tbInput2.Name = "tbInput2"
        Me.tbInput2.Size = New System.Drawing.Size(112, 20)
        Me.tbInput2.TabIndex = 13
        Me.tbInput2.Visible = False
        '
        'timeoutTimer
        '
        Me.timeoutTimer.Interval = 10
        '
        'tbUpdate
        '
        Me.tbUpdate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tbUpdate.Location = New System.Drawing.Point(12, 323)
        Me.tbUpdate.Multiline = True
        Me.tbUpdate.Name = "tbUpdate"
        Me.tbUpdate.ReadOnly = True
        Me.tbUpdate.Size = New System.Drawing.Size(628, 66)
        Me.tbUpdate.TabIndex = 14
        Me.tbUpdate.Visible = False
        '
        'waitTimer
        '
        Me.waitTimer.Interval = 10
        '
        'UpdateTextWorker
        '
        '
        'multiVuReadTimer
        '
        Me.multiVuReadTimer.Enabled = True
        Me.multiVuReadTimer.Interval = 1000
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ThermCalHelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(652, 24)
        Me.MenuStrip1.TabIndex = 15
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ThermCalHelpToolStripMenuItem
        '
        Me.ThermCalHelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ThermCalHelpToolStripMenuItem1, Me.AboutToolStripMenuItem})
        Me.ThermCalHelpToolStripMenuItem.Name = "ThermCalHelpToolStripMenuItem"
        Me.ThermCalHelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.ThermCalHelpToolStripMenuItem.Text = "Help"
        '
        'ThermCalHelpToolStripMenuItem1
        '
        Me.ThermCalHelpToolStripMenuItem1.Name = "ThermCalHelpToolStripMenuItem1"
        Me.ThermCalHelpToolStripMenuItem1.Size = New System.Drawing.Size(163, 22)
        Me.ThermCalHelpToolStripMenuItem1.Text = "ThermCal Help..."
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.AboutToolStripMenuItem.Text = "About..."
        '
        'tbRefThermFileName
        '
        Me.tbRefThermFileName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbRefThermFileName.Location = New System.Drawing.Point(225, 170)
        Me.tbRefThermFileName.Name = "tbRefThermFileName"
        Me.tbRefThermFileName.ReadOnly = True
        Me.tbRefThermFileName.Size = New System.Drawing.Size(324, 20)
        Me.tbRefThermFileName.TabIndex = 16
        Me.tbRefThermFileName.Visible = False
        '
        'btnBrowseRefTherm
        '
        Me.btnBrowseRefTherm.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnBrowseRefTherm.Location = New System.Drawing.Point(555, 168)
        Me.btnBrowseRefTherm.Name = "btnBrowseRefTherm"
        Me.btnBrowseRefTherm.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowseRefTherm.TabIndex = 17
        Me.btnBrowseRefTherm.Text = "Browse..."
        Me.btnBrowseRefTherm.UseVisualStyleBackColor = True
        Me.btnBrowseRefTherm.Visible = False
        '
        'lblRefThermFile
        '
        Me.lblRefThermFile.Location = New System.Drawing.Point(16, 173)
        Me.lblRefThermFile.Name = "lblRefThermFile"
        Me.lblRefThermFile.Size = New System.Drawing.Size(204, 13)
        Me.lblRefThermFile.TabIndex = 18
        Me.lblRefThermFile.Text = "Reference Thermometer Calibration File:"
        Me.lblRefThermFile.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblRefThermFile.Visible = False
        '
        'lblCalTherm1File
        '
        Me.lblCalTherm1File.Location = New System.Drawing.Point(16, 208)
        Me.lblCalTherm1File.Name = "lblCalTherm1File"
        Me.lblCalTherm1File.Size = New System.Drawing.Size(204, 13)
        Me.lblCalTherm1File.TabIndex = 21
        Me.lblCalTherm1File.Text = "Calibration Thermometer 1 Calibration File:"
        Me.lblCalTherm1File.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblCalTherm1File.Visible = False
        '
        'btnBrowseCalTherm1
        '
        Me.btnBrowseCalTherm1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnBrowseCalTherm1.Location = New System.Drawing.Point(555, 203)
        Me.btnBrowseCalTherm1.Name = "btnBrowseCalTherm1"
        Me.btnBrowseCalTherm1.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowseCalTherm1.TabIndex = 20
        Me.btnBrowseCalTherm1.Text = "Browse..."
        Me.btnBrowseCalTherm1.UseVisualStyleBackColor = True
        Me.btnBrowseCalTherm1.Visible = False
        '
        'tbCalTherm1FileName
        '
        Me.tbCalTherm1FileName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbCalTherm1FileName.Location = New System.Drawing.Point(225, 205)
        Me.tbCalTherm1FileName.Name = "tbCalTherm1FileName"
        Me.tbCalTherm1FileName.ReadOnly = True
        Me.tbCalTherm1FileName.Size = New System.Drawing.Size(324, 20)
        Me.tbCalTherm1FileName.TabIndex = 19
        Me.tbCalTherm1FileName.Visible = False
        '
        'lblCalTherm2File
        '
        Me.lblCalTherm2File.Location = New System.Drawing.Point(16, 244)
        Me.lblCalTherm2File.Name = "lblCalTherm2File"
        Me.lblCalTherm2File.Size = New System.Drawing.Size(204, 13)
        Me.lblCalTherm2File.TabIndex = 24
        Me.lblCalTherm2File.Text = "Calibration Thermometer 2 Calibration File:"
        Me.lblCalTherm2File.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblCalTherm2File.Visible = False
        '
        'btnBrowseCalTherm2
        '
        Me.btnBrowseCalTherm2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnBrowseCalTherm2.Location = New System.Drawing.Point(555, 239)
        Me.btnBrowseCalTherm2.Name = "btnBrowseCalTherm2"
        Me.btnBrowseCalTherm2.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowseCalTherm2.TabIndex = 23
        Me.btnBrowseCalTherm2.Text = "Browse..."
        Me.btnBrowseCalTherm2.UseVisualStyleBackColor = True
        Me.btnBrowseCalTherm2.Visible = False
        '
        'tbCalTherm2FileName
        '
        Me.tbCalTherm2FileName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbCalTherm2FileName.Location = New System.Drawing.Point(225, 241)
        Me.tbCalTherm2FileName.Name = "tbCalTherm2FileName"
        Me.tbCalTherm2FileName.ReadOnly = True
        Me.tbCalTherm2FileName.Size = New System.Drawing.Size(324, 20)
        Me.tbCalTherm2FileName.TabIndex = 22
        Me.tbCalTherm2FileName.Visible = False
        '
        'MainFrm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(652, 434)
        Me.Controls.Add(Me.lblCalTherm2File)
        Me.Controls.Add(Me.btnBrowseCalTherm2)
        Me.Controls.Add(Me.tbCalTherm2FileName)
        Me.Controls.Add(Me.lblCalTherm1File)
        Me.Controls.Add(Me.btnBrowseCalTherm1)
        Me.Controls.Add(Me.tbCalTherm1FileName)
        Me.Controls.Add(Me.lblRefThermFile)
        Me.Controls.Add(Me.btnBrowseRefTherm)
        Me.Controls.Add(Me.tbRefThermFileName)
        Me.Controls.Add(Me.tbUpdate)
        Me.Controls.Add(Me.tbInput2)
        Me.Controls.Add(Me.tbInput1)
        Me.Controls.Add(Me.lblPrompt2)
        Me.Controls.Add(Me.lblPrompt1)
        Me.Controls.Add(Me.tbState)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.btnBack)
        Me.Controls.Add(Me.btnAbort)
        Me.Controls.Add(Me.tbMain)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MinimumSize = New System.Drawing.Size(668, 472)
        Me.Name = "MainFrm"
        Me.Text = "Thermometer Calibration Utility"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents startTimer As System.Windows.Forms.Timer
    Friend WithEvents tbMain As System.Windows.Forms.TextBox
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents btnBack As System.Windows.Forms.Button
    Friend WithEvents btnAbort As System.Windows.Forms.Button
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents tbState As System.Windows.Forms.TextBox
    Friend WithEvents lblPrompt1 As System.Windows.Forms.Label
    Friend WithEvents lblPrompt2 As System.Windows.Forms.Label
    Friend WithEvents tbInput1 As System.Windows.Forms.TextBox
    Friend WithEvents tbInput2 As System.Windows.Forms.TextBox
    Friend WithEvents timeoutTimer As System.Windows.Forms.Timer
    Friend WithEvents tbUpdate As System.Windows.Forms.TextBox
    Friend WithEvents waitTimer As System.Windows.Forms.Timer
    Friend WithEvents UpdateTextWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents multiVuReadTimer As System.Windows.Forms.Timer
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ThermCalHelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ThermCalHelpToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tbRefThermFileName As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseRefTherm As System.Windows.Forms.Button
    Friend WithEvents lblRefThermFile As System.Windows.Forms.Label
    Friend WithEvents lblCalTherm1File As System.Windows.Forms.Label
    Friend WithEvents btnBrowseCalTherm1 As System.Windows.Forms.Button
    Friend WithEvents tbCalTherm1FileName As System.Windows.Forms.TextBox
    Friend WithEvents lblCalTherm2File As System.Windows.Forms.Label
    Friend WithEvents btnBrowseCalTherm2 As System.Windows.Forms.Button
    Friend WithEvents tbCalTherm2FileName As System.Windows.Forms.TextBox

End Class
