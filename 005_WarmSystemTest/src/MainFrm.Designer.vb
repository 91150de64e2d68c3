Partial Class MainFrm
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.btnElectricalTest = New System.Windows.Forms.Button
        Me.btnAbortElectrical = New System.Windows.Forms.Button
        Me.timerForStartingTests = New System.Windows.Forms.Timer(Me.components)
        Me.grpElectrical = New System.Windows.Forms.GroupBox
        Me.trLevelSensor = New Warm_System_Test.TestReporter
        Me.lblElectricalStatus = New System.Windows.Forms.Label
        Me.trImpedanceHtr = New Warm_System_Test.TestReporter
        Me.trPotHtr = New Warm_System_Test.TestReporter
        Me.trRegenHeat = New Warm_System_Test.TestReporter
        Me.trElectricalHeader = New Warm_System_Test.TestReporter
        Me.trMagnetT = New Warm_System_Test.TestReporter
        Me.trHtr1 = New Warm_System_Test.TestReporter
        Me.trHtr2 = New Warm_System_Test.TestReporter
        Me.trT2 = New Warm_System_Test.TestReporter
        Me.trT1 = New Warm_System_Test.TestReporter
        Me.grpCircLoop = New System.Windows.Forms.GroupBox
        Me.lblFlow = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblCircStatus = New System.Windows.Forms.Label
        Me.TestReporter5 = New Warm_System_Test.TestReporter
        Me.trTankFill = New Warm_System_Test.TestReporter
        Me.trMainFlow = New Warm_System_Test.TestReporter
        Me.trTankEvac = New Warm_System_Test.TestReporter
        Me.trAnnulusEvac = New Warm_System_Test.TestReporter
        Me.btnAbortCircLoopTest = New System.Windows.Forms.Button
        Me.btnStartCircLoopTest = New System.Windows.Forms.Button
        Me.cmFlowTest = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SwitchToImpedanceFlowTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.timerForWaitingDuringTest = New System.Windows.Forms.Timer(Me.components)
        Me.grpChamberGas = New System.Windows.Forms.GroupBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.trCaseValveOperation = New Warm_System_Test.TestReporter
        Me.trHighVacValve = New Warm_System_Test.TestReporter
        Me.Label9 = New System.Windows.Forms.Label
        Me.trEvacChamber2 = New Warm_System_Test.TestReporter
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.lblChamberGasStatus = New System.Windows.Forms.Label
        Me.TestReporter1 = New Warm_System_Test.TestReporter
        Me.trEvacChamber1 = New Warm_System_Test.TestReporter
        Me.trVentChamber = New Warm_System_Test.TestReporter
        Me.trEvacCase = New Warm_System_Test.TestReporter
        Me.trGaugeAtmCal = New Warm_System_Test.TestReporter
        Me.btnAbortChamberGasTests = New System.Windows.Forms.Button
        Me.btnRunChamberGasTests = New System.Windows.Forms.Button
        Me.grpChamberElectrical = New System.Windows.Forms.GroupBox
        Me.lblChamberElectricalStatus = New System.Windows.Forms.Label
        Me.trHighNeckH = New Warm_System_Test.TestReporter
        Me.TestReporter7 = New Warm_System_Test.TestReporter
        Me.trHighNeckT = New Warm_System_Test.TestReporter
        Me.trBlockH = New Warm_System_Test.TestReporter
        Me.trNeckH = New Warm_System_Test.TestReporter
        Me.trNeckT = New Warm_System_Test.TestReporter
        Me.trBlockT = New Warm_System_Test.TestReporter
        Me.btnAbortChamberElectricalTest = New System.Windows.Forms.Button
        Me.btnStartChamberElectricalTest = New System.Windows.Forms.Button
        Me.btnRunAll = New System.Windows.Forms.Button
        Me.btnSavePdf = New System.Windows.Forms.Button
        Me.lblCabSN = New System.Windows.Forms.Label
        Me.lblChamberSN = New System.Windows.Forms.Label
        Me.lblCryostatSN = New System.Windows.Forms.Label
        Me.menuMain = New System.Windows.Forms.MenuStrip
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SavePdfToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AdvancedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ImpedanceFlowTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.grpCompressor = New System.Windows.Forms.GroupBox
        Me.CompressorTestReporter2 = New Warm_System_Test.CompressorTestReporter
        Me.CompressorTestReporter3 = New Warm_System_Test.CompressorTestReporter
        Me.trCompressorCharge = New Warm_System_Test.CompressorTestReporter
        Me.CompressorTestReporter1 = New Warm_System_Test.CompressorTestReporter
        Me.trCompressor = New Warm_System_Test.CompressorTestReporter
        Me.lblCompressorStatus = New System.Windows.Forms.Label
        Me.btnStartCompressorTest = New System.Windows.Forms.Button
        Me.lblPdfSaved = New System.Windows.Forms.Label
        Me.lblTcmSN = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.grpElectrical.SuspendLayout()
        Me.grpCircLoop.SuspendLayout()
        Me.cmFlowTest.SuspendLayout()
        Me.grpChamberGas.SuspendLayout()
        Me.grpChamberElectrical.SuspendLayout()
        Me.menuMain.SuspendLayout()
        Me.grpCompressor.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnElectricalTest
        '
        Me.btnElectricalTest.Location = New System.Drawing.Point(9, 242)
        Me.btnElectricalTest.Name = "btnElectricalTest"
        Me.btnElectricalTest.Size = New System.Drawing.Size(75, 23)
        Me.btnElectricalTest.TabIndex = 0
        Me.btnElectricalTest.Text = "Start Test"
        Me.btnElectricalTest.UseVisualStyleBackColor = True
        '
        'btnAbortElectrical
        '
        Me.btnAbortElectrical.Enabled = False
        Me.btnAbortElectrical.Location = New System.Drawing.Point(90, 242)
        Me.btnAbortElectrical.Name = "btnAbortElectrical"
        Me.btnAbortElectrical.Size = New System.Drawing.Size(75, 23)
        Me.btnAbortElectrical.TabIndex = 1
        Me.btnAbortElectrical.Text = "Abort"
        Me.btnAbortElectrical.UseVisualStyleBackColor = True
        '
        'grpElectrical
        '
        Me.grpElectrical.Controls.Add(Me.trLevelSensor)
        Me.grpElectrical.Controls.Add(Me.lblElectricalStatus)
        Me.grpElectrical.Controls.Add(Me.trImpedanceHtr)
        Me.grpElectrical.Controls.Add(Me.trPotHtr)
        Me.grpElectrical.Controls.Add(Me.trRegenHeat)
        Me.grpElectrical.Controls.Add(Me.trElectricalHeader)
        Me.grpElectrical.Controls.Add(Me.trMagnetT)
        Me.grpElectrical.Controls.Add(Me.trHtr1)
        Me.grpElectrical.Controls.Add(Me.trHtr2)
        Me.grpElectrical.Controls.Add(Me.trT2)
        Me.grpElectrical.Controls.Add(Me.trT1)
        Me.grpElectrical.Controls.Add(Me.btnAbortElectrical)
        Me.grpElectrical.Controls.Add(Me.btnElectricalTest)
        Me.grpElectrical.Location = New System.Drawing.Point(12, 36)
        Me.grpElectrical.Name = "grpElectrical"
        Me.grpElectrical.Size = New System.Drawing.Size(320, 331)
        Me.grpElectrical.TabIndex = 3
        Me.grpElectrical.TabStop = False
        Me.grpElectrical.Text = "Cryostat Electrical Tests"
        '
        'trLevelSensor
        '
        Me.trLevelSensor.Expected = "Expected"
        Me.trLevelSensor.IsHeader = False
        Me.trLevelSensor.Location = New System.Drawing.Point(6, 209)
        Me.trLevelSensor.Measured = "----"
        Me.trLevelSensor.Name = "trLevelSensor"
        Me.trLevelSensor.Size = New System.Drawing.Size(304, 15)
        Me.trLevelSensor.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trLevelSensor.TabIndex = 11
        Me.trLevelSensor.TestName = "Second Stage Heater (W)"
        Me.trLevelSensor.ToolTipText = ""
        '
        'lblElectricalStatus
        '
        Me.lblElectricalStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblElectricalStatus.Location = New System.Drawing.Point(6, 277)
        Me.lblElectricalStatus.Name = "lblElectricalStatus"
        Me.lblElectricalStatus.Size = New System.Drawing.Size(304, 42)
        Me.lblElectricalStatus.TabIndex = 3
        Me.lblElectricalStatus.Text = "Press 'Start Test' to perform the cryostat electrical test."
        '
        'trImpedanceHtr
        '
        Me.trImpedanceHtr.Expected = "Expected"
        Me.trImpedanceHtr.IsHeader = False
        Me.trImpedanceHtr.Location = New System.Drawing.Point(6, 188)
        Me.trImpedanceHtr.Measured = "----"
        Me.trImpedanceHtr.Name = "trImpedanceHtr"
        Me.trImpedanceHtr.Size = New System.Drawing.Size(304, 15)
        Me.trImpedanceHtr.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trImpedanceHtr.TabIndex = 10
        Me.trImpedanceHtr.TestName = "Second Stage Heater (W)"
        Me.trImpedanceHtr.ToolTipText = ""
        '
        'trPotHtr
        '
        Me.trPotHtr.Expected = "Expected"
        Me.trPotHtr.IsHeader = False
        Me.trPotHtr.Location = New System.Drawing.Point(6, 167)
        Me.trPotHtr.Measured = "----"
        Me.trPotHtr.Name = "trPotHtr"
        Me.trPotHtr.Size = New System.Drawing.Size(304, 15)
        Me.trPotHtr.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trPotHtr.TabIndex = 9
        Me.trPotHtr.TestName = "Second Stage Heater (W)"
        Me.trPotHtr.ToolTipText = ""
        '
        'trRegenHeat
        '
        Me.trRegenHeat.Expected = "Expected"
        Me.trRegenHeat.IsHeader = False
        Me.trRegenHeat.Location = New System.Drawing.Point(6, 146)
        Me.trRegenHeat.Measured = "----"
        Me.trRegenHeat.Name = "trRegenHeat"
        Me.trRegenHeat.Size = New System.Drawing.Size(304, 15)
        Me.trRegenHeat.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trRegenHeat.TabIndex = 8
        Me.trRegenHeat.TestName = "Second Stage Heater (W)"
        Me.trRegenHeat.ToolTipText = ""
        '
        'trElectricalHeader
        '
        Me.trElectricalHeader.Expected = "Expected"
        Me.trElectricalHeader.IsHeader = True
        Me.trElectricalHeader.Location = New System.Drawing.Point(6, 19)
        Me.trElectricalHeader.Measured = "Found"
        Me.trElectricalHeader.Name = "trElectricalHeader"
        Me.trElectricalHeader.Size = New System.Drawing.Size(304, 15)
        Me.trElectricalHeader.Success = Microsoft.VisualBasic.TriState.[True]
        Me.trElectricalHeader.TabIndex = 7
        Me.trElectricalHeader.TestName = ""
        Me.trElectricalHeader.ToolTipText = ""
        '
        'trMagnetT
        '
        Me.trMagnetT.Expected = "Expected"
        Me.trMagnetT.IsHeader = False
        Me.trMagnetT.Location = New System.Drawing.Point(6, 83)
        Me.trMagnetT.Measured = "----"
        Me.trMagnetT.Name = "trMagnetT"
        Me.trMagnetT.Size = New System.Drawing.Size(304, 15)
        Me.trMagnetT.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trMagnetT.TabIndex = 6
        Me.trMagnetT.TestName = "Second Stage Heater (W)"
        Me.trMagnetT.ToolTipText = ""
        '
        'trHtr1
        '
        Me.trHtr1.Expected = "Expected"
        Me.trHtr1.IsHeader = False
        Me.trHtr1.Location = New System.Drawing.Point(6, 104)
        Me.trHtr1.Measured = "----"
        Me.trHtr1.Name = "trHtr1"
        Me.trHtr1.Size = New System.Drawing.Size(304, 15)
        Me.trHtr1.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trHtr1.TabIndex = 5
        Me.trHtr1.TestName = "Second Stage Heater (W)"
        Me.trHtr1.ToolTipText = ""
        '
        'trHtr2
        '
        Me.trHtr2.Expected = "Expected"
        Me.trHtr2.IsHeader = False
        Me.trHtr2.Location = New System.Drawing.Point(6, 125)
        Me.trHtr2.Measured = "----"
        Me.trHtr2.Name = "trHtr2"
        Me.trHtr2.Size = New System.Drawing.Size(304, 15)
        Me.trHtr2.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trHtr2.TabIndex = 4
        Me.trHtr2.TestName = "Second Stage Heater (W)"
        Me.trHtr2.ToolTipText = ""
        '
        'trT2
        '
        Me.trT2.Expected = "Expected"
        Me.trT2.IsHeader = False
        Me.trT2.Location = New System.Drawing.Point(6, 62)
        Me.trT2.Measured = "----"
        Me.trT2.Name = "trT2"
        Me.trT2.Size = New System.Drawing.Size(304, 15)
        Me.trT2.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trT2.TabIndex = 0
        Me.trT2.TestName = "Second Stage Heater (W)"
        Me.trT2.ToolTipText = ""
        '
        'trT1
        '
        Me.trT1.Expected = "Expected"
        Me.trT1.IsHeader = False
        Me.trT1.Location = New System.Drawing.Point(6, 41)
        Me.trT1.Measured = "----"
        Me.trT1.Name = "trT1"
        Me.trT1.Size = New System.Drawing.Size(304, 15)
        Me.trT1.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trT1.TabIndex = 1
        Me.trT1.TestName = "Second Stage Heater (W)"
        Me.trT1.ToolTipText = ""
        '
        'grpCircLoop
        '
        Me.grpCircLoop.Controls.Add(Me.lblFlow)
        Me.grpCircLoop.Controls.Add(Me.Label2)
        Me.grpCircLoop.Controls.Add(Me.Label1)
        Me.grpCircLoop.Controls.Add(Me.lblCircStatus)
        Me.grpCircLoop.Controls.Add(Me.TestReporter5)
        Me.grpCircLoop.Controls.Add(Me.trTankFill)
        Me.grpCircLoop.Controls.Add(Me.trMainFlow)
        Me.grpCircLoop.Controls.Add(Me.trTankEvac)
        Me.grpCircLoop.Controls.Add(Me.trAnnulusEvac)
        Me.grpCircLoop.Controls.Add(Me.btnAbortCircLoopTest)
        Me.grpCircLoop.Controls.Add(Me.btnStartCircLoopTest)
        Me.grpCircLoop.Location = New System.Drawing.Point(338, 36)
        Me.grpCircLoop.Name = "grpCircLoop"
        Me.grpCircLoop.Size = New System.Drawing.Size(320, 264)
        Me.grpCircLoop.TabIndex = 4
        Me.grpCircLoop.TabStop = False
        Me.grpCircLoop.Text = "Circulation Gas Tests"
        '
        'lblFlow
        '
        Me.lblFlow.AutoSize = True
        Me.lblFlow.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFlow.Location = New System.Drawing.Point(6, 140)
        Me.lblFlow.Name = "lblFlow"
        Me.lblFlow.Size = New System.Drawing.Size(177, 20)
        Me.lblFlow.TabIndex = 10
        Me.lblFlow.Text = "Main Loop Circulation:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(6, 99)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(163, 20)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "Fill Circulation Loop:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(6, 37)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(210, 20)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Evacuate Circulation Loop:"
        '
        'lblCircStatus
        '
        Me.lblCircStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCircStatus.Location = New System.Drawing.Point(6, 209)
        Me.lblCircStatus.Name = "lblCircStatus"
        Me.lblCircStatus.Size = New System.Drawing.Size(304, 42)
        Me.lblCircStatus.TabIndex = 3
        Me.lblCircStatus.Text = "Press 'Start Test' to perform the circulation gas test."
        '
        'TestReporter5
        '
        Me.TestReporter5.Expected = "Expected"
        Me.TestReporter5.IsHeader = True
        Me.TestReporter5.Location = New System.Drawing.Point(6, 19)
        Me.TestReporter5.Measured = "Found"
        Me.TestReporter5.Name = "TestReporter5"
        Me.TestReporter5.Size = New System.Drawing.Size(304, 15)
        Me.TestReporter5.Success = Microsoft.VisualBasic.TriState.[True]
        Me.TestReporter5.TabIndex = 7
        Me.TestReporter5.TestName = ""
        Me.TestReporter5.ToolTipText = ""
        '
        'trTankFill
        '
        Me.trTankFill.Expected = "Expected"
        Me.trTankFill.IsHeader = False
        Me.trTankFill.Location = New System.Drawing.Point(6, 115)
        Me.trTankFill.Measured = "----"
        Me.trTankFill.Name = "trTankFill"
        Me.trTankFill.Size = New System.Drawing.Size(304, 15)
        Me.trTankFill.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trTankFill.TabIndex = 6
        Me.trTankFill.TestName = "Second Stage Heater (W)"
        Me.trTankFill.ToolTipText = ""
        '
        'trMainFlow
        '
        Me.trMainFlow.Expected = "Expected"
        Me.trMainFlow.IsHeader = False
        Me.trMainFlow.Location = New System.Drawing.Point(6, 156)
        Me.trMainFlow.Measured = "----"
        Me.trMainFlow.Name = "trMainFlow"
        Me.trMainFlow.Size = New System.Drawing.Size(304, 15)
        Me.trMainFlow.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trMainFlow.TabIndex = 5
        Me.trMainFlow.TestName = "Second Stage Heater (W)"
        Me.trMainFlow.ToolTipText = ""
        '
        'trTankEvac
        '
        Me.trTankEvac.Expected = "Expected"
        Me.trTankEvac.IsHeader = False
        Me.trTankEvac.Location = New System.Drawing.Point(6, 74)
        Me.trTankEvac.Measured = "----"
        Me.trTankEvac.Name = "trTankEvac"
        Me.trTankEvac.Size = New System.Drawing.Size(304, 15)
        Me.trTankEvac.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trTankEvac.TabIndex = 0
        Me.trTankEvac.TestName = "Second Stage Heater (W)"
        Me.trTankEvac.ToolTipText = ""
        '
        'trAnnulusEvac
        '
        Me.trAnnulusEvac.Expected = "Expected"
        Me.trAnnulusEvac.IsHeader = False
        Me.trAnnulusEvac.Location = New System.Drawing.Point(6, 53)
        Me.trAnnulusEvac.Measured = "----"
        Me.trAnnulusEvac.Name = "trAnnulusEvac"
        Me.trAnnulusEvac.Size = New System.Drawing.Size(304, 15)
        Me.trAnnulusEvac.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trAnnulusEvac.TabIndex = 1
        Me.trAnnulusEvac.TestName = "Second Stage Heater (W)"
        Me.trAnnulusEvac.ToolTipText = ""
        '
        'btnAbortCircLoopTest
        '
        Me.btnAbortCircLoopTest.Enabled = False
        Me.btnAbortCircLoopTest.Location = New System.Drawing.Point(90, 179)
        Me.btnAbortCircLoopTest.Name = "btnAbortCircLoopTest"
        Me.btnAbortCircLoopTest.Size = New System.Drawing.Size(75, 23)
        Me.btnAbortCircLoopTest.TabIndex = 1
        Me.btnAbortCircLoopTest.Text = "Abort"
        Me.btnAbortCircLoopTest.UseVisualStyleBackColor = True
        '
        'btnStartCircLoopTest
        '
        Me.btnStartCircLoopTest.Location = New System.Drawing.Point(9, 179)
        Me.btnStartCircLoopTest.Name = "btnStartCircLoopTest"
        Me.btnStartCircLoopTest.Size = New System.Drawing.Size(75, 23)
        Me.btnStartCircLoopTest.TabIndex = 0
        Me.btnStartCircLoopTest.Text = "Start Test"
        Me.btnStartCircLoopTest.UseVisualStyleBackColor = True
        '
        'cmFlowTest
        '
        Me.cmFlowTest.Enabled = False
        Me.cmFlowTest.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.cmFlowTest.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SwitchToImpedanceFlowTestToolStripMenuItem})
        Me.cmFlowTest.Name = "cmFlowTest"
        Me.cmFlowTest.Size = New System.Drawing.Size(328, 36)
        '
        'SwitchToImpedanceFlowTestToolStripMenuItem
        '
        Me.SwitchToImpedanceFlowTestToolStripMenuItem.Enabled = False
        Me.SwitchToImpedanceFlowTestToolStripMenuItem.Name = "SwitchToImpedanceFlowTestToolStripMenuItem"
        Me.SwitchToImpedanceFlowTestToolStripMenuItem.Size = New System.Drawing.Size(327, 32)
        Me.SwitchToImpedanceFlowTestToolStripMenuItem.Text = "Switch to Impedance Flow Test"
        '
        'grpChamberGas
        '
        Me.grpChamberGas.Controls.Add(Me.Label3)
        Me.grpChamberGas.Controls.Add(Me.Label7)
        Me.grpChamberGas.Controls.Add(Me.trCaseValveOperation)
        Me.grpChamberGas.Controls.Add(Me.trHighVacValve)
        Me.grpChamberGas.Controls.Add(Me.Label9)
        Me.grpChamberGas.Controls.Add(Me.trEvacChamber2)
        Me.grpChamberGas.Controls.Add(Me.Label8)
        Me.grpChamberGas.Controls.Add(Me.Label4)
        Me.grpChamberGas.Controls.Add(Me.Label5)
        Me.grpChamberGas.Controls.Add(Me.Label6)
        Me.grpChamberGas.Controls.Add(Me.lblChamberGasStatus)
        Me.grpChamberGas.Controls.Add(Me.TestReporter1)
        Me.grpChamberGas.Controls.Add(Me.trEvacChamber1)
        Me.grpChamberGas.Controls.Add(Me.trVentChamber)
        Me.grpChamberGas.Controls.Add(Me.trEvacCase)
        Me.grpChamberGas.Controls.Add(Me.trGaugeAtmCal)
        Me.grpChamberGas.Controls.Add(Me.btnAbortChamberGasTests)
        Me.grpChamberGas.Controls.Add(Me.btnRunChamberGasTests)
        Me.grpChamberGas.Location = New System.Drawing.Point(338, 306)
        Me.grpChamberGas.Name = "grpChamberGas"
        Me.grpChamberGas.Size = New System.Drawing.Size(320, 447)
        Me.grpChamberGas.TabIndex = 11
        Me.grpChamberGas.TabStop = False
        Me.grpChamberGas.Text = "Chamber Gas Tests"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(2, 161)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(225, 20)
        Me.Label7.TabIndex = 16
        Me.Label7.Text = "Verify Case Valve Operation:"
        '
        'trCaseValveOperation
        '
        Me.trCaseValveOperation.Expected = "Expected"
        Me.trCaseValveOperation.IsHeader = False
        Me.trCaseValveOperation.Location = New System.Drawing.Point(1, 178)
        Me.trCaseValveOperation.Measured = "----"
        Me.trCaseValveOperation.Name = "trCaseValveOperation"
        Me.trCaseValveOperation.Size = New System.Drawing.Size(304, 15)
        Me.trCaseValveOperation.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trCaseValveOperation.TabIndex = 15
        Me.trCaseValveOperation.TestName = "Second Stage Heater (W)"
        Me.trCaseValveOperation.ToolTipText = ""
        '
        'trHighVacValve
        '
        Me.trHighVacValve.Expected = "Expected"
        Me.trHighVacValve.IsHeader = False
        Me.trHighVacValve.Location = New System.Drawing.Point(0, 305)
        Me.trHighVacValve.Measured = "----"
        Me.trHighVacValve.Name = "trHighVacValve"
        Me.trHighVacValve.Size = New System.Drawing.Size(304, 17)
        Me.trHighVacValve.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trHighVacValve.TabIndex = 14
        Me.trHighVacValve.TestName = "Second Stage Heater (W)"
        Me.trHighVacValve.ToolTipText = ""
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(1, 285)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(287, 20)
        Me.Label9.TabIndex = 13
        Me.Label9.Text = "Verify High Vaccum Valve Operation:"
        '
        'trEvacChamber2
        '
        Me.trEvacChamber2.Expected = "Expected"
        Me.trEvacChamber2.IsHeader = False
        Me.trEvacChamber2.Location = New System.Drawing.Point(0, 260)
        Me.trEvacChamber2.Measured = "----"
        Me.trEvacChamber2.Name = "trEvacChamber2"
        Me.trEvacChamber2.Size = New System.Drawing.Size(304, 17)
        Me.trEvacChamber2.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trEvacChamber2.TabIndex = 12
        Me.trEvacChamber2.TestName = "Second Stage Heater (W)"
        Me.trEvacChamber2.ToolTipText = ""
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(1, 244)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(203, 20)
        Me.Label8.TabIndex = 11
        Me.Label8.Text = "Evacuate Chamber Again:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(1, 202)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(121, 20)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Vent Chamber:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(0, 120)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(156, 20)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "Evacuate Chamber:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(0, 79)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(127, 20)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "Evacuate Case:"
        '
        'lblChamberGasStatus
        '
        Me.lblChamberGasStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblChamberGasStatus.Location = New System.Drawing.Point(4, 370)
        Me.lblChamberGasStatus.Name = "lblChamberGasStatus"
        Me.lblChamberGasStatus.Size = New System.Drawing.Size(304, 53)
        Me.lblChamberGasStatus.TabIndex = 3
        Me.lblChamberGasStatus.Text = "Press 'Start Test' to perform the chamber gas test."
        '
        'TestReporter1
        '
        Me.TestReporter1.Expected = "Expected"
        Me.TestReporter1.IsHeader = True
        Me.TestReporter1.Location = New System.Drawing.Point(6, 19)
        Me.TestReporter1.Measured = "Found"
        Me.TestReporter1.Name = "TestReporter1"
        Me.TestReporter1.Size = New System.Drawing.Size(304, 15)
        Me.TestReporter1.Success = Microsoft.VisualBasic.TriState.[True]
        Me.TestReporter1.TabIndex = 7
        Me.TestReporter1.TestName = ""
        Me.TestReporter1.ToolTipText = ""
        '
        'trEvacChamber1
        '
        Me.trEvacChamber1.Expected = "Expected"
        Me.trEvacChamber1.IsHeader = False
        Me.trEvacChamber1.Location = New System.Drawing.Point(0, 136)
        Me.trEvacChamber1.Measured = "----"
        Me.trEvacChamber1.Name = "trEvacChamber1"
        Me.trEvacChamber1.Size = New System.Drawing.Size(304, 15)
        Me.trEvacChamber1.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trEvacChamber1.TabIndex = 6
        Me.trEvacChamber1.TestName = "Second Stage Heater (W)"
        Me.trEvacChamber1.ToolTipText = ""
        '
        'trVentChamber
        '
        Me.trVentChamber.Expected = "Expected"
        Me.trVentChamber.IsHeader = False
        Me.trVentChamber.Location = New System.Drawing.Point(0, 219)
        Me.trVentChamber.Measured = "----"
        Me.trVentChamber.Name = "trVentChamber"
        Me.trVentChamber.Size = New System.Drawing.Size(304, 17)
        Me.trVentChamber.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trVentChamber.TabIndex = 5
        Me.trVentChamber.TestName = "Second Stage Heater (W)"
        Me.trVentChamber.ToolTipText = ""
        '
        'trEvacCase
        '
        Me.trEvacCase.Expected = "Expected"
        Me.trEvacCase.IsHeader = False
        Me.trEvacCase.Location = New System.Drawing.Point(0, 95)
        Me.trEvacCase.Measured = "----"
        Me.trEvacCase.Name = "trEvacCase"
        Me.trEvacCase.Size = New System.Drawing.Size(304, 15)
        Me.trEvacCase.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trEvacCase.TabIndex = 1
        Me.trEvacCase.TestName = "Second Stage Heater (W)"
        Me.trEvacCase.ToolTipText = ""
        '
        'trGaugeAtmCal
        '
        Me.trGaugeAtmCal.Expected = "Expected"
        Me.trGaugeAtmCal.IsHeader = False
        Me.trGaugeAtmCal.Location = New System.Drawing.Point(0, 52)
        Me.trGaugeAtmCal.Measured = "----"
        Me.trGaugeAtmCal.Name = "trGaugeAtmCal"
        Me.trGaugeAtmCal.Size = New System.Drawing.Size(304, 15)
        Me.trGaugeAtmCal.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trGaugeAtmCal.TabIndex = 18
        Me.trGaugeAtmCal.TestName = "Second Stage Heater (W)"
        Me.trGaugeAtmCal.ToolTipText = ""
        '
        'btnAbortChamberGasTests
        '
        Me.btnAbortChamberGasTests.Enabled = False
        Me.btnAbortChamberGasTests.Location = New System.Drawing.Point(85, 333)
        Me.btnAbortChamberGasTests.Name = "btnAbortChamberGasTests"
        Me.btnAbortChamberGasTests.Size = New System.Drawing.Size(75, 25)
        Me.btnAbortChamberGasTests.TabIndex = 1
        Me.btnAbortChamberGasTests.Text = "Abort"
        Me.btnAbortChamberGasTests.UseVisualStyleBackColor = True
        '
        'btnRunChamberGasTests
        '
        Me.btnRunChamberGasTests.Location = New System.Drawing.Point(4, 333)
        Me.btnRunChamberGasTests.Name = "btnRunChamberGasTests"
        Me.btnRunChamberGasTests.Size = New System.Drawing.Size(75, 25)
        Me.btnRunChamberGasTests.TabIndex = 0
        Me.btnRunChamberGasTests.Text = "Start Test"
        Me.btnRunChamberGasTests.UseVisualStyleBackColor = True
        '
        'grpChamberElectrical
        '
        Me.grpChamberElectrical.Controls.Add(Me.lblChamberElectricalStatus)
        Me.grpChamberElectrical.Controls.Add(Me.trHighNeckH)
        Me.grpChamberElectrical.Controls.Add(Me.TestReporter7)
        Me.grpChamberElectrical.Controls.Add(Me.trHighNeckT)
        Me.grpChamberElectrical.Controls.Add(Me.trBlockH)
        Me.grpChamberElectrical.Controls.Add(Me.trNeckH)
        Me.grpChamberElectrical.Controls.Add(Me.trNeckT)
        Me.grpChamberElectrical.Controls.Add(Me.trBlockT)
        Me.grpChamberElectrical.Controls.Add(Me.btnAbortChamberElectricalTest)
        Me.grpChamberElectrical.Controls.Add(Me.btnStartChamberElectricalTest)
        Me.grpChamberElectrical.Location = New System.Drawing.Point(12, 373)
        Me.grpChamberElectrical.Name = "grpChamberElectrical"
        Me.grpChamberElectrical.Size = New System.Drawing.Size(320, 262)
        Me.grpChamberElectrical.TabIndex = 12
        Me.grpChamberElectrical.TabStop = False
        Me.grpChamberElectrical.Text = "Chamber Electrical Tests"
        '
        'lblChamberElectricalStatus
        '
        Me.lblChamberElectricalStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblChamberElectricalStatus.Location = New System.Drawing.Point(6, 213)
        Me.lblChamberElectricalStatus.Name = "lblChamberElectricalStatus"
        Me.lblChamberElectricalStatus.Size = New System.Drawing.Size(304, 42)
        Me.lblChamberElectricalStatus.TabIndex = 3
        Me.lblChamberElectricalStatus.Text = "Press 'Start Test' to perform the chamber electrical test."
        '
        'trHighNeckH
        '
        Me.trHighNeckH.Expected = "Expected"
        Me.trHighNeckH.IsHeader = False
        Me.trHighNeckH.Location = New System.Drawing.Point(6, 146)
        Me.trHighNeckH.Measured = "----"
        Me.trHighNeckH.Name = "trHighNeckH"
        Me.trHighNeckH.Size = New System.Drawing.Size(304, 15)
        Me.trHighNeckH.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trHighNeckH.TabIndex = 8
        Me.trHighNeckH.TestName = "Second Stage Heater (W)"
        Me.trHighNeckH.ToolTipText = ""
        '
        'TestReporter7
        '
        Me.TestReporter7.Expected = "Expected"
        Me.TestReporter7.IsHeader = True
        Me.TestReporter7.Location = New System.Drawing.Point(6, 19)
        Me.TestReporter7.Measured = "Found"
        Me.TestReporter7.Name = "TestReporter7"
        Me.TestReporter7.Size = New System.Drawing.Size(304, 15)
        Me.TestReporter7.Success = Microsoft.VisualBasic.TriState.[True]
        Me.TestReporter7.TabIndex = 7
        Me.TestReporter7.TestName = ""
        Me.TestReporter7.ToolTipText = ""
        '
        'trHighNeckT
        '
        Me.trHighNeckT.Expected = "Expected"
        Me.trHighNeckT.IsHeader = False
        Me.trHighNeckT.Location = New System.Drawing.Point(6, 83)
        Me.trHighNeckT.Measured = "----"
        Me.trHighNeckT.Name = "trHighNeckT"
        Me.trHighNeckT.Size = New System.Drawing.Size(304, 15)
        Me.trHighNeckT.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trHighNeckT.TabIndex = 6
        Me.trHighNeckT.TestName = "Second Stage Heater (W)"
        Me.trHighNeckT.ToolTipText = ""
        '
        'trBlockH
        '
        Me.trBlockH.Expected = "Expected"
        Me.trBlockH.IsHeader = False
        Me.trBlockH.Location = New System.Drawing.Point(6, 104)
        Me.trBlockH.Measured = "----"
        Me.trBlockH.Name = "trBlockH"
        Me.trBlockH.Size = New System.Drawing.Size(304, 15)
        Me.trBlockH.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trBlockH.TabIndex = 5
        Me.trBlockH.TestName = "Second Stage Heater (W)"
        Me.trBlockH.ToolTipText = ""
        '
        'trNeckH
        '
        Me.trNeckH.Expected = "Expected"
        Me.trNeckH.IsHeader = False
        Me.trNeckH.Location = New System.Drawing.Point(6, 125)
        Me.trNeckH.Measured = "----"
        Me.trNeckH.Name = "trNeckH"
        Me.trNeckH.Size = New System.Drawing.Size(304, 15)
        Me.trNeckH.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trNeckH.TabIndex = 4
        Me.trNeckH.TestName = "Second Stage Heater (W)"
        Me.trNeckH.ToolTipText = ""
        '
        'trNeckT
        '
        Me.trNeckT.Expected = "Expected"
        Me.trNeckT.IsHeader = False
        Me.trNeckT.Location = New System.Drawing.Point(6, 62)
        Me.trNeckT.Measured = "----"
        Me.trNeckT.Name = "trNeckT"
        Me.trNeckT.Size = New System.Drawing.Size(304, 15)
        Me.trNeckT.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trNeckT.TabIndex = 0
        Me.trNeckT.TestName = "Second Stage Heater (W)"
        Me.trNeckT.ToolTipText = ""
        '
        'trBlockT
        '
        Me.trBlockT.Expected = "Expected"
        Me.trBlockT.IsHeader = False
        Me.trBlockT.Location = New System.Drawing.Point(6, 41)
        Me.trBlockT.Measured = "----"
        Me.trBlockT.Name = "trBlockT"
        Me.trBlockT.Size = New System.Drawing.Size(304, 15)
        Me.trBlockT.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trBlockT.TabIndex = 1
        Me.trBlockT.TestName = "Second Stage Heater (W)"
        Me.trBlockT.ToolTipText = ""
        '
        'btnAbortChamberElectricalTest
        '
        Me.btnAbortChamberElectricalTest.Enabled = False
        Me.btnAbortChamberElectricalTest.Location = New System.Drawing.Point(90, 179)
        Me.btnAbortChamberElectricalTest.Name = "btnAbortChamberElectricalTest"
        Me.btnAbortChamberElectricalTest.Size = New System.Drawing.Size(75, 23)
        Me.btnAbortChamberElectricalTest.TabIndex = 1
        Me.btnAbortChamberElectricalTest.Text = "Abort"
        Me.btnAbortChamberElectricalTest.UseVisualStyleBackColor = True
        '
        'btnStartChamberElectricalTest
        '
        Me.btnStartChamberElectricalTest.Location = New System.Drawing.Point(9, 179)
        Me.btnStartChamberElectricalTest.Name = "btnStartChamberElectricalTest"
        Me.btnStartChamberElectricalTest.Size = New System.Drawing.Size(75, 23)
        Me.btnStartChamberElectricalTest.TabIndex = 0
        Me.btnStartChamberElectricalTest.Text = "Start Test"
        Me.btnStartChamberElectricalTest.UseVisualStyleBackColor = True
        '
        'btnRunAll
        '
        Me.btnRunAll.Location = New System.Drawing.Point(585, 759)
        Me.btnRunAll.Name = "btnRunAll"
        Me.btnRunAll.Size = New System.Drawing.Size(67, 30)
        Me.btnRunAll.TabIndex = 13
        Me.btnRunAll.Text = "Run All"
        Me.btnRunAll.UseVisualStyleBackColor = True
        '
        'btnSavePdf
        '
        Me.btnSavePdf.Location = New System.Drawing.Point(585, 795)
        Me.btnSavePdf.Name = "btnSavePdf"
        Me.btnSavePdf.Size = New System.Drawing.Size(67, 30)
        Me.btnSavePdf.TabIndex = 14
        Me.btnSavePdf.Text = "Save PDF"
        Me.btnSavePdf.UseVisualStyleBackColor = True
        '
        'lblCabSN
        '
        Me.lblCabSN.AutoSize = True
        Me.lblCabSN.Location = New System.Drawing.Point(338, 759)
        Me.lblCabSN.Name = "lblCabSN"
        Me.lblCabSN.Size = New System.Drawing.Size(64, 13)
        Me.lblCabSN.TabIndex = 15
        Me.lblCabSN.Text = "Cabinet SN:"
        '
        'lblChamberSN
        '
        Me.lblChamberSN.AutoSize = True
        Me.lblChamberSN.Location = New System.Drawing.Point(338, 797)
        Me.lblChamberSN.Name = "lblChamberSN"
        Me.lblChamberSN.Size = New System.Drawing.Size(108, 13)
        Me.lblChamberSN.TabIndex = 16
        Me.lblChamberSN.Text = "Sample Chamber SN:"
        '
        'lblCryostatSN
        '
        Me.lblCryostatSN.AutoSize = True
        Me.lblCryostatSN.Location = New System.Drawing.Point(338, 778)
        Me.lblCryostatSN.Name = "lblCryostatSN"
        Me.lblCryostatSN.Size = New System.Drawing.Size(66, 13)
        Me.lblCryostatSN.TabIndex = 17
        Me.lblCryostatSN.Text = "Cryostat SN:"
        '
        'menuMain
        '
        Me.menuMain.GripMargin = New System.Windows.Forms.Padding(2, 2, 0, 2)
        Me.menuMain.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.menuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.AdvancedToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.menuMain.Location = New System.Drawing.Point(0, 0)
        Me.menuMain.Name = "menuMain"
        Me.menuMain.Size = New System.Drawing.Size(651, 33)
        Me.menuMain.TabIndex = 18
        Me.menuMain.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SavePdfToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(54, 29)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'SavePdfToolStripMenuItem
        '
        Me.SavePdfToolStripMenuItem.Name = "SavePdfToolStripMenuItem"
        Me.SavePdfToolStripMenuItem.Size = New System.Drawing.Size(188, 34)
        Me.SavePdfToolStripMenuItem.Text = "Save PDF"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(188, 34)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'AdvancedToolStripMenuItem
        '
        Me.AdvancedToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ImpedanceFlowTestToolStripMenuItem})
        Me.AdvancedToolStripMenuItem.Name = "AdvancedToolStripMenuItem"
        Me.AdvancedToolStripMenuItem.Size = New System.Drawing.Size(107, 29)
        Me.AdvancedToolStripMenuItem.Text = "Advanced"
        '
        'ImpedanceFlowTestToolStripMenuItem
        '
        Me.ImpedanceFlowTestToolStripMenuItem.Name = "ImpedanceFlowTestToolStripMenuItem"
        Me.ImpedanceFlowTestToolStripMenuItem.Size = New System.Drawing.Size(291, 34)
        Me.ImpedanceFlowTestToolStripMenuItem.Text = "Impedance Flow Test..."
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(65, 29)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(176, 34)
        Me.AboutToolStripMenuItem.Text = "About..."
        '
        'grpCompressor
        '
        Me.grpCompressor.Controls.Add(Me.CompressorTestReporter2)
        Me.grpCompressor.Controls.Add(Me.CompressorTestReporter3)
        Me.grpCompressor.Controls.Add(Me.trCompressorCharge)
        Me.grpCompressor.Controls.Add(Me.CompressorTestReporter1)
        Me.grpCompressor.Controls.Add(Me.trCompressor)
        Me.grpCompressor.Controls.Add(Me.lblCompressorStatus)
        Me.grpCompressor.Controls.Add(Me.btnStartCompressorTest)
        Me.grpCompressor.Location = New System.Drawing.Point(15, 642)
        Me.grpCompressor.Name = "grpCompressor"
        Me.grpCompressor.Size = New System.Drawing.Size(317, 147)
        Me.grpCompressor.TabIndex = 19
        Me.grpCompressor.TabStop = False
        Me.grpCompressor.Text = "Compressor Test"
        '
        'CompressorTestReporter2
        '
        Me.CompressorTestReporter2.Expected = "285 to 305"
        Me.CompressorTestReporter2.IsHeader = False
        Me.CompressorTestReporter2.Location = New System.Drawing.Point(106, 49)
        Me.CompressorTestReporter2.Measured = "----"
        Me.CompressorTestReporter2.Name = "CompressorTestReporter2"
        Me.CompressorTestReporter2.Size = New System.Drawing.Size(8, 8)
        Me.CompressorTestReporter2.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.CompressorTestReporter2.TabIndex = 17
        Me.CompressorTestReporter2.TestName = "Second Stage Heater (W)"
        Me.CompressorTestReporter2.ToolTipText = ""
        '
        'CompressorTestReporter3
        '
        Me.CompressorTestReporter3.Expected = "285 to 305"
        Me.CompressorTestReporter3.IsHeader = False
        Me.CompressorTestReporter3.Location = New System.Drawing.Point(68, 73)
        Me.CompressorTestReporter3.Measured = "----"
        Me.CompressorTestReporter3.Name = "CompressorTestReporter3"
        Me.CompressorTestReporter3.Size = New System.Drawing.Size(12, 8)
        Me.CompressorTestReporter3.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.CompressorTestReporter3.TabIndex = 16
        Me.CompressorTestReporter3.TestName = "Second Stage Heater (W)"
        Me.CompressorTestReporter3.ToolTipText = ""
        '
        'trCompressorCharge
        '
        Me.trCompressorCharge.Expected = "hello"
        Me.trCompressorCharge.IsHeader = False
        Me.trCompressorCharge.Location = New System.Drawing.Point(6, 61)
        Me.trCompressorCharge.Measured = "----"
        Me.trCompressorCharge.Name = "trCompressorCharge"
        Me.trCompressorCharge.Size = New System.Drawing.Size(304, 15)
        Me.trCompressorCharge.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trCompressorCharge.TabIndex = 15
        Me.trCompressorCharge.TestName = "Second Stage Heater (W)"
        Me.trCompressorCharge.ToolTipText = ""
        '
        'CompressorTestReporter1
        '
        Me.CompressorTestReporter1.Expected = "Expected"
        Me.CompressorTestReporter1.IsHeader = True
        Me.CompressorTestReporter1.Location = New System.Drawing.Point(6, 18)
        Me.CompressorTestReporter1.Measured = "Found"
        Me.CompressorTestReporter1.Name = "CompressorTestReporter1"
        Me.CompressorTestReporter1.Size = New System.Drawing.Size(304, 15)
        Me.CompressorTestReporter1.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.CompressorTestReporter1.TabIndex = 14
        Me.CompressorTestReporter1.TestName = ""
        Me.CompressorTestReporter1.ToolTipText = ""
        '
        'trCompressor
        '
        Me.trCompressor.Expected = "hello"
        Me.trCompressor.IsHeader = False
        Me.trCompressor.Location = New System.Drawing.Point(6, 40)
        Me.trCompressor.Measured = "----"
        Me.trCompressor.Name = "trCompressor"
        Me.trCompressor.Size = New System.Drawing.Size(304, 15)
        Me.trCompressor.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trCompressor.TabIndex = 13
        Me.trCompressor.TestName = "Second Stage Heater (W)"
        Me.trCompressor.ToolTipText = ""
        '
        'lblCompressorStatus
        '
        Me.lblCompressorStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCompressorStatus.Location = New System.Drawing.Point(3, 121)
        Me.lblCompressorStatus.Name = "lblCompressorStatus"
        Me.lblCompressorStatus.Size = New System.Drawing.Size(304, 30)
        Me.lblCompressorStatus.TabIndex = 12
        Me.lblCompressorStatus.Text = "Press 'Start Test' to perform the compressor test."
        '
        'btnStartCompressorTest
        '
        Me.btnStartCompressorTest.Location = New System.Drawing.Point(6, 93)
        Me.btnStartCompressorTest.Name = "btnStartCompressorTest"
        Me.btnStartCompressorTest.Size = New System.Drawing.Size(75, 23)
        Me.btnStartCompressorTest.TabIndex = 10
        Me.btnStartCompressorTest.Text = "Start Test"
        Me.btnStartCompressorTest.UseVisualStyleBackColor = True
        '
        'lblPdfSaved
        '
        Me.lblPdfSaved.AutoSize = True
        Me.lblPdfSaved.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!)
        Me.lblPdfSaved.Location = New System.Drawing.Point(334, 845)
        Me.lblPdfSaved.Name = "lblPdfSaved"
        Me.lblPdfSaved.Size = New System.Drawing.Size(482, 40)
        Me.lblPdfSaved.TabIndex = 20
        Me.lblPdfSaved.Text = "PDF saved to " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "c:\QDlogs\WarmSystemTest\WarmSystemTest_2020015_1352.pdf"
        '
        'lblTcmSN
        '
        Me.lblTcmSN.AutoSize = True
        Me.lblTcmSN.Location = New System.Drawing.Point(338, 815)
        Me.lblTcmSN.Name = "lblTcmSN"
        Me.lblTcmSN.Size = New System.Drawing.Size(51, 13)
        Me.lblTcmSN.TabIndex = 21
        Me.lblTcmSN.Text = "TCM SN:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(2, 29)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(128, 20)
        Me.Label3.TabIndex = 17
        Me.Label3.Text = "Gauge Atm Cal:"
        '
        'MainFrm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(651, 894)
        Me.Controls.Add(Me.lblTcmSN)
        Me.Controls.Add(Me.lblPdfSaved)
        Me.Controls.Add(Me.grpCompressor)
        Me.Controls.Add(Me.menuMain)
        Me.Controls.Add(Me.lblCryostatSN)
        Me.Controls.Add(Me.lblChamberSN)
        Me.Controls.Add(Me.lblCabSN)
        Me.Controls.Add(Me.btnSavePdf)
        Me.Controls.Add(Me.btnRunAll)
        Me.Controls.Add(Me.grpChamberElectrical)
        Me.Controls.Add(Me.grpChamberGas)
        Me.Controls.Add(Me.grpCircLoop)
        Me.Controls.Add(Me.grpElectrical)
        Me.MainMenuStrip = Me.menuMain
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(673, 950)
        Me.MinimumSize = New System.Drawing.Size(673, 950)
        Me.Name = "MainFrm"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "DynaCool Warm System Test"
        Me.grpElectrical.ResumeLayout(False)
        Me.grpCircLoop.ResumeLayout(False)
        Me.grpCircLoop.PerformLayout()
        Me.cmFlowTest.ResumeLayout(False)
        Me.grpChamberGas.ResumeLayout(False)
        Me.grpChamberGas.PerformLayout()
        Me.grpChamberElectrical.ResumeLayout(False)
        Me.menuMain.ResumeLayout(False)
        Me.menuMain.PerformLayout()
        Me.grpCompressor.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
