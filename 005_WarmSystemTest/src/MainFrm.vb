' Holds the form-level state and tunable limits for a warm system check of a cryostat over CAN,
' and prepares every test reporter before any test runs. The constants fall into three groups:
' node ids, numeric setpoints and tolerances, and multi-line troubleshooting tips. When the form
' loads, it sets the CAN retry count, reads the CAN variable list, and then gives each reporter a
' name, an expected-value text built from those constants, and usually a tip. The Boolean fields
' are shared flags that the GUI and test threads use to request, abort or flag work.
Imports System.Threading
Imports System.ServiceProcess
Imports System.Drawing.Printing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class MainFrm
    Inherits System.Windows.Forms.Form

    'Class variable to store most recently read values for all CAN variables
    Public CanList As New CanVarList

    Public Const CRYO_NODE_ID = 5 'CAN node Id for cryostat
    Public Const TCM_NODE_ID = 3
    ''' <summary>
    ''' Hex literal &amp;HD is node 13.
    ''' </summary>
    Public Const HIVACGAUGE_NODE_ID = &HD

    'Flags to coordinate threads
    Private requestExit As Boolean = False
    Public requestAbort As Boolean = False 'only GUI sets this true
    ''' <summary>
    ''' Every start flag begins False, and nothing in Load sets one, so no test is requested when
    ''' the form first opens.
    ''' </summary>
    Private startElectricalTest As Boolean = False
    Private startCirculationTest As Boolean = False
    Private startChamberGasTest As Boolean = False
    Private startChamberElectricalTest As Boolean = False
    Private startCompressorTest As Boolean = False
    Private startAllTests As Boolean = False
    Public startImpedanceTest As Boolean = False
    ''' <summary>
    ''' Public, like requestAbort and startImpedanceTest, so code outside this class can read or set
    ''' it.
    ''' </summary>
    Public timedOut As Boolean = False
    ''' <summary>
    ''' Starts at zero for each new form instance.
    ''' </summary>
    Private errorCount As Integer = 0

    'Control program flow of circulation loop test
    'Class level because can turn on or off from GUI
    Private runMainLoopCirculationNotImpedanceFlowTest As Boolean = True

    'Tunable variables for tests
    Private Const HeaterSetpointWatts As Double = 2
    ''' <summary>
    ''' 0.02 W, which is 20 mW; Load multiplies its band by 1000 so the pot and impedance heaters
    ''' report in milliwatts.
    ''' </summary>
    Private Const LowHeaterSetpointWatts As Double = 2 / 100
    ''' <summary>
    ''' A percentage that is divided by 100 in Load, so 20 gives a band of 2 × 0.8 = 1.6 W to 2 ×
    ''' 1.2 = 2.4 W.
    ''' </summary>
    Private Const HeaterTolerancePct As Double = 20
    Private Const HeaterStabilizationWaitSec As Double = 2
    ''' <summary>
    ''' With the 10% tolerance the expected band is 6 × 0.9 = 5.4 pF to 6 × 1.1 = 6.6 pF.
    ''' </summary>
    Private Const LevelSensorTypicalCapacitancepF As Double = 6
    Private Const LevelSensorTolerancePct As Double = 10
    ''' <summary>
    ''' Used only as an upper bound in Load, shown as "&lt; 10.0" for the annulus, tank, gauge
    ''' calibration and both chamber evacuations.
    ''' </summary>
    Private Const PumpDownPressureTorr As Double = 10
    ''' <summary>
    ''' Timeouts are in seconds, written as minutes × 60, so this is 300 s and the vent-up timeout
    ''' is 180 s.
    ''' </summary>
    Private Const PumpDownTimeoutSec As Double = 5 * 60
    Private Const VentUpTimeoutSec As Double = 3 * 60
    Private Const NoFlowMaxMainFlowSLPM As Double = 0.05
    Private Const MainFlowSetSLPM As Double = 1
    Private Const MainFlowTolerancePct As Double = 10
    ''' <summary>
    ''' 1.5 × 60 gives 90 s.
    ''' </summary>
    Private Const MainFlowWaitTimeSec As Double = 1.5 * 60
    Private Const CasePumpTimeoutSec As Double = 10 * 60
    Private Const CaseValveTestPressureTolPct As Double = 20
    Private Const ChamberPumpTimeoutSec As Double = 2 * 60
    Private Const ChamberPumpTarget As Double = 10
    Private Const ChamberVentTarget As Double = 760
    Private Const ChamberVentTimeout As Double = 60
    Private Const TypicalChamberPressureAfterFillingFromCryopumpTorr As Double = 150
    ''' <summary>
    ''' One third of the 150 Torr typical value, so the expected band is exactly 100 to 200 Torr.
    ''' </summary>
    Private Const ChamberPressureAfterFillingFromCryopumpTolPct As Double = 33.33333333333333
    Private Const TypicalImpedanceFlowSCCM As Double = 1.75
    ''' <summary>
    ''' Written as 40 / 1.75 so that the percent tolerance on 1.75 SCCM is exactly ±0.4 SCCM (1.75 ×
    ''' 40/1.75 / 100), which gives 1.35 to 2.15 SCCM.
    ''' </summary>
    Private Const ImpedanceFlowTolPct As Double = 40 / 1.75
    Private Const AnnulusVolumeCC As Double = 520
    Private Const ImpedanceMeaurementWaitTimeSec As Double = 5 * 60

    ''' <summary>
    ''' The tip constants join lines with vbCrLf so each suggested fix appears on its own line in a
    ''' reporter tooltip.
    ''' </summary>
    Private Const CryostatThermTip As String = _
        "Simple fixes: " + vbCrLf + _
        "Restart Cryostat Controller" + vbCrLf + _
        "Check cable connected to JQQ-2 (Cryostat Controller) and JQP-7 (cryostat top plate)" + vbCrLf + _
        "Check CAN connections and restart USB-CAN Controller"
    Private Const LevelTip As String = _
        "Simple fixes: " + vbCrLf + _
        "Verify CAN is connected to Utility Module on JQP-2" + vbCrLf + _
        "Restart USB-CAN Controller"
    Private Const ChamberTip As String = _
        "Simple fixes: " + vbCrLf + _
        "Check cable connected to JG-1 (TCM) and sample chamber" + vbCrLf + _
        "Check CAN connections and restart USB-CAN Controller"
    Private Const EvacCircTip As String = _
        "Simple fixes: " + vbCrLf + _
        "Check hose connected to 'ANNULUS' on cabinet and large VCO on cryostat top plate manifold" + vbCrLf + _
        "Check hose connected to 'RETURN' on cabinet and tank 2 in cryostat enclosure" + vbCrLf + _
        "Check power cord, power switch, and fuse on circulation pump" + vbCrLf + _
        "Check fuse F3 on cryostat controller board" + vbCrLf + _
        "Check CAN connections and restart USB-CAN Controller"
    Private Const FillCircTip As String = _
        "Simple fixes: " + vbCrLf + _
        "Check helium supply hose connected to 'SUPPLY' on cabinet" + vbCrLf + _
        "Check for valve open on helium bottle, regulator set to 15-20 psi, and regulator needle valve open" + vbCrLf + _
        "Check CAN connections and restart USB-CAN Controller"
    Private Const EvacCaseChamberTip As String = _
        "Simple fixes: " + vbCrLf + _
        "Check hose connected to 'CHAMBER/CASE' on cabinet" + vbCrLf + _
        "Check hose labeled 'Top Plate Manifold Utility Line' connected to small VCO on cryostat top plate manifold" + vbCrLf + _
        "Check high vacuum gauge connected to JQP-6 on Utility Module" + vbCrLf + _
        "Check cable connected to JQQ-6 on Cryostat Controller" + vbCrLf + _
        "Check cable connected to solenoid valves on cryostat top plate" + vbCrLf + _
        "Check power cord, power switch, and fuse on chamber pump" + vbCrLf + _
        "Check fuse F4 on cryostat controller board" + vbCrLf + _
        "Check CAN connections and restart USB-CAN Controller"
    Private Const GaugeAtmCalTip As String = _
        "Simple fixes: " + vbCrLf + _
        "Check high vacuum gauge Firmware at 02.01.06 or greater" + vbCrLf + _
        "Check hig vacuum gauge cable connected" + vbCrLf + _
        "Check CAN connections and restart USB-CAN Controller"
    Private Const HighVacValveTestTip As String = _
        "Simple fixes: " + vbCrLf + _
        "Check high vacuum valve connected to pigtail from mass flow controller connector" + vbCrLf + _
        "Check CAN connections and restart USB-CAN Controller"
    Private Const CompressorTip As String = _
        "Simple fixes: " + vbCrLf + _
        "Check compressor serial cable connected to JQQ-5 and compressor." + vbCrLf + _
        "Check compressor power."
    ''' <summary>
    ''' Unlike the other tips, this one holds no fixes; it explains what a low or high charge means,
    ''' and it goes on the charge reporter, whose expected text is "N/A".
    ''' </summary>
    Private Const CompressorHPTip As String = _
        "System may operate with low compressor charge, but with slower cooling." + vbCrLf + _
        "High compressor charge will result in increased cooling water requirements."

    ''' <summary>
    ''' Designer container for components that need disposal alongside the form.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AdvancedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImpedanceFlowTestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SavePdfToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents grpCompressor As System.Windows.Forms.GroupBox
    Friend WithEvents lblCompressorStatus As System.Windows.Forms.Label
    Friend WithEvents btnStartCompressorTest As System.Windows.Forms.Button
    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these reporter controls; the two named tr... fields
    ''' are the ones that Load configures.
    ''' </summary>
    Friend WithEvents trCompressor As Warm_System_Test.CompressorTestReporter
    Friend WithEvents CompressorTestReporter1 As Warm_System_Test.CompressorTestReporter
    Friend WithEvents lblPdfSaved As System.Windows.Forms.Label
    Friend WithEvents lblTcmSN As System.Windows.Forms.Label
    Friend WithEvents CompressorTestReporter3 As Warm_System_Test.CompressorTestReporter
    Friend WithEvents trCompressorCharge As Warm_System_Test.CompressorTestReporter
    Friend WithEvents CompressorTestReporter2 As Warm_System_Test.CompressorTestReporter
    Friend WithEvents Label3 As System.Windows.Forms.Label

    ''' <summary>
    ''' InitializeComponent must run first because it creates the controls that the Load handler
    ''' then configures.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Order matters here: the retry count is set before LoadCanVarList reads over CAN, and the
    ''' reporters are filled only after the controls exist.
    ''' </summary>
    Private Sub MainFrm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Icon = My.Resources.DynaCoolLine
        ' Sets the attempts count on the shared QdCan instance before any CAN read in this
        ' handler.
        QdCan.Instance.attempts = 3
        'Call subroutine to read CAN variables and fill CanVariables class array
        LoadCanVarList()

        'Set up expected outcome in testReporters
        'Thermometry
        trT1.TestName = "First Stage T (K)"
        ' Temperature limits come from MinTemperature and MaxTemperature; the "0" format shows
        ' whole kelvin.
        trT1.Expected = ExpectedTextUsingRange(MinTemperature, MaxTemperature, "0")
        trT1.ToolTipText = CryostatThermTip

        trT2.TestName = "Second Stage T (K)"
        trT2.Expected = ExpectedTextUsingRange(MinTemperature, MaxTemperature, "0")
        trT2.ToolTipText = CryostatThermTip

        trMagnetT.TestName = "Magnet T (K)"
        trMagnetT.Expected = ExpectedTextUsingRange(MinTemperature, MaxTemperature, "0")
        trMagnetT.ToolTipText = CryostatThermTip

        'Heaters
        trHtr1.TestName = "First Stage Heater (W)"
        ' With a 2 W setpoint and 20% tolerance the range is computed as 1.6 to 2.4 and formatted
        ' to one decimal place.
        trHtr1.Expected = ExpectedTextUsingRange(HeaterSetpointWatts * (1 - HeaterTolerancePct / 100), HeaterSetpointWatts * (1 + HeaterTolerancePct / 100), "0.0")
        trHtr1.ToolTipText = CryostatThermTip

        trHtr2.TestName = "Second Stage Heater (W)"
        trHtr2.Expected = ExpectedTextUsingRange(HeaterSetpointWatts * (1 - HeaterTolerancePct / 100), HeaterSetpointWatts * (1 + HeaterTolerancePct / 100), "0.0")
        trHtr2.ToolTipText = CryostatThermTip

        trRegenHeat.TestName = "Regeneration Heater (W)"
        trRegenHeat.Expected = ExpectedTextUsingRange(HeaterSetpointWatts * (1 - HeaterTolerancePct / 100), HeaterSetpointWatts * (1 + HeaterTolerancePct / 100), "0.0")
        trRegenHeat.ToolTipText = CryostatThermTip

        trPotHtr.TestName = "Pot Heater (mW)"
        ' 0.02 W × 0.8 × 1000 = 16 and 0.02 W × 1.2 × 1000 = 24, so the expected text spans 16 to
        ' 24 mW.
        trPotHtr.Expected = ExpectedTextUsingRange(LowHeaterSetpointWatts * (1 - HeaterTolerancePct / 100) * 1000, LowHeaterSetpointWatts * (1 + HeaterTolerancePct / 100) * 1000, "0")
        trPotHtr.ToolTipText = CryostatThermTip

        trImpedanceHtr.TestName = "Impedance Heater (mW)"
        trImpedanceHtr.Expected = ExpectedTextUsingRange(LowHeaterSetpointWatts * (1 - HeaterTolerancePct / 100) * 1000, LowHeaterSetpointWatts * (1 + HeaterTolerancePct / 100) * 1000, "0")
        trImpedanceHtr.ToolTipText = CryostatThermTip

        'Level sensor
        trLevelSensor.TestName = "Level Sensor (pF)"
        ' Gives 5.4 to 6.6 pF, formatted to one decimal place.
        trLevelSensor.Expected = ExpectedTextUsingRange(LevelSensorTypicalCapacitancepF * (1 - LevelSensorTolerancePct / 100), LevelSensorTypicalCapacitancepF * (1 + LevelSensorTolerancePct / 100), "0.0")
        trLevelSensor.ToolTipText = LevelTip

        'Circulation loop test
        trAnnulusEvac.TestName = "Annulus Pressure (Torr)"
        ' Only an upper limit applies, so the text is built directly as "< 10.0" rather than
        ' through ExpectedTextUsingRange.
        trAnnulusEvac.Expected = "< " & Format(PumpDownPressureTorr, "0.0")
        trAnnulusEvac.ToolTipText = EvacCircTip

        trTankEvac.TestName = "Tank Pressure (Torr)"
        trTankEvac.Expected = "< " & Format(PumpDownPressureTorr, "0.0")
        trTankEvac.ToolTipText = EvacCircTip

        trTankFill.TestName = "Tank Pressure (Torr)"
        ' The text becomes "> 1000.0".
        trTankFill.Expected = "> " & Format(VentUpPressureTorr, "0.0")
        trTankFill.ToolTipText = FillCircTip

        ' The main-flow expectation is set by SetMainFlowText rather than inline here.
        SetMainFlowText()

        'Chamber and Case evacuation
        trEvacCase.TestName = "Pressure (Torr)"
        ' The case evacuation is judged against CasePumpTargetPressureTorr, not the 10 Torr
        ' pump-down limit used by the other evacuations.
        trEvacCase.Expected = "< " & Format(CasePumpTargetPressureTorr, "0.0")
        trEvacCase.ToolTipText = EvacCaseChamberTip

        trGaugeAtmCal.TestName = "Pressure (Torr)"
        trGaugeAtmCal.Expected = "< " & Format(PumpDownPressureTorr, "0.0")
        trGaugeAtmCal.ToolTipText = GaugeAtmCalTip

        trCaseValveOperation.TestName = "Pressure (Torr)"
        ' A ±20% band around the same case target: for a target of 10 Torr it would read 8.0 to
        ' 12.0.
        trCaseValveOperation.Expected = ExpectedTextUsingRange(CasePumpTargetPressureTorr * (1 - CaseValveTestPressureTolPct / 100), CasePumpTargetPressureTorr * (1 + CaseValveTestPressureTolPct / 100), "0.0")
        trCaseValveOperation.ToolTipText = EvacCaseChamberTip

        trEvacChamber1.TestName = "Pressure (Torr)"
        trEvacChamber1.Expected = "< " & Format(PumpDownPressureTorr, "0.0")
        trEvacChamber1.ToolTipText = EvacCaseChamberTip

        trVentChamber.TestName = "Pressure (Torr)"
        ' With ChamberVentTarget at 760, the text reads "> 760.0".
        trVentChamber.Expected = "> " + Format(ChamberVentTarget, "0.0")

        trEvacChamber2.TestName = "Pressure (Torr)"
        trEvacChamber2.Expected = "< " & Format(PumpDownPressureTorr, "0.0")
        trEvacChamber2.ToolTipText = EvacCaseChamberTip

        trHighVacValve.TestName = "Pressure (Torr)"
        ' 150 × (1 − 1/3) = 100 and 150 × (1 + 1/3) = 200, formatted with "0" as whole Torr.
        trHighVacValve.Expected = ExpectedTextUsingRange(TypicalChamberPressureAfterFillingFromCryopumpTorr * (1 - ChamberPressureAfterFillingFromCryopumpTolPct / 100), TypicalChamberPressureAfterFillingFromCryopumpTorr * (1 + ChamberPressureAfterFillingFromCryopumpTolPct / 100), "0")
        trHighVacValve.ToolTipText = HighVacValveTestTip

        'Sample chamber electrical tests
        trBlockT.TestName = "Block T (K)"
        ' The chamber reporters get no tooltip individually; the loop further down assigns it.
        trBlockT.Expected = ExpectedTextUsingRange(MinTemperature, MaxTemperature, "0")

        trNeckT.TestName = "Neck T (K)"
        trNeckT.Expected = ExpectedTextUsingRange(MinTemperature, MaxTemperature, "0")

        trHighNeckT.TestName = "High Neck T (K)"
        trHighNeckT.Expected = ExpectedTextUsingRange(MinTemperature, MaxTemperature, "0")

        trBlockH.TestName = "Block Heater (W)"
        ' The chamber heaters use the same 1.6 to 2.4 W band as the cryostat stage heaters.
        trBlockH.Expected = ExpectedTextUsingRange(HeaterSetpointWatts * (1 - HeaterTolerancePct / 100), HeaterSetpointWatts * (1 + HeaterTolerancePct / 100), "0.0")

        trNeckH.TestName = "Neck Heater (W)"
        trNeckH.Expected = ExpectedTextUsingRange(HeaterSetpointWatts * (1 - HeaterTolerancePct / 100), HeaterSetpointWatts * (1 + HeaterTolerancePct / 100), "0.0")

        trHighNeckH.TestName = "High Neck Heater (W)"
        trHighNeckH.Expected = ExpectedTextUsingRange(HeaterSetpointWatts * (1 - HeaterTolerancePct / 100), HeaterSetpointWatts * (1 + HeaterTolerancePct / 100), "0.0")

        ' Controls lists only the group's direct children, so the chamber tip reaches only
        ' reporters placed directly in grpChamberElectrical.
        For Each c As Control In grpChamberElectrical.Controls
            If TypeOf c Is TestReporter Then
                CType(c, TestReporter).ToolTipText = ChamberTip
            End If
        Next

        trCompressor.TestName = "Compressor Comm"
        ' The expected text is the display string of the OffNoError status, so the comm check
        ' expects the compressor to report off with no error.
        trCompressor.Expected = CompressorStatusString(TCompressorStatus.OffNoError)
        trCompressor.ToolTipText = CompressorTip

        trCompressorCharge.TestName = "Charge Pressure (psi)"
        trCompressorCharge.ToolTipText = CompressorHPTip
        ' The charge pressure has no numeric band here, so the expected column shows "N/A".
        trCompressorCharge.Expected = "N/A"

    End Sub


End Class
