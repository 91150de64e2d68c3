<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Mainfrm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Mainfrm))
        Me.CANBackgroundWorker = New System.ComponentModel.BackgroundWorker()
        Me.DisplayTimer = New System.Windows.Forms.Timer(Me.components)
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.highPressure = New System.Windows.Forms.Label()
        Me.lowPressure = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.oilTemp = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.waterOutTemp = New System.Windows.Forms.Label()
        Me.waterInTemp = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.compressorType = New System.Windows.Forms.Label()
        Me.ChamberBlockPower = New System.Windows.Forms.Label()
        Me.ChamberNeckPower = New System.Windows.Forms.Label()
        Me.ChamberUpperNeckPower = New System.Windows.Forms.Label()
        Me.StatusControlActivate = New System.Windows.Forms.LinkLabel()
        Me.SecondStageControlActivate = New System.Windows.Forms.LinkLabel()
        Me.FirstStageControlActivate = New System.Windows.Forms.LinkLabel()
        Me.LevelControlActivate = New System.Windows.Forms.LinkLabel()
        Me.CryopumpControlActivate = New System.Windows.Forms.LinkLabel()
        Me.MainFlowControlActivate = New System.Windows.Forms.LinkLabel()
        Me.MagnetTemp = New System.Windows.Forms.Label()
        Me.RegenStatusLbl = New System.Windows.Forms.Label()
        Me.CaseStatusLbl = New System.Windows.Forms.Label()
        Me.LoopStatusLbl = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.bucketPressure = New System.Windows.Forms.Label()
        Me.annulusPressure = New System.Windows.Forms.Label()
        Me.exhaustFlow = New System.Windows.Forms.Label()
        Me.mfcReadback = New System.Windows.Forms.Label()
        Me.ChamberPressure = New System.Windows.Forms.Label()
        Me.CircPump = New System.Windows.Forms.PictureBox()
        Me.ChamberPump = New System.Windows.Forms.PictureBox()
        Me.img_Compressor = New System.Windows.Forms.PictureBox()
        Me.img_IsolationValve = New System.Windows.Forms.PictureBox()
        Me.img_HiVac = New System.Windows.Forms.PictureBox()
        Me.contextMenuHighVacValve = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.toolStripMenuItemCloseHiVacValve = New System.Windows.Forms.ToolStripMenuItem()
        Me.img_Case = New System.Windows.Forms.PictureBox()
        Me.img_FillLine = New System.Windows.Forms.PictureBox()
        Me.img_recirc = New System.Windows.Forms.PictureBox()
        Me.img_BypassValve = New System.Windows.Forms.PictureBox()
        Me.img_HeVent = New System.Windows.Forms.PictureBox()
        Me.img_AirVent = New System.Windows.Forms.PictureBox()
        Me.ChamberBlockTemp = New System.Windows.Forms.Label()
        Me.ChamberNeckTemp = New System.Windows.Forms.Label()
        Me.ChamberUpperNeckTemp = New System.Windows.Forms.Label()
        Me.CryopumpV = New System.Windows.Forms.Label()
        Me.CryopumpW = New System.Windows.Forms.Label()
        Me.LevelPct = New System.Windows.Forms.Label()
        Me.PotPower = New System.Windows.Forms.Label()
        Me.ImpedancePower = New System.Windows.Forms.Label()
        Me.lblStage1Temp = New System.Windows.Forms.Label()
        Me.lblStage1Pwr = New System.Windows.Forms.Label()
        Me.lblStage2Temp = New System.Windows.Forms.Label()
        Me.lblStage2Pwr = New System.Windows.Forms.Label()
        Me.img_flush = New System.Windows.Forms.PictureBox()
        Me.ErrorLabel = New System.Windows.Forms.Label()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PrintToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ControlsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AllowControlToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AlwayOnTopToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.AdvancedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RunForeverToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SetHearbeatToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SetOperationalToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel1.SuspendLayout()
        CType(Me.CircPump, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChamberPump, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.img_Compressor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.img_IsolationValve, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.img_HiVac, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.contextMenuHighVacValve.SuspendLayout()
        CType(Me.img_Case, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.img_FillLine, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.img_recirc, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.img_BypassValve, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.img_HeVent, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.img_AirVent, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.img_flush, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'CANBackgroundWorker
        '
        Me.CANBackgroundWorker.WorkerSupportsCancellation = True
        '
        'DisplayTimer
        '
        Me.DisplayTimer.Interval = 500
        '
        'Panel1
        '
        Me.Panel1.BackgroundImage = Global.CryoMon.My.Resources.Resources.CryoMonDiagram2_MoreColors
        Me.Panel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.Panel1.Controls.Add(Me.highPressure)
        Me.Panel1.Controls.Add(Me.lowPressure)
        Me.Panel1.Controls.Add(Me.Label11)
        Me.Panel1.Controls.Add(Me.Label10)
        Me.Panel1.Controls.Add(Me.oilTemp)
        Me.Panel1.Controls.Add(Me.Label8)
        Me.Panel1.Controls.Add(Me.waterOutTemp)
        Me.Panel1.Controls.Add(Me.waterInTemp)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Controls.Add(Me.compressorType)
        Me.Panel1.Controls.Add(Me.ChamberBlockPower)
        Me.Panel1.Controls.Add(Me.ChamberNeckPower)
        Me.Panel1.Controls.Add(Me.ChamberUpperNeckPower)
        Me.Panel1.Controls.Add(Me.StatusControlActivate)
        Me.Panel1.Controls.Add(Me.SecondStageControlActivate)
        Me.Panel1.Controls.Add(Me.FirstStageControlActivate)
        Me.Panel1.Controls.Add(Me.LevelControlActivate)
        Me.Panel1.Controls.Add(Me.CryopumpControlActivate)
        Me.Panel1.Controls.Add(Me.MainFlowControlActivate)
        Me.Panel1.Controls.Add(Me.MagnetTemp)
        Me.Panel1.Controls.Add(Me.RegenStatusLbl)
        Me.Panel1.Controls.Add(Me.CaseStatusLbl)
        Me.Panel1.Controls.Add(Me.LoopStatusLbl)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.bucketPressure)
        Me.Panel1.Controls.Add(Me.annulusPressure)
        Me.Panel1.Controls.Add(Me.exhaustFlow)
        Me.Panel1.Controls.Add(Me.mfcReadback)
        Me.Panel1.Controls.Add(Me.ChamberPressure)
        Me.Panel1.Controls.Add(Me.CircPump)
        Me.Panel1.Controls.Add(Me.ChamberPump)
        Me.Panel1.Controls.Add(Me.img_Compressor)
        Me.Panel1.Controls.Add(Me.img_IsolationValve)
        Me.Panel1.Controls.Add(Me.img_HiVac)
        Me.Panel1.Controls.Add(Me.img_Case)
        Me.Panel1.Controls.Add(Me.img_FillLine)
        Me.Panel1.Controls.Add(Me.img_recirc)
        Me.Panel1.Controls.Add(Me.img_BypassValve)
        Me.Panel1.Controls.Add(Me.img_HeVent)
        Me.Panel1.Controls.Add(Me.img_AirVent)
        Me.Panel1.Controls.Add(Me.ChamberBlockTemp)
        Me.Panel1.Controls.Add(Me.ChamberNeckTemp)
        Me.Panel1.Controls.Add(Me.ChamberUpperNeckTemp)
        Me.Panel1.Controls.Add(Me.CryopumpV)
        Me.Panel1.Controls.Add(Me.CryopumpW)
        Me.Panel1.Controls.Add(Me.LevelPct)
        Me.Panel1.Controls.Add(Me.PotPower)
        Me.Panel1.Controls.Add(Me.ImpedancePower)
        Me.Panel1.Controls.Add(Me.lblStage1Temp)
        Me.Panel1.Controls.Add(Me.lblStage1Pwr)
        Me.Panel1.Controls.Add(Me.lblStage2Temp)
        Me.Panel1.Controls.Add(Me.lblStage2Pwr)
        Me.Panel1.Controls.Add(Me.img_flush)
        Me.Panel1.Location = New System.Drawing.Point(0, 27)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(682, 545)
        Me.Panel1.TabIndex = 31
        '
        'highPressure
        '
        Me.highPressure.AutoSize = True
        Me.highPressure.Location = New System.Drawing.Point(549, 426)
        Me.highPressure.Name = "highPressure"
        Me.highPressure.Size = New System.Drawing.Size(16, 13)
        Me.highPressure.TabIndex = 89
        Me.highPressure.Text = "..."
        '
        'lowPressure
        '
        Me.lowPressure.AutoSize = True
        Me.lowPressure.Location = New System.Drawing.Point(549, 406)
        Me.lowPressure.Name = "lowPressure"
        Me.lowPressure.Size = New System.Drawing.Size(16, 13)
        Me.lowPressure.TabIndex = 88
        Me.lowPressure.Text = "..."
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(474, 426)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(76, 13)
        Me.Label11.TabIndex = 87
        Me.Label11.Text = "High Pressure:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(476, 406)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(74, 13)
        Me.Label10.TabIndex = 86
        Me.Label10.Text = "Low Pressure:"
        '
        'oilTemp
        '
        Me.oilTemp.AutoSize = True
        Me.oilTemp.Location = New System.Drawing.Point(549, 386)
        Me.oilTemp.Name = "oilTemp"
        Me.oilTemp.Size = New System.Drawing.Size(16, 13)
        Me.oilTemp.TabIndex = 85
        Me.oilTemp.Text = "..."
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(499, 386)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(52, 13)
        Me.Label8.TabIndex = 84
        Me.Label8.Text = "Oil Temp:"
        '
        'waterOutTemp
        '
        Me.waterOutTemp.AutoSize = True
        Me.waterOutTemp.Location = New System.Drawing.Point(549, 366)
        Me.waterOutTemp.Name = "waterOutTemp"
        Me.waterOutTemp.Size = New System.Drawing.Size(16, 13)
        Me.waterOutTemp.TabIndex = 83
        Me.waterOutTemp.Text = "..."
        '
        'waterInTemp
        '
        Me.waterInTemp.AutoSize = True
        Me.waterInTemp.Location = New System.Drawing.Point(549, 346)
        Me.waterInTemp.Name = "waterInTemp"
        Me.waterInTemp.Size = New System.Drawing.Size(16, 13)
        Me.waterInTemp.TabIndex = 82
        Me.waterInTemp.Text = "..."
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(457, 366)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(95, 13)
        Me.Label5.TabIndex = 81
        Me.Label5.Text = "Water OUT Temp:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(470, 346)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(83, 13)
        Me.Label4.TabIndex = 80
        Me.Label4.Text = "Water IN Temp:"
        '
        'compressorType
        '
        Me.compressorType.AutoSize = True
        Me.compressorType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.compressorType.Location = New System.Drawing.Point(541, 326)
        Me.compressorType.Name = "compressorType"
        Me.compressorType.Size = New System.Drawing.Size(19, 13)
        Me.compressorType.TabIndex = 79
        Me.compressorType.Text = "..."
        '
        'ChamberBlockPower
        '
        Me.ChamberBlockPower.BackColor = System.Drawing.Color.Transparent
        Me.ChamberBlockPower.Location = New System.Drawing.Point(6, 416)
        Me.ChamberBlockPower.Name = "ChamberBlockPower"
        Me.ChamberBlockPower.Size = New System.Drawing.Size(59, 14)
        Me.ChamberBlockPower.TabIndex = 78
        Me.ChamberBlockPower.Text = "00.000 W"
        Me.ChamberBlockPower.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.ChamberBlockPower, "Block")
        '
        'ChamberNeckPower
        '
        Me.ChamberNeckPower.BackColor = System.Drawing.Color.Transparent
        Me.ChamberNeckPower.Location = New System.Drawing.Point(6, 375)
        Me.ChamberNeckPower.Name = "ChamberNeckPower"
        Me.ChamberNeckPower.Size = New System.Drawing.Size(59, 14)
        Me.ChamberNeckPower.TabIndex = 77
        Me.ChamberNeckPower.Text = "00.000 W"
        Me.ChamberNeckPower.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.ChamberNeckPower, "Neck")
        '
        'ChamberUpperNeckPower
        '
        Me.ChamberUpperNeckPower.BackColor = System.Drawing.Color.Transparent
        Me.ChamberUpperNeckPower.Location = New System.Drawing.Point(6, 267)
        Me.ChamberUpperNeckPower.Name = "ChamberUpperNeckPower"
        Me.ChamberUpperNeckPower.Size = New System.Drawing.Size(59, 14)
        Me.ChamberUpperNeckPower.TabIndex = 76
        Me.ChamberUpperNeckPower.Text = "00.000 W"
        Me.ChamberUpperNeckPower.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.ChamberUpperNeckPower, "High Neck")
        '
        'StatusControlActivate
        '
        Me.StatusControlActivate.AutoSize = True
        Me.StatusControlActivate.BackColor = System.Drawing.Color.Transparent
        Me.StatusControlActivate.Location = New System.Drawing.Point(498, 526)
        Me.StatusControlActivate.Name = "StatusControlActivate"
        Me.StatusControlActivate.Size = New System.Drawing.Size(21, 13)
        Me.StatusControlActivate.TabIndex = 75
        Me.StatusControlActivate.TabStop = True
        Me.StatusControlActivate.Text = "set"
        '
        'SecondStageControlActivate
        '
        Me.SecondStageControlActivate.AutoSize = True
        Me.SecondStageControlActivate.BackColor = System.Drawing.Color.Transparent
        Me.SecondStageControlActivate.Location = New System.Drawing.Point(417, 356)
        Me.SecondStageControlActivate.Name = "SecondStageControlActivate"
        Me.SecondStageControlActivate.Size = New System.Drawing.Size(21, 13)
        Me.SecondStageControlActivate.TabIndex = 74
        Me.SecondStageControlActivate.TabStop = True
        Me.SecondStageControlActivate.Text = "set"
        '
        'FirstStageControlActivate
        '
        Me.FirstStageControlActivate.AutoSize = True
        Me.FirstStageControlActivate.BackColor = System.Drawing.Color.Transparent
        Me.FirstStageControlActivate.Location = New System.Drawing.Point(417, 270)
        Me.FirstStageControlActivate.Name = "FirstStageControlActivate"
        Me.FirstStageControlActivate.Size = New System.Drawing.Size(21, 13)
        Me.FirstStageControlActivate.TabIndex = 73
        Me.FirstStageControlActivate.TabStop = True
        Me.FirstStageControlActivate.Text = "set"
        '
        'LevelControlActivate
        '
        Me.LevelControlActivate.AutoSize = True
        Me.LevelControlActivate.BackColor = System.Drawing.Color.Transparent
        Me.LevelControlActivate.Location = New System.Drawing.Point(84, 496)
        Me.LevelControlActivate.Name = "LevelControlActivate"
        Me.LevelControlActivate.Size = New System.Drawing.Size(21, 13)
        Me.LevelControlActivate.TabIndex = 72
        Me.LevelControlActivate.TabStop = True
        Me.LevelControlActivate.Text = "set"
        '
        'CryopumpControlActivate
        '
        Me.CryopumpControlActivate.AutoSize = True
        Me.CryopumpControlActivate.BackColor = System.Drawing.Color.Transparent
        Me.CryopumpControlActivate.Location = New System.Drawing.Point(227, 257)
        Me.CryopumpControlActivate.Name = "CryopumpControlActivate"
        Me.CryopumpControlActivate.Size = New System.Drawing.Size(21, 13)
        Me.CryopumpControlActivate.TabIndex = 71
        Me.CryopumpControlActivate.TabStop = True
        Me.CryopumpControlActivate.Text = "set"
        '
        'MainFlowControlActivate
        '
        Me.MainFlowControlActivate.AutoSize = True
        Me.MainFlowControlActivate.BackColor = System.Drawing.Color.Transparent
        Me.MainFlowControlActivate.Location = New System.Drawing.Point(296, 141)
        Me.MainFlowControlActivate.Name = "MainFlowControlActivate"
        Me.MainFlowControlActivate.Size = New System.Drawing.Size(21, 13)
        Me.MainFlowControlActivate.TabIndex = 70
        Me.MainFlowControlActivate.TabStop = True
        Me.MainFlowControlActivate.Text = "set"
        '
        'MagnetTemp
        '
        Me.MagnetTemp.BackColor = System.Drawing.Color.Transparent
        Me.MagnetTemp.Location = New System.Drawing.Point(171, 375)
        Me.MagnetTemp.Name = "MagnetTemp"
        Me.MagnetTemp.Size = New System.Drawing.Size(55, 14)
        Me.MagnetTemp.TabIndex = 42
        Me.MagnetTemp.Text = "000.00 K"
        Me.MagnetTemp.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.MagnetTemp, "Magnet")
        '
        'RegenStatusLbl
        '
        Me.RegenStatusLbl.AutoSize = True
        Me.RegenStatusLbl.BackColor = System.Drawing.Color.Transparent
        Me.RegenStatusLbl.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RegenStatusLbl.Location = New System.Drawing.Point(520, 512)
        Me.RegenStatusLbl.Name = "RegenStatusLbl"
        Me.RegenStatusLbl.Size = New System.Drawing.Size(19, 13)
        Me.RegenStatusLbl.TabIndex = 68
        Me.RegenStatusLbl.Text = "..."
        Me.RegenStatusLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CaseStatusLbl
        '
        Me.CaseStatusLbl.AutoSize = True
        Me.CaseStatusLbl.BackColor = System.Drawing.Color.Transparent
        Me.CaseStatusLbl.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CaseStatusLbl.Location = New System.Drawing.Point(520, 491)
        Me.CaseStatusLbl.Name = "CaseStatusLbl"
        Me.CaseStatusLbl.Size = New System.Drawing.Size(19, 13)
        Me.CaseStatusLbl.TabIndex = 67
        Me.CaseStatusLbl.Text = "..."
        Me.CaseStatusLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LoopStatusLbl
        '
        Me.LoopStatusLbl.AutoSize = True
        Me.LoopStatusLbl.BackColor = System.Drawing.Color.Transparent
        Me.LoopStatusLbl.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LoopStatusLbl.Location = New System.Drawing.Point(520, 470)
        Me.LoopStatusLbl.Name = "LoopStatusLbl"
        Me.LoopStatusLbl.Size = New System.Drawing.Size(19, 13)
        Me.LoopStatusLbl.TabIndex = 66
        Me.LoopStatusLbl.Text = "..."
        Me.LoopStatusLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Location = New System.Drawing.Point(426, 507)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(97, 23)
        Me.Label3.TabIndex = 65
        Me.Label3.Text = "Startup Regen:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(451, 490)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(72, 14)
        Me.Label2.TabIndex = 64
        Me.Label2.Text = "Case Status:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(451, 469)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 14)
        Me.Label1.TabIndex = 63
        Me.Label1.Text = "Loop Status:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'bucketPressure
        '
        Me.bucketPressure.BackColor = System.Drawing.Color.Transparent
        Me.bucketPressure.Location = New System.Drawing.Point(417, 162)
        Me.bucketPressure.Name = "bucketPressure"
        Me.bucketPressure.Size = New System.Drawing.Size(72, 14)
        Me.bucketPressure.TabIndex = 61
        Me.bucketPressure.Text = "......"
        Me.bucketPressure.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.bucketPressure, "Tank Pressure")
        '
        'annulusPressure
        '
        Me.annulusPressure.BackColor = System.Drawing.Color.Transparent
        Me.annulusPressure.Location = New System.Drawing.Point(417, 62)
        Me.annulusPressure.Name = "annulusPressure"
        Me.annulusPressure.Size = New System.Drawing.Size(72, 14)
        Me.annulusPressure.TabIndex = 60
        Me.annulusPressure.Text = "......"
        Me.annulusPressure.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.annulusPressure, "Annulus Pressure")
        '
        'exhaustFlow
        '
        Me.exhaustFlow.BackColor = System.Drawing.Color.Transparent
        Me.exhaustFlow.Location = New System.Drawing.Point(520, 168)
        Me.exhaustFlow.Name = "exhaustFlow"
        Me.exhaustFlow.Size = New System.Drawing.Size(72, 14)
        Me.exhaustFlow.TabIndex = 59
        Me.exhaustFlow.Text = "......"
        Me.exhaustFlow.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.exhaustFlow, "Pump Flow")
        '
        'mfcReadback
        '
        Me.mfcReadback.BackColor = System.Drawing.Color.Transparent
        Me.mfcReadback.Location = New System.Drawing.Point(245, 154)
        Me.mfcReadback.Name = "mfcReadback"
        Me.mfcReadback.Size = New System.Drawing.Size(72, 14)
        Me.mfcReadback.TabIndex = 58
        Me.mfcReadback.Text = "......"
        Me.mfcReadback.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.mfcReadback, "Mass Flow Controller")
        '
        'ChamberPressure
        '
        Me.ChamberPressure.BackColor = System.Drawing.Color.Transparent
        Me.ChamberPressure.Location = New System.Drawing.Point(5, 135)
        Me.ChamberPressure.Name = "ChamberPressure"
        Me.ChamberPressure.Size = New System.Drawing.Size(56, 14)
        Me.ChamberPressure.TabIndex = 57
        Me.ChamberPressure.Text = "......"
        Me.ChamberPressure.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.ChamberPressure, "Chamber Pressure")
        '
        'CircPump
        '
        Me.CircPump.Image = CType(resources.GetObject("CircPump.Image"), System.Drawing.Image)
        Me.CircPump.Location = New System.Drawing.Point(515, 74)
        Me.CircPump.Name = "CircPump"
        Me.CircPump.Size = New System.Drawing.Size(23, 35)
        Me.CircPump.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.CircPump.TabIndex = 56
        Me.CircPump.TabStop = False
        Me.ToolTip1.SetToolTip(Me.CircPump, "Circulation Pump")
        '
        'ChamberPump
        '
        Me.ChamberPump.Image = CType(resources.GetObject("ChamberPump.Image"), System.Drawing.Image)
        Me.ChamberPump.Location = New System.Drawing.Point(516, 0)
        Me.ChamberPump.Name = "ChamberPump"
        Me.ChamberPump.Size = New System.Drawing.Size(23, 35)
        Me.ChamberPump.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.ChamberPump.TabIndex = 55
        Me.ChamberPump.TabStop = False
        Me.ToolTip1.SetToolTip(Me.ChamberPump, "Chamber Pump (IDP-3)")
        '
        'img_Compressor
        '
        Me.img_Compressor.Image = CType(resources.GetObject("img_Compressor.Image"), System.Drawing.Image)
        Me.img_Compressor.Location = New System.Drawing.Point(614, 442)
        Me.img_Compressor.Name = "img_Compressor"
        Me.img_Compressor.Size = New System.Drawing.Size(22, 23)
        Me.img_Compressor.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.img_Compressor.TabIndex = 54
        Me.img_Compressor.TabStop = False
        '
        'img_IsolationValve
        '
        Me.img_IsolationValve.Image = CType(resources.GetObject("img_IsolationValve.Image"), System.Drawing.Image)
        Me.img_IsolationValve.Location = New System.Drawing.Point(87, 103)
        Me.img_IsolationValve.Name = "img_IsolationValve"
        Me.img_IsolationValve.Size = New System.Drawing.Size(22, 23)
        Me.img_IsolationValve.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.img_IsolationValve.TabIndex = 53
        Me.img_IsolationValve.TabStop = False
        Me.ToolTip1.SetToolTip(Me.img_IsolationValve, "Chamber Isolation Valve")
        '
        'img_HiVac
        '
        Me.img_HiVac.ContextMenuStrip = Me.contextMenuHighVacValve
        Me.img_HiVac.Image = CType(resources.GetObject("img_HiVac.Image"), System.Drawing.Image)
        Me.img_HiVac.Location = New System.Drawing.Point(153, 154)
        Me.img_HiVac.Name = "img_HiVac"
        Me.img_HiVac.Size = New System.Drawing.Size(22, 23)
        Me.img_HiVac.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.img_HiVac.TabIndex = 52
        Me.img_HiVac.TabStop = False
        Me.ToolTip1.SetToolTip(Me.img_HiVac, "High Vacuum Valve")
        '
        'contextMenuHighVacValve
        '
        Me.contextMenuHighVacValve.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolStripMenuItemCloseHiVacValve})
        Me.contextMenuHighVacValve.Name = "contextMenuHighVacValve"
        Me.contextMenuHighVacValve.Size = New System.Drawing.Size(104, 26)
        '
        'toolStripMenuItemCloseHiVacValve
        '
        Me.toolStripMenuItemCloseHiVacValve.Name = "toolStripMenuItemCloseHiVacValve"
        Me.toolStripMenuItemCloseHiVacValve.Size = New System.Drawing.Size(103, 22)
        Me.toolStripMenuItemCloseHiVacValve.Text = "Close"
        '
        'img_Case
        '
        Me.img_Case.Image = CType(resources.GetObject("img_Case.Image"), System.Drawing.Image)
        Me.img_Case.Location = New System.Drawing.Point(217, 164)
        Me.img_Case.Name = "img_Case"
        Me.img_Case.Size = New System.Drawing.Size(22, 23)
        Me.img_Case.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.img_Case.TabIndex = 51
        Me.img_Case.TabStop = False
        Me.ToolTip1.SetToolTip(Me.img_Case, "Case Valve")
        '
        'img_FillLine
        '
        Me.img_FillLine.Image = CType(resources.GetObject("img_FillLine.Image"), System.Drawing.Image)
        Me.img_FillLine.Location = New System.Drawing.Point(516, 209)
        Me.img_FillLine.Name = "img_FillLine"
        Me.img_FillLine.Size = New System.Drawing.Size(22, 23)
        Me.img_FillLine.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.img_FillLine.TabIndex = 50
        Me.img_FillLine.TabStop = False
        Me.ToolTip1.SetToolTip(Me.img_FillLine, "Fill Valve")
        '
        'img_recirc
        '
        Me.img_recirc.Image = CType(resources.GetObject("img_recirc.Image"), System.Drawing.Image)
        Me.img_recirc.Location = New System.Drawing.Point(516, 128)
        Me.img_recirc.Name = "img_recirc"
        Me.img_recirc.Size = New System.Drawing.Size(22, 23)
        Me.img_recirc.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.img_recirc.TabIndex = 49
        Me.img_recirc.TabStop = False
        Me.ToolTip1.SetToolTip(Me.img_recirc, "Circulation/Exhaust Valve")
        '
        'img_BypassValve
        '
        Me.img_BypassValve.Image = CType(resources.GetObject("img_BypassValve.Image"), System.Drawing.Image)
        Me.img_BypassValve.Location = New System.Drawing.Point(380, 120)
        Me.img_BypassValve.Name = "img_BypassValve"
        Me.img_BypassValve.Size = New System.Drawing.Size(22, 23)
        Me.img_BypassValve.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.img_BypassValve.TabIndex = 48
        Me.img_BypassValve.TabStop = False
        Me.ToolTip1.SetToolTip(Me.img_BypassValve, "Bypass Valve")
        '
        'img_HeVent
        '
        Me.img_HeVent.Image = CType(resources.GetObject("img_HeVent.Image"), System.Drawing.Image)
        Me.img_HeVent.Location = New System.Drawing.Point(192, 32)
        Me.img_HeVent.Name = "img_HeVent"
        Me.img_HeVent.Size = New System.Drawing.Size(22, 23)
        Me.img_HeVent.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.img_HeVent.TabIndex = 47
        Me.img_HeVent.TabStop = False
        Me.ToolTip1.SetToolTip(Me.img_HeVent, "Helium Vent Valve")
        '
        'img_AirVent
        '
        Me.img_AirVent.Image = CType(resources.GetObject("img_AirVent.Image"), System.Drawing.Image)
        Me.img_AirVent.Location = New System.Drawing.Point(64, 6)
        Me.img_AirVent.Name = "img_AirVent"
        Me.img_AirVent.Size = New System.Drawing.Size(22, 23)
        Me.img_AirVent.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.img_AirVent.TabIndex = 46
        Me.img_AirVent.TabStop = False
        Me.ToolTip1.SetToolTip(Me.img_AirVent, "Air Vent Valve")
        '
        'ChamberBlockTemp
        '
        Me.ChamberBlockTemp.BackColor = System.Drawing.Color.Transparent
        Me.ChamberBlockTemp.Location = New System.Drawing.Point(3, 401)
        Me.ChamberBlockTemp.Name = "ChamberBlockTemp"
        Me.ChamberBlockTemp.Size = New System.Drawing.Size(62, 15)
        Me.ChamberBlockTemp.TabIndex = 45
        Me.ChamberBlockTemp.Text = "000.00 K"
        Me.ChamberBlockTemp.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.ChamberBlockTemp, "Block")
        '
        'ChamberNeckTemp
        '
        Me.ChamberNeckTemp.BackColor = System.Drawing.Color.Transparent
        Me.ChamberNeckTemp.Location = New System.Drawing.Point(6, 360)
        Me.ChamberNeckTemp.Name = "ChamberNeckTemp"
        Me.ChamberNeckTemp.Size = New System.Drawing.Size(59, 17)
        Me.ChamberNeckTemp.TabIndex = 44
        Me.ChamberNeckTemp.Text = "000.00 K"
        Me.ChamberNeckTemp.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.ChamberNeckTemp, "Neck")
        '
        'ChamberUpperNeckTemp
        '
        Me.ChamberUpperNeckTemp.BackColor = System.Drawing.Color.Transparent
        Me.ChamberUpperNeckTemp.Location = New System.Drawing.Point(6, 252)
        Me.ChamberUpperNeckTemp.Name = "ChamberUpperNeckTemp"
        Me.ChamberUpperNeckTemp.Size = New System.Drawing.Size(59, 14)
        Me.ChamberUpperNeckTemp.TabIndex = 43
        Me.ChamberUpperNeckTemp.Text = "000.00 K"
        Me.ChamberUpperNeckTemp.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.ChamberUpperNeckTemp, "High Neck")
        '
        'CryopumpV
        '
        Me.CryopumpV.BackColor = System.Drawing.Color.Transparent
        Me.CryopumpV.Location = New System.Drawing.Point(160, 256)
        Me.CryopumpV.Name = "CryopumpV"
        Me.CryopumpV.Size = New System.Drawing.Size(61, 14)
        Me.CryopumpV.TabIndex = 41
        Me.CryopumpV.Text = "00.00 V"
        Me.CryopumpV.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.CryopumpV, "Cryopump Regeneration Heater")
        '
        'CryopumpW
        '
        Me.CryopumpW.BackColor = System.Drawing.Color.Transparent
        Me.CryopumpW.Location = New System.Drawing.Point(163, 270)
        Me.CryopumpW.Name = "CryopumpW"
        Me.CryopumpW.Size = New System.Drawing.Size(62, 13)
        Me.CryopumpW.TabIndex = 40
        Me.CryopumpW.Text = "00.00 W"
        Me.CryopumpW.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.CryopumpW, "Cryopump Regeneration Heater")
        '
        'LevelPct
        '
        Me.LevelPct.BackColor = System.Drawing.Color.Transparent
        Me.LevelPct.Location = New System.Drawing.Point(49, 470)
        Me.LevelPct.Name = "LevelPct"
        Me.LevelPct.Size = New System.Drawing.Size(57, 13)
        Me.LevelPct.TabIndex = 39
        Me.LevelPct.Text = "00.00 %"
        Me.LevelPct.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.LevelPct, "Pot Liquid Level")
        '
        'PotPower
        '
        Me.PotPower.BackColor = System.Drawing.Color.Transparent
        Me.PotPower.Location = New System.Drawing.Point(39, 483)
        Me.PotPower.Name = "PotPower"
        Me.PotPower.Size = New System.Drawing.Size(70, 13)
        Me.PotPower.TabIndex = 38
        Me.PotPower.Text = "00.00 W"
        Me.PotPower.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.PotPower, "Pot Heater")
        '
        'ImpedancePower
        '
        Me.ImpedancePower.BackColor = System.Drawing.Color.Transparent
        Me.ImpedancePower.Location = New System.Drawing.Point(276, 426)
        Me.ImpedancePower.Name = "ImpedancePower"
        Me.ImpedancePower.Size = New System.Drawing.Size(63, 13)
        Me.ImpedancePower.TabIndex = 37
        Me.ImpedancePower.Text = "00.00 W"
        Me.ImpedancePower.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.ImpedancePower, "Impedance Heater")
        '
        'lblStage1Temp
        '
        Me.lblStage1Temp.BackColor = System.Drawing.Color.Transparent
        Me.lblStage1Temp.Location = New System.Drawing.Point(349, 270)
        Me.lblStage1Temp.Name = "lblStage1Temp"
        Me.lblStage1Temp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblStage1Temp.Size = New System.Drawing.Size(63, 13)
        Me.lblStage1Temp.TabIndex = 36
        Me.lblStage1Temp.Text = "00.00 K"
        Me.lblStage1Temp.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.lblStage1Temp, "First Stage")
        '
        'lblStage1Pwr
        '
        Me.lblStage1Pwr.BackColor = System.Drawing.Color.Transparent
        Me.lblStage1Pwr.Location = New System.Drawing.Point(352, 284)
        Me.lblStage1Pwr.Name = "lblStage1Pwr"
        Me.lblStage1Pwr.Size = New System.Drawing.Size(64, 13)
        Me.lblStage1Pwr.TabIndex = 35
        Me.lblStage1Pwr.Text = "00.00 W"
        Me.lblStage1Pwr.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.lblStage1Pwr, "First Stage")
        '
        'lblStage2Temp
        '
        Me.lblStage2Temp.BackColor = System.Drawing.Color.Transparent
        Me.lblStage2Temp.Location = New System.Drawing.Point(350, 355)
        Me.lblStage2Temp.Name = "lblStage2Temp"
        Me.lblStage2Temp.Size = New System.Drawing.Size(62, 14)
        Me.lblStage2Temp.TabIndex = 34
        Me.lblStage2Temp.Text = "00.00 K"
        Me.lblStage2Temp.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.lblStage2Temp, "Second Stage")
        '
        'lblStage2Pwr
        '
        Me.lblStage2Pwr.BackColor = System.Drawing.Color.Transparent
        Me.lblStage2Pwr.Location = New System.Drawing.Point(332, 369)
        Me.lblStage2Pwr.Name = "lblStage2Pwr"
        Me.lblStage2Pwr.Size = New System.Drawing.Size(84, 15)
        Me.lblStage2Pwr.TabIndex = 33
        Me.lblStage2Pwr.Text = "00.00 W"
        Me.lblStage2Pwr.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.lblStage2Pwr, "Second Stage")
        '
        'img_flush
        '
        Me.img_flush.Image = CType(resources.GetObject("img_flush.Image"), System.Drawing.Image)
        Me.img_flush.Location = New System.Drawing.Point(191, 6)
        Me.img_flush.Name = "img_flush"
        Me.img_flush.Size = New System.Drawing.Size(22, 23)
        Me.img_flush.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.img_flush.TabIndex = 32
        Me.img_flush.TabStop = False
        Me.ToolTip1.SetToolTip(Me.img_flush, "Flush Valve")
        '
        'ErrorLabel
        '
        Me.ErrorLabel.AutoSize = True
        Me.ErrorLabel.BackColor = System.Drawing.Color.Transparent
        Me.ErrorLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ErrorLabel.ForeColor = System.Drawing.Color.Red
        Me.ErrorLabel.Location = New System.Drawing.Point(3, 575)
        Me.ErrorLabel.Name = "ErrorLabel"
        Me.ErrorLabel.Size = New System.Drawing.Size(31, 13)
        Me.ErrorLabel.TabIndex = 62
        Me.ErrorLabel.Text = "......"
        Me.ErrorLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PrintToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'PrintToolStripMenuItem
        '
        Me.PrintToolStripMenuItem.Name = "PrintToolStripMenuItem"
        Me.PrintToolStripMenuItem.Size = New System.Drawing.Size(108, 22)
        Me.PrintToolStripMenuItem.Text = "Print..."
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(108, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'ControlsToolStripMenuItem
        '
        Me.ControlsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AllowControlToolStripMenuItem, Me.AlwayOnTopToolStripMenuItem, Me.ToolStripSeparator1, Me.AdvancedToolStripMenuItem, Me.ToolStripSeparator2})
        Me.ControlsToolStripMenuItem.Name = "ControlsToolStripMenuItem"
        Me.ControlsToolStripMenuItem.Size = New System.Drawing.Size(64, 20)
        Me.ControlsToolStripMenuItem.Text = "Controls"
        '
        'AllowControlToolStripMenuItem
        '
        Me.AllowControlToolStripMenuItem.Name = "AllowControlToolStripMenuItem"
        Me.AllowControlToolStripMenuItem.Size = New System.Drawing.Size(147, 22)
        Me.AllowControlToolStripMenuItem.Text = "Allow Control"
        '
        'AlwayOnTopToolStripMenuItem
        '
        Me.AlwayOnTopToolStripMenuItem.CheckOnClick = True
        Me.AlwayOnTopToolStripMenuItem.Name = "AlwayOnTopToolStripMenuItem"
        Me.AlwayOnTopToolStripMenuItem.Size = New System.Drawing.Size(147, 22)
        Me.AlwayOnTopToolStripMenuItem.Text = "Alway On Top"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(144, 6)
        '
        'AdvancedToolStripMenuItem
        '
        Me.AdvancedToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RunForeverToolStripMenuItem, Me.SetHearbeatToolStripMenuItem, Me.SetOperationalToolStripMenuItem})
        Me.AdvancedToolStripMenuItem.Name = "AdvancedToolStripMenuItem"
        Me.AdvancedToolStripMenuItem.Size = New System.Drawing.Size(147, 22)
        Me.AdvancedToolStripMenuItem.Text = "Advanced"
        '
        'RunForeverToolStripMenuItem
        '
        Me.RunForeverToolStripMenuItem.Name = "RunForeverToolStripMenuItem"
        Me.RunForeverToolStripMenuItem.Size = New System.Drawing.Size(266, 22)
        Me.RunForeverToolStripMenuItem.Text = "Cryostat Controller - Run Forever"
        '
        'SetHearbeatToolStripMenuItem
        '
        Me.SetHearbeatToolStripMenuItem.Name = "SetHearbeatToolStripMenuItem"
        Me.SetHearbeatToolStripMenuItem.Size = New System.Drawing.Size(266, 22)
        Me.SetHearbeatToolStripMenuItem.Text = "Cryostat Controller - Set Heartbeat"
        '
        'SetOperationalToolStripMenuItem
        '
        Me.SetOperationalToolStripMenuItem.Name = "SetOperationalToolStripMenuItem"
        Me.SetOperationalToolStripMenuItem.Size = New System.Drawing.Size(266, 22)
        Me.SetOperationalToolStripMenuItem.Text = "Cryostat Controller - Set Operational"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(144, 6)
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ControlsToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(685, 24)
        Me.MenuStrip1.TabIndex = 2
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(116, 22)
        Me.AboutToolStripMenuItem.Text = "About..."
        '
        'Mainfrm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(685, 610)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.ErrorLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "Mainfrm"
        Me.Text = "Dynacool CryoMon"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.CircPump, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChamberPump, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.img_Compressor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.img_IsolationValve, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.img_HiVac, System.ComponentModel.ISupportInitialize).EndInit()
        Me.contextMenuHighVacValve.ResumeLayout(False)
        CType(Me.img_Case, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.img_FillLine, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.img_recirc, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.img_BypassValve, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.img_HeVent, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.img_AirVent, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.img_flush, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CANBackgroundWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents DisplayTimer As System.Windows.Forms.Timer
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents CircPump As System.Windows.Forms.PictureBox
    Friend WithEvents ChamberPump As System.Windows.Forms.PictureBox
    Friend WithEvents img_Compressor As System.Windows.Forms.PictureBox
    Friend WithEvents img_IsolationValve As System.Windows.Forms.PictureBox
    Friend WithEvents img_HiVac As System.Windows.Forms.PictureBox
    Friend WithEvents img_Case As System.Windows.Forms.PictureBox
    Friend WithEvents img_FillLine As System.Windows.Forms.PictureBox
    Friend WithEvents img_recirc As System.Windows.Forms.PictureBox
    Friend WithEvents img_BypassValve As System.Windows.Forms.PictureBox
    Friend WithEvents img_HeVent As System.Windows.Forms.PictureBox
    Friend WithEvents img_AirVent As System.Windows.Forms.PictureBox
    Friend WithEvents ChamberBlockTemp As System.Windows.Forms.Label
    Friend WithEvents ChamberNeckTemp As System.Windows.Forms.Label
    Friend WithEvents ChamberUpperNeckTemp As System.Windows.Forms.Label
    Friend WithEvents MagnetTemp As System.Windows.Forms.Label
    Friend WithEvents CryopumpV As System.Windows.Forms.Label
    Friend WithEvents CryopumpW As System.Windows.Forms.Label
    Friend WithEvents LevelPct As System.Windows.Forms.Label
    Friend WithEvents PotPower As System.Windows.Forms.Label
    Friend WithEvents ImpedancePower As System.Windows.Forms.Label
    Friend WithEvents lblStage1Temp As System.Windows.Forms.Label
    Friend WithEvents lblStage1Pwr As System.Windows.Forms.Label
    Friend WithEvents lblStage2Temp As System.Windows.Forms.Label
    Friend WithEvents lblStage2Pwr As System.Windows.Forms.Label
    Friend WithEvents img_flush As System.Windows.Forms.PictureBox
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ControlsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AllowControlToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AdvancedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RunForeverToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ChamberPressure As System.Windows.Forms.Label
    Friend WithEvents mfcReadback As System.Windows.Forms.Label
    Friend WithEvents exhaustFlow As System.Windows.Forms.Label
    Friend WithEvents bucketPressure As System.Windows.Forms.Label
    Friend WithEvents annulusPressure As System.Windows.Forms.Label
    Friend WithEvents ErrorLabel As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents RegenStatusLbl As System.Windows.Forms.Label
    Friend WithEvents CaseStatusLbl As System.Windows.Forms.Label
    Friend WithEvents LoopStatusLbl As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents MainFlowControlActivate As System.Windows.Forms.LinkLabel
    Friend WithEvents CryopumpControlActivate As System.Windows.Forms.LinkLabel
    Friend WithEvents LevelControlActivate As System.Windows.Forms.LinkLabel
    Friend WithEvents FirstStageControlActivate As System.Windows.Forms.LinkLabel
    Friend WithEvents SecondStageControlActivate As System.Windows.Forms.LinkLabel
    Friend WithEvents StatusControlActivate As System.Windows.Forms.LinkLabel
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SetOperationalToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SetHearbeatToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents contextMenuHighVacValve As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents toolStripMenuItemCloseHiVacValve As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ChamberBlockPower As System.Windows.Forms.Label
    Friend WithEvents ChamberNeckPower As System.Windows.Forms.Label
    Friend WithEvents ChamberUpperNeckPower As System.Windows.Forms.Label
    Friend WithEvents PrintToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AlwayOnTopToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents compressorType As System.Windows.Forms.Label
    Friend WithEvents waterOutTemp As System.Windows.Forms.Label
    Friend WithEvents waterInTemp As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents oilTemp As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents highPressure As System.Windows.Forms.Label
    Friend WithEvents lowPressure As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
End Class
