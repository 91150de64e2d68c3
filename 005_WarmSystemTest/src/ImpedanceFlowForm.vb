' Runs a timed impedance flow test on the cryostat over CAN. It pumps down the annulus, stops gas
' flow and the circulation pump, and samples dump and annulus pressure 300 s apart. It then
' computes a flow and checks it against 2.0 sccm ±25%. The Start button only sets a flag and a
' timer on MainFrm, and Abort only sets MainFrm.requestAbort. Every exception path that is caught
' calls MainFrm.SetSafeState, and Finally always restores the buttons. The form can be saved as a
' timestamped PDF.
Imports System.IO

Public Class ImpedanceFlowForm

    Const TypicalImpedanceFlowSCCM As Double = 2.0
    ''' <summary>
    ''' The pass band is 2.0 × 0.75 = 1.50 to 2.0 × 1.25 = 2.50 sccm.
    ''' </summary>
    Const ImpedanceFlowTolPct As Double = 25.0              'percent

    Const ImpedanceMeaurementWaitTimeSec As Double = 300.0

    Const AnnulusVolumeCC As Double = 520.0

    ''' <summary>
    ''' This is 180 s, shown to the user as "3" minutes.
    ''' </summary>
    Const PumpDownTimeoutSec As Double = 3 * 60
    Const PumpDownPressureTorr As Double = 10.0

    Private Sub ImpedanceFlowForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        'Set the icon for the form
        Me.Icon = My.Resources.DynaCoolLine

        trImpedanceFlow.TestName = "Flow Rate (sccm)"
        ' With the constants above, the expected text covers 1.50 to 2.50, formatted "0.00".
        trImpedanceFlow.Expected = MainFrm.ExpectedTextUsingRange(TypicalImpedanceFlowSCCM * (1.0 - (ImpedanceFlowTolPct / 100.0)), TypicalImpedanceFlowSCCM * (1.0 + (ImpedanceFlowTolPct / 100.0)), "0.00")

        Me.lblPdfSaved.Text = ""

    End Sub


    Public Sub RunImpedanceFlowTest()
        Dim FailTest As Boolean = False
        Dim StartAnnulusPressureTorr As Double
        Dim AnnulusPressureTorr As Double
        Dim StartDumpPressureTorr As Double
        Dim DumpPressureTorr As Double
        Dim FlowSCCM As Double

        Dim TheCan As QdCan = QdCan.Instance

        btnStart.Enabled = False
        btnAbort.Enabled = True
        btnClose.Enabled = False

        ' This clears any result from a previous run before new values are written.
        trImpedanceFlow.Reset()
        Me.lblPdfSaved.Text = ""

        Try

            Me.lblStatus.Text = "Setting up Cryostat Controller for test..."
            MainFrm.MyDoEvents()
            MainFrm.CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = -1   'disable the cryocooler heartbeat so it will not shutdown during the test.
            TheCan.SetOperational(MainFrm.CRYO_NODE_ID)

            Me.lblStatus.Text = "Evacuating the annulus and CFE. This may take up to " & Format(PumpDownTimeoutSec / 60, "0") & " minutes."
            MainFrm.MyDoEvents()

            MainFrm.CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = -1   'disable the cryocooler heartbeat so it will not shutdown during the test.
            MainFrm.CanList.NamedItem("CIRCULATION_LOOP_STATE").CanValue = MainFrm.TCirculationLoopSettings.CirculatCircLoop

            ' A CANException from the engage write is swallowed, so the direct setpoint is still
            ' written.
            Try
                MainFrm.CanList.NamedItem("CRYO_MFC_ENGAGE").CanValue = 0
            Catch ex As CANException
            End Try

            MainFrm.CanList.NamedItem("CRYO_MFC_DIRECT_SET").CanValue = 5000

            MainFrm.StartTimerForWaitingDuringTest(PumpDownTimeoutSec)
            ' The fixed 60 s wait starts after the timeout timer has been started.
            MainFrm.WaitAndDoEvents(60)
            Do Until MainFrm.timedOut

                MainFrm.MyDoEvents()

                ' Pressure is polled about every 100 ms, and the loop ends early once it drops
                ' below 10 torr.
                AnnulusPressureTorr = MainFrm.CanList.NamedItem("ANNULUS_PRESSURE").CanValue

                If AnnulusPressureTorr < PumpDownPressureTorr Then
                    Exit Do
                End If

                System.Threading.Thread.Sleep(100)

            Loop
            ' The timer is stopped on both exits, target reached or timed out.
            MainFrm.StopTimerForWaitingDuringTest()

            If MainFrm.timedOut Then
                Me.lblStatus.Text = "Evacuation of annulus timed out before reaching target." & _
                                        ControlChars.NewLine & "Please fix this then test again."
                Throw New TestFailedException
            End If

            'at this point the annulus is evacuated.
            Me.lblStatus.Text = "Testing impedance flow. This will take about 7 minutes."
            MainFrm.MyDoEvents()

            ' As during pump-down, a failed engage write does not stop the test.
            Try
                MainFrm.CanList.NamedItem("CRYO_MFC_ENGAGE").CanValue = 0
            Catch ex As CANException
            End Try


            MainFrm.CanList.NamedItem("CRYO_MFC_DIRECT_SET").CanValue = 0

            MainFrm.WaitAndDoEvents(60)

            MainFrm.CanList.NamedItem("CIRC_PUMP_SWITCH").CanValue = 0        'turn off the circulation pump

            'wait for the pressure to equilibrate
            MainFrm.WaitAndDoEvents(60)

            'record the pressures
            StartDumpPressureTorr = MainFrm.CanList.NamedItem("DUMP_PRESSURE").CanValue
            StartAnnulusPressureTorr = MainFrm.CanList.NamedItem("ANNULUS_PRESSURE").CanValue

            ' These samples bracket the 300 s interval that the flow is computed over.
            MainFrm.WaitAndDoEvents(ImpedanceMeaurementWaitTimeSec)

            DumpPressureTorr = MainFrm.CanList.NamedItem("DUMP_PRESSURE").CanValue
            ' In the formula below the 760 factors cancel, so flow = rise × 104 / average dump
            ' pressure. For example, annulus 1.0→1.1 torr with dump 5.2 torr gives 0.1 × 104 / 5.2
            ' = 2.00 sccm.
            AnnulusPressureTorr = MainFrm.CanList.NamedItem("ANNULUS_PRESSURE").CanValue

            'V1 = ((2%annulus end pressure) - (2%annulus start pressure))/760mmHg * annulus volume(520cc)/speed limit(5sec) * 760 mmHg/1 atm
            'Flow = V1/pumpdown time(sec) / (dumpstartpress+dumpendpress)/2(atm)

            FlowSCCM = (AnnulusPressureTorr - StartAnnulusPressureTorr) / 760.0 * AnnulusVolumeCC / 5.0 * 760.0 _
                        / ((StartDumpPressureTorr + DumpPressureTorr) / 2.0)

            'Make a report
            trImpedanceFlow.Measured = Format(FlowSCCM, "0.00")

            ' Both bounds are strict, so exactly 1.50 or 2.50 fails. A NaN from a zero dump
            ' average also fails both tests.
            If FlowSCCM < (TypicalImpedanceFlowSCCM * (1.0 + (ImpedanceFlowTolPct / 100.0))) And FlowSCCM > (TypicalImpedanceFlowSCCM * (1.0 - (ImpedanceFlowTolPct / 100.0))) Then
                trImpedanceFlow.Success = TriState.True
            Else
                trImpedanceFlow.Success = TriState.False
                Me.lblStatus.Text = "Impedance flow test failed." & _
                        ControlChars.NewLine & _
                                    "If the flow value is higher than expected, check the indium joint."
                ' Throwing sends control to the TestFailedException handler, which sets the safe
                ' state.
                Throw New TestFailedException

            End If

        Catch ex As TestFailedException
            FailTest = True
            MainFrm.SetSafeState()

        Catch ex As ApplicationExitException
            MainFrm.SetSafeState()

        Catch ex As AbortException

            Me.lblStatus.Text = "Impedance flow test aborted."
            FailTest = True
            MainFrm.SetSafeState()

        Catch ex As CANException
            ' The hardware is put in the safe state before the modal message box blocks.
            MainFrm.SetSafeState()
            MsgBox(ex.Message, vbOKOnly, "CAN Error")

            Me.lblStatus.Text = "CAN error." & _
                    ControlChars.NewLine & _
                    "Please verify that the Cryostat Controller is turned on and connected to CAN, then try again."
            FailTest = True

        Finally
            btnAbort.Enabled = False
            btnStart.Enabled = True
            btnClose.Enabled = True
            ' The success text is shown only if no handler set FailTest.
            If FailTest = False Then
                Me.lblStatus.Text = "Impedance flow test successful."
            End If
        End Try

    End Sub

    Private Sub btnStart_Click(sender As System.Object, e As System.EventArgs) Handles btnStart.Click
        ' The test is not run from this handler; MainFrm starts it through its flag and timer.
        MainFrm.startImpedanceTest = True
        MainFrm.StartTimerForStartingTest()
    End Sub

    Private Sub btnAbort_Click(sender As System.Object, e As System.EventArgs) Handles btnAbort.Click
        ' This only raises a flag; the run stops when MainFrm code acts on it.
        MainFrm.requestAbort = True
    End Sub

    Private Sub btnSavePdf_Click(sender As System.Object, e As System.EventArgs) Handles btnSavePdf.Click
        SaveImpedanceFormAsPdf()
    End Sub

    Private Sub SaveImpedanceFormAsPdf()
        Dim FileName As String

        If Not Directory.Exists(MainFrm.PDF_PATH_BASE) Then
            Directory.CreateDirectory(MainFrm.PDF_PATH_BASE)
        End If

        ' The name is appended directly to PDF_PATH_BASE, so that base must end with a separator.
        ' Saves within the same minute get the same name.
        FileName = MainFrm.PDF_PATH_BASE & "ImpedanceTest_" _
                                    & Now.ToString("yyyyMMdd-HHmm") _
                                    & ".pdf"

        Me.lblPdfSaved.Text = "PDF saved to" & ControlChars.NewLine & FileName

        Utils.SaveFormToPdf(Me, True, False, True, FileName)

    End Sub

End Class
