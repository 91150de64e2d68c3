' Runs two bench tests on the cryostat over CAN: one for the circulation loop and one for the
' chamber gas system. Both set values through CanList.NamedItem and poll pressures every 100 ms
' until a target is reached or the shared timedOut flag is set after
' StartTimerForWaitingDuringTest. Each step stores a Measured string and a TriState verdict in a
' tr* result object, and a failed step throws TestFailedException. Every failure path calls
' SetSafeState, and Finally re-enables the form and rethrows TestFailedException to the caller.
' The chamber test first runs DoGaugeAtmCal, which relies on IsNewerVersion and the two
' pressure-wait helpers.
Imports System.Threading
Imports System.ServiceProcess
Partial Public Class MainFrm
    Inherits System.Windows.Forms.Form

#Region " Variable Declarations "

#End Region

#Region " Form Methods "
    ''' <summary>
    ''' Runs the circulation loop in this order: vent if needed, evacuate, fill, then either a
    ''' main-flow check or an impedance-flow check, and finally seal the loop. Only the grpCircLoop
    ''' group and the abort button stay enabled while it runs.
    ''' </summary>
    Private Sub RunCirculationLoopTest()
        DisableAllGroupsExcept(grpCircLoop)
        btnStartCircLoopTest.Enabled = False
        btnAbortCircLoopTest.Enabled = True
        ClearResultsInGroup(grpCircLoop)
        ' errorCount is shared form state, and it is reset at the start of each test.
        errorCount = 0
        Dim canBus As QdCan = QdCan.Instance()
        Dim wasError As Boolean = False

        Try
            ' ---- SETUP ------------------------------------------------------------------------
            lblCircStatus.Text = "Setting up Cryostat Controller for test..."
            ' A heartbeat timeout of -1 is written before any other command, and 60 is written
            ' back only on the success path just before the loop is sealed.
            CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = -1
            canBus.SetOperational(CRYO_NODE_ID)

            ' ---- VENT CIRCULATION LOOP --------------------------------------------------------
            If CanList.NamedItem("DUMP_PRESSURE").CanValue < 20 Then
                ' The loop is vented for 20 s only when DUMP_PRESSURE reads below 20. Otherwise
                ' the test goes straight to evacuation.
                lblCircStatus.Text = "Venting circulation loop..."
                MyDoEvents()
                CanList.NamedItem("CIRCULATION_LOOP_STATE").CanValue = TCirculationLoopSettings.VentCircLoop
                WaitAndDoEvents(20)
            End If


            'Diable Heartbeat
            lblCircStatus.Text = "Evacuating circulation loop. This may take up to " & Format(PumpDownTimeoutSec / 60, "0") & " minutes."
            MyDoEvents()
            ' The heartbeat setting and SetOperational are sent again before the controller is
            ' switched to PumpCircLoop.
            CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = -1
            canBus.SetOperational(CRYO_NODE_ID)
            CanList.NamedItem("CIRCULATION_LOOP_STATE").CanValue = TCirculationLoopSettings.PumpCircLoop

            ' make sure isolation valve is closed and close MFC flapper to unimpeded flow while evacuating (this was to check whether it works. It does.)
            Try
                ' A CANException from this write is swallowed so that evacuation continues. The
                ' same write in the circulate branches is not wrapped, so a CAN error there goes
                ' to the outer handler.
                CanList.NamedItem("CRYO_MFC_ENGAGE").CanValue = 0
            Catch e As CANException

            End Try
            CanList.NamedItem("CRYO_MFC_DIRECT_SET").CanValue = 5000

            ' 300 s matches the "5 minutes" in the status text above.
            StartTimerForWaitingDuringTest(PumpDownTimeoutSec)
            ' These are declared outside the loops so that the last readings are still available
            ' after the loops exit.
            Dim annuluspressure As Double
            Dim tankpressure As Double
            While Not timedOut
                MyDoEvents()
                annuluspressure = CanList.NamedItem("ANNULUS_PRESSURE").CanValue
                tankpressure = CanList.NamedItem("DUMP_PRESSURE").CanValue
                ' Both pressures must be strictly below PumpDownPressureTorr at the same time. For
                ' example, with a target of 1, readings of 0.5 and 3 keep the loop waiting.
                If ((annuluspressure) < PumpDownPressureTorr) And (tankpressure < PumpDownPressureTorr) Then Exit While
                Thread.Sleep(100)
            End While
            timerForWaitingDuringTest.Stop()
            ' Thread.Sleep blocks for 2 s without calling MyDoEvents. The values recorded below
            ' are read again after this pause, so they can differ from the readings that ended the
            ' loop.
            Thread.Sleep(2000)


            annuluspressure = CanList.NamedItem("ANNULUS_PRESSURE").CanValue
            tankpressure = CanList.NamedItem("DUMP_PRESSURE").CanValue
            trAnnulusEvac.Measured = Format(annuluspressure, "0.0")
            trTankEvac.Measured = Format(tankpressure, "0.0")
            ' The verdict comes only from timedOut, not from the re-read values, and both results
            ' share that one verdict.
            If Not timedOut Then
                trAnnulusEvac.Success = TriState.True
                trTankEvac.Success = TriState.True
            ElseIf timedOut Then
                trAnnulusEvac.Success = TriState.False
                trTankEvac.Success = TriState.False
                lblCircStatus.Text = "Evacuation of circulation loop timed out before reaching target." & vbCrLf & "Please fix this then test again."
                Throw New TestFailedException
            End If

            'Fill up container
            'Fill up limiting to 1000 Torr in dump pressure
            lblCircStatus.Text = "Filling circulation loop. This may take up to " & Format(VentUpTimeoutSec / 60, "0") & " minutes."
            MyDoEvents()
            ' Filling uses the same VentCircLoop state as the initial vent, but here it is bounded
            ' by a timer.
            CanList.NamedItem("CIRCULATION_LOOP_STATE").CanValue = TCirculationLoopSettings.VentCircLoop

            ' The fill ends once DUMP_PRESSURE is strictly greater than VentUpPressureTorr, or
            ' when timedOut is set.
            StartTimerForWaitingDuringTest(VentUpTimeoutSec)
            While Not timedOut
                MyDoEvents()
                tankpressure = CanList.NamedItem("DUMP_PRESSURE").CanValue
                If (tankpressure > VentUpPressureTorr) Then Exit While
                Thread.Sleep(100)
            End While
            timerForWaitingDuringTest.Stop()
            ' The recorded value is the last reading taken inside the loop, with no re-read
            ' afterwards.
            trTankFill.Measured = Format(tankpressure, "0.0")
            If Not timedOut Then
                trTankFill.Success = TriState.True
            ElseIf timedOut Then
                trTankFill.Success = TriState.False
                lblCircStatus.Text = "Circulation loop fill operation timed out before reaching target." & vbCrLf & "Please fix this then test again."
                Throw New TestFailedException
            End If




            '' ---- CIRCULATE SIMULATED LOOP ------------------------------------------------------

            If (runMainLoopCirculationNotImpedanceFlowTest) Then
                ' runMainLoopCirculationNotImpedanceFlowTest selects which check runs, and both
                ' branches write their result to trMainFlow.
                lblCircStatus.Text = "Circulating main loop..."
                MyDoEvents()
                CanList.NamedItem("CIRCULATION_LOOP_STATE").CanValue = TCirculationLoopSettings.CirculatCircLoop

                ' turn main flow on to 1000 slm since it is the standard flow 
                CanList.NamedItem("CRYO_MFC_ENGAGE").CanValue = 0
                ' The set point is written as 1000, and the readback is divided by 1000 below
                ' before it is compared with MainFlowSetSLPM.
                CanList.NamedItem("CRYO_MFC_DIRECT_SET").CanValue = 1000

                WaitAndDoEvents(MainFlowWaitTimeSec)
                ' For example, a CRYO_FLOW_READBACK of 1000 gives a flow of 1.00.
                Dim flow As Double = CanList.NamedItem("CRYO_FLOW_READBACK").CanValue / 1000
                trMainFlow.Measured = Format(flow, "0.00")
                ' Both bounds are strict. With MainFlowSetSLPM = 1 and a tolerance of 10 %, only
                ' readings between 0.9 and 1.1, exclusive, pass.
                If flow < MainFlowSetSLPM * (1 + MainFlowTolerancePct / 100) And flow > MainFlowSetSLPM * (1 - MainFlowTolerancePct / 100) Then
                    trMainFlow.Success = TriState.True
                Else
                    trMainFlow.Success = TriState.False
                    lblCircStatus.Text = "Main loop circulation failed." & vbCrLf & "Please fix this then test again."
                    Throw New TestFailedException

                End If

            Else

                ' The impedance branch runs full flow for 60 s, sets the flow to 0, waits 60 s,
                ' switches the circulation pump off, waits 60 s more, and then takes pressure
                ' readings before and after ImpedanceMeaurementWaitTimeSec.
                lblCircStatus.Text = "Testing impedance flow. This will take about 8 minutes."
                MyDoEvents()
                CanList.NamedItem("CIRCULATION_LOOP_STATE").CanValue = TCirculationLoopSettings.CirculatCircLoop

                ' turn main flow on
                CanList.NamedItem("CRYO_MFC_ENGAGE").CanValue = 0
                CanList.NamedItem("CRYO_MFC_DIRECT_SET").CanValue = 5000


                ' This and the following fixed waits run the full time, with no pressure condition
                ' to end them early.
                WaitAndDoEvents(60)

                ' set the main flow to 0
                CanList.NamedItem("CRYO_MFC_DIRECT_SET").CanValue = 0

                WaitAndDoEvents(60)
                'turn off pump
                CanList.NamedItem("CIRC_PUMP_SWITCH").CanValue = 0
                WaitAndDoEvents(60)
                ' measure initial pressure accurately, wait, measure again
                Dim dumppretorr As Double = CanList.NamedItem("DUMP_PRESSURE").CanValue
                ' The initial readings are taken after the three 60 s waits, and the final
                ' readings after ImpedanceMeaurementWaitTimeSec.
                Dim annulusinittorr As Double = CanList.NamedItem("ANNULUS_PRESSURE").CanValue
                'Wait some time
                WaitAndDoEvents(ImpedanceMeaurementWaitTimeSec)
                Dim dumppostTorr As Double = CanList.NamedItem("DUMP_PRESSURE").CanValue
                Dim annulusfinaltorr As Double = CanList.NamedItem("ANNULUS_PRESSURE").CanValue
                '1/slm * cc * Torr
                Dim flow As Double = ((annulusfinaltorr - annulusinittorr) / 760 * AnnulusVolumeCC) / 5 * 760 / ((dumppretorr + dumppostTorr) / 2)
                ' The flow is the annulus pressure rise times AnnulusVolumeCC divided by 5 and by
                ' the mean dump pressure. For example, a rise of 10 Torr with 500 cc and a mean
                ' dump pressure of 1000 Torr gives 10 × 500 / (5 × 1000) = 1.00.
                trMainFlow.Measured = Format(flow, "0.00")

                'checks
                If flow < TypicalImpedanceFlowSCCM * (1 + ImpedanceFlowTolPct / 100) And flow > TypicalImpedanceFlowSCCM * (1 - ImpedanceFlowTolPct / 100) Then
                    ' The window is TypicalImpedanceFlowSCCM ± ImpedanceFlowTolPct %, with strict
                    ' bounds on both sides.
                    trMainFlow.Success = TriState.True
                Else
                    trMainFlow.Success = TriState.False
                    lblCircStatus.Text = "Impedance flow test failed." & vbCrLf & "Please fix this then test again."
                    Throw New TestFailedException

                End If

            End If

            'Enable Heartbeat
            CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = 60

            ' Sealing the loop is the last step, and it is reached only when every check above has
            ' passed.
            CanList.NamedItem("CIRCULATION_LOOP_STATE").CanValue = TCirculationLoopSettings.SealCircLoop


        Catch ex As TestFailedException
            ' wasError makes Finally rethrow after the controls are restored.
            wasError = True
            SetSafeState()
        Catch ex As ApplicationExitException
            ' wasError stays False on this path, so Finally does not rethrow.
            SetSafeState()
        Catch ex As AbortException
            lblCircStatus.Text = "Circulation loop test aborted."
            wasError = True
            SetSafeState()
        Catch ex As CANException
            ' Puts the hardware in its safe state and shows the CAN message box, then falls through
            ' to Finally like the other error paths.
            SetSafeState()
            ' MsgBox blocks until the user dismisses it, and only then is the status text updated.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "CAN Error")
            ' Use default error action
            lblCircStatus.Text = "CAN error." & vbCrLf & "Please verify that the Cryostat Controller is turned on and connected to CAN, then try again."
            wasError = True
        Finally
            ' Finally runs on every path, so the controls are re-enabled before any rethrow.
            EnableAllGroups()
            btnAbortCircLoopTest.Enabled = False
            btnStartCircLoopTest.Enabled = True
            If Not wasError Then
                lblCircStatus.Text = "Circulation gas test successful."
            Else
                ' The caller receives a new TestFailedException, which carries none of the details
                ' of the exception caught above.
                Throw New TestFailedException
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Waits for HIVAC_PRESSURE to drop strictly below targetTorr within timeoutSec. On timeout it
    ''' writes desc into the chamber status text, marks trGaugeAtmCal failed, clears the
    ''' calibration gate and returns False instead of throwing. Only the gauge calibration uses it.
    ''' </summary>
    Private Function WaitForPressureBelowTarget(ByVal targetTorr As Double, ByVal timeoutSec As Integer, ByVal desc As String) As Boolean
        StartTimerForWaitingDuringTest(timeoutSec)
        While Not timedOut
            MyDoEvents()
            ' The comparison is strict, so a reading exactly equal to targetTorr keeps the loop
            ' waiting.
            If CanList.NamedItem("HIVAC_PRESSURE").CanValue < targetTorr Then Exit While
            Thread.Sleep(100)
        End While
        timerForWaitingDuringTest.Stop()
        If timedOut Then
            lblChamberGasStatus.Text = "Timed out while " & desc & "." & vbCrLf & "Please fix the problem and run the test again."
            trGaugeAtmCal.Success = TriState.False
            CanList.NamedItem("HIVAC_ATM_CALC_GATE").CanValue = 0
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Mirrors WaitForPressureBelowTarget but waits for HIVAC_PRESSURE to rise strictly above
    ''' targetTorr. On timeout it takes the same steps: it sets the status text, fails
    ''' trGaugeAtmCal, clears HIVAC_ATM_CALC_GATE and returns False.
    ''' </summary>
    Private Function WaitForPressureAboveTarget(ByVal targetTorr As Double, ByVal timeoutSec As Integer, ByVal desc As String) As Boolean
        StartTimerForWaitingDuringTest(timeoutSec)
        While Not timedOut
            MyDoEvents()
            If CanList.NamedItem("HIVAC_PRESSURE").CanValue > targetTorr Then Exit While
            Thread.Sleep(100)
        End While
        timerForWaitingDuringTest.Stop()
        If timedOut Then
            lblChamberGasStatus.Text = "Timed out while " & desc & "." & vbCrLf & "Please fix the problem and run the test again."
            trGaugeAtmCal.Success = TriState.False
            ' Clearing the gate here means a timeout in the middle of calibration does not leave
            ' the gate set before the caller throws.
            CanList.NamedItem("HIVAC_ATM_CALC_GATE").CanValue = 0
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns True when actualVersion is equal to or later than minVersion, comparing them as
    ''' System.Version values.
    ''' </summary>
    Public Function IsNewerVersion(ByVal minVersion As String, ByVal actualVersion As String) As Boolean
        Try
            Dim va As System.Version = New Version(minVersion)
            Dim vb As System.Version = New Version(actualVersion)
            ' System.Version compares each component as a number. So "02.01.10" is later than
            ' "02.01.06", and "2.1" counts as earlier than "2.1.0" because its missing build
            ' number is -1.
            Return (vb >= va)
        Catch e As Exception
            ' Any parse failure returns False, including a null string, a single component or
            ' non-numeric text. As a result, an unreadable firmware version is treated as
            ' unsupported.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Calibrates the HIVAC gauge against a helium atmosphere. There are two pump-down and helium
    ''' vent cycles, then a final pump-down below 10. Firmware older than vFirstAtmCal leaves the
    ''' result at UseDefault, neither pass nor fail. A timeout throws TestFailedException, so
    ''' RunChamberGasTest ends in its safe state.
    ''' </summary>
    Private Sub DoGaugeAtmCal()
        Const vFirstAtmCal As String = "02.01.06"  ' version where atm cal was introduced
        ' The CanValue is converted to a string and then parsed by IsNewerVersion.
        Dim sVersion As String = CanList.NamedItem("HIVAC_FW_VERSION").CanValue

        ' An equal version counts as supported, so firmware that reports exactly vFirstAtmCal runs
        ' the calibration.
        If Not IsNewerVersion(vFirstAtmCal, sVersion) Then
            lblChamberGasStatus.Text = "HIVAC Gauge firmware version " & sVersion & " does not support automatic atmospheric calibration." & vbCrLf & "Consider updating the gauge firmware to version " & vFirstAtmCal & " or later."
            trGaugeAtmCal.Success = TriState.UseDefault
            Return
        End If

        ' The gate is set before any venting and cleared after the final pump-down or a timeout.
        CanList.NamedItem("HIVAC_ATM_CALC_GATE").CanValue = 1
        ' The threshold is written together with the gate, before any venting starts.
        CanList.NamedItem("HIVAC_ATM_CALC_THRESHOLD").CanValue = 10.0
        lblChamberGasStatus.Text = "Establishing He Atmosphere in chamber for gauge atmospheric cal..."
        ' Each pass pumps the chamber down and then vents it with helium, and the loop runs
        ' exactly twice.
        For i As Integer = 1 To 2
            MyDoEvents()
            CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.PumpContinuous
            ' The fixed 60 s wait runs before polling, so even a chamber that starts below the
            ' target takes at least a minute per pump-down.
            WaitAndDoEvents(60)
            If Not WaitForPressureBelowTarget(ChamberPumpTarget, ChamberPumpTimeoutSec, "evacuating chamber for gauge atmospheric calibration") Then Throw New TestFailedException
            ' The purge valve is closed before the helium vent opens, and the vent is closed
            ' before the purge valve reopens, so the two valves are never both commanded open.
            CanList.NamedItem("CRYO_FLUSH_VALVE").CanValue = 0 ' Close purge valve
            WaitAndDoEvents(2)
            CanList.NamedItem("CRYO_HE_VENT_VALVE").CanValue = 1 ' open vent line
            WaitAndDoEvents(5)
            ' A False result from either helper has already failed trGaugeAtmCal, so throwing here
            ' only ends the test.
            If Not WaitForPressureAboveTarget(ChamberVentTarget, ChamberVentTimeout, "venting chamber for gauge atmospheric calibration") Then Throw New TestFailedException
            CanList.NamedItem("CRYO_HE_VENT_VALVE").CanValue = 0  ' close chamber vent line
            WaitAndDoEvents(5)
            CanList.NamedItem("CRYO_FLUSH_VALVE").CanValue = 1       ' Open purge valve
            WaitAndDoEvents(2)
        Next

        MyDoEvents()
        CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.PumpContinuous
        WaitAndDoEvents(60)
        If Not WaitForPressureBelowTarget(ChamberPumpTarget, ChamberPumpTimeoutSec, "evacuating chamber for gauge atmospheric calibration") Then Throw New TestFailedException
        ' The recorded value is read once, after the final pump-down has reached
        ' ChamberPumpTarget.
        Dim press As Double = CanList.NamedItem("HIVAC_PRESSURE").CanValue
        trGaugeAtmCal.Measured = Format(press, "0.0")
        CanList.NamedItem("CRYO_FLUSH_VALVE").CanValue = 0 ' Close purge valve
        WaitAndDoEvents(2)
        ' The isolation valve is closed after the purge valve, followed by a 60 s settle before
        ' the gate is cleared.
        CanList.NamedItem("CRYO_ISOLATION_VALVE").CanValue = 0 ' Close isolation valve
        WaitAndDoEvents(60)

        CanList.NamedItem("HIVAC_ATM_CALC_GATE").CanValue = 0
        ' Success is set only after every pump-down and vent has reached its target.
        trGaugeAtmCal.Success = TriState.True

    End Sub


    ''' <summary>
    ''' Runs the chamber gas test in this order: gauge calibration, evacuation, case pump-down,
    ''' chamber pump-down, case valve check, helium vent, then a seal and pump-down to check the
    ''' high vacuum valve. Its error handling matches RunCirculationLoopTest.
    ''' </summary>
    Private Sub RunChamberGasTest()
        DisableAllGroupsExcept(grpChamberGas)
        btnRunChamberGasTests.Enabled = False
        btnAbortChamberGasTests.Enabled = True
        ClearResultsInGroup(grpChamberGas)
        errorCount = 0
        Dim canBus As QdCan = QdCan.Instance()
        Dim wasError As Boolean = False

        Try
            ' ---- SETUP ------------------------------------------------------------------------
            lblChamberGasStatus.Text = "Setting up Cryostat Controller for test..."
            CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = -1
            ' DoGaugeAtmCal runs right after this, and a TestFailedException it throws reaches the
            ' same Catch as the later steps.
            canBus.SetOperational(CRYO_NODE_ID)


            ' --- Calibrate gauge to atmosphere
            DoGaugeAtmCal()


            ' ---- EVACUATE CHAMBER TO REMOVE RESIDUAL HELIUM -----------------------------
            lblChamberGasStatus.Text = "Evacuating chamber to remove residual helium..."
            MyDoEvents()
            ' make sure we can get a good vacuum
            CanList.NamedItem("CRYO_AIR_VENT_VALVE").CanValue = 0
            CanList.NamedItem("CRYO_CASE_VALVE").CanValue = 0
            ' The fixed 60 s wait has no pressure check, and the chamber is then sealed for the
            ' case measurement.
            CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.PumpContinuous
            WaitAndDoEvents(60)


            'Measure case pressure--------------------------------------------------------------------------
            lblChamberGasStatus.Text = "Measuring case pressure..."
            MyDoEvents()

            'Seal chamber and turning on Case valve
            CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.Seal

            'Wait casepump time for seal to give way to case valve being open
            WaitAndDoEvents(10)
            ' The case valve opens only after the seal command and a 10 s wait, and the isolation
            ' valve opens right after it.
            CanList.NamedItem("CRYO_CASE_VALVE").CanValue = 1

            'Turning on High Vac Throttle Valve
            CanList.NamedItem("CRYO_ISOLATION_VALVE").CanValue = 1

            'Wait till Chamber pump is on
            WaitAndDoEvents(10)

            'Measure case pressure
            Dim casepressure As Double = CanList.NamedItem("HIVAC_PRESSURE").CanValue

            ' When the case is already under target it is vented with air for 30 s, and the vent is
            ' closed again for the pump-down. Without that, the evacuation loop below would exit on
            ' its first reading and the step would not be exercised.
            If casepressure < CasePumpTargetPressureTorr Then

                lblChamberGasStatus.Text = "Venting up case..."
                ' The air vent stays open for a fixed 30 s, with no pressure check.
                CanList.NamedItem("CRYO_AIR_VENT_VALVE").CanValue = 1
                WaitAndDoEvents(30)
                CanList.NamedItem("CRYO_AIR_VENT_VALVE").CanValue = 0

            End If

            'Pump down case
            lblChamberGasStatus.Text = "Evacuating case. This may take up to " & Format(CasePumpTimeoutSec / 60, "0") & " minutes."
            MyDoEvents()

            ' start pumping chamber using Chamber pump
            CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.PumpContinuous

            'Wait 20 seconds for water vapor vent off tank to close off from pump and ensure case volume will be in vacuum line
            WaitAndDoEvents(20)

            'Open case valve to evacuate case
            CanList.NamedItem("CRYO_CASE_VALVE").CanValue = 1


            ' The case valve is held open for 5 s before the timed pump-down starts.
            WaitAndDoEvents(5)

            StartTimerForWaitingDuringTest(CasePumpTimeoutSec)

            While Not timedOut
                MyDoEvents()
                casepressure = CanList.NamedItem("HIVAC_PRESSURE").CanValue
                ' The loop exits strictly below CasePumpTargetPressureTorr. The same variable is
                ' reused for every HIVAC reading in this test.
                If casepressure < CasePumpTargetPressureTorr Then Exit While
                Thread.Sleep(100)
            End While
            timerForWaitingDuringTest.Stop()
            trEvacCase.Measured = Format(casepressure, "0.0")
            If Not timedOut Then
                trEvacCase.Success = TriState.True
            ElseIf timedOut Then
                trEvacCase.Success = TriState.False
                lblChamberGasStatus.Text = "Timed out while evacuating case." & vbCrLf & "Please fix the problem and run the test again."
                Throw New TestFailedException
            End If

            lblChamberGasStatus.Text = "Evacuating chamber. This may take up to " & Format(ChamberPumpTimeoutSec / 60, "0") & " minutes."
            MyDoEvents()

            ' close case pump line and open isolation valve
            CanList.NamedItem("CRYO_CASE_VALVE").CanValue = 0
            ' The case line is closed before the high vacuum valve opens, so the chamber pump-down
            ' below does not include the case line.
            CanList.NamedItem("CRYO_HIVAC_VALVE_OPEN_CLOSE").CanValue = 1 ' open isolation valve

            ' only let cryopump pump to make sure weird chamber tank pumping won't create a leak inflation problem
            ' bellow failure can occur in the transient ( chamber at very low pressure  )
            WaitAndDoEvents(20)

            ' start pumping chamber again
            StartTimerForWaitingDuringTest(ChamberPumpTimeoutSec)

            While Not timedOut
                MyDoEvents()
                casepressure = CanList.NamedItem("HIVAC_PRESSURE").CanValue
                ' Exits on a reading strictly below ChamberPumpTarget or when timedOut is set, and
                ' the verdict below again comes from timedOut.
                If casepressure < ChamberPumpTarget Then Exit While
                Thread.Sleep(100)
            End While
            timerForWaitingDuringTest.Stop()
            trEvacChamber1.Measured = Format(casepressure, "0.0")
            If Not timedOut Then
                trEvacChamber1.Success = TriState.True
            ElseIf timedOut Then
                trEvacChamber1.Success = TriState.False
                lblChamberGasStatus.Text = "Timed out while evacuating chamber and cryopump." & vbCrLf & "Please fix the problem and run the test again."
                Throw New TestFailedException
            End If


            ' ---- TEST CASE VALVE --------------------------------------------------------------
            lblChamberGasStatus.Text = "Testing case valve..."
            MyDoEvents()
            ' The case valve is opened for 5 s, one reading is taken, and the valve is closed
            ' again before the reading is judged.
            CanList.NamedItem("CRYO_CASE_VALVE").CanValue = 1
            WaitAndDoEvents(5)
            casepressure = CanList.NamedItem("HIVAC_PRESSURE").CanValue
            CanList.NamedItem("CRYO_CASE_VALVE").CanValue = 0
            trCaseValveOperation.Measured = Format(casepressure, "0.0")
            ' This passes when the reading lies strictly within CasePumpTargetPressureTorr ±
            ' CaseValveTestPressureTolPct %. For example, a target of 1 with a 50 % tolerance
            ' gives an open range from 0.5 to 1.5.
            If casepressure < CasePumpTargetPressureTorr * (1 + CaseValveTestPressureTolPct / 100) And casepressure > CasePumpTargetPressureTorr * (1 - CaseValveTestPressureTolPct / 100) Then
                trCaseValveOperation.Success = TriState.True
            Else
                trCaseValveOperation.Success = TriState.False
                lblChamberGasStatus.Text = "Pressure indicates that case valve did not operate properly." & vbCrLf & "Please fix the problem and run the test again."
                Throw New TestFailedException
            End If

            ' ---- VENT CHAMBER, THEN EVACUATE TO TEST HIGH VACUUM VALVE ------------------------
            lblChamberGasStatus.Text = "Venting chamber..."
            MyDoEvents()
            ' As in DoGaugeAtmCal, the purge valve is closed before the helium vent opens.
            CanList.NamedItem("CRYO_FLUSH_VALVE").CanValue = 0
            WaitAndDoEvents(2)
            CanList.NamedItem("CRYO_HE_VENT_VALVE").CanValue = 1
            WaitAndDoEvents(5)
            StartTimerForWaitingDuringTest(ChamberVentTimeout)
            While Not timedOut
                MyDoEvents()
                casepressure = CanList.NamedItem("HIVAC_PRESSURE").CanValue
                ' Venting ends strictly above ChamberVentTarget, which is the same target the
                ' calibration vent uses.
                If casepressure > ChamberVentTarget Then Exit While
                Thread.Sleep(100)
            End While
            timerForWaitingDuringTest.Stop()
            trVentChamber.Measured = Format(casepressure, "0.0")
            If Not timedOut Then
                trVentChamber.Success = TriState.True
            ElseIf timedOut Then
                trVentChamber.Success = TriState.False
                lblChamberGasStatus.Text = "Timed out while venting chamber and cryopump." & vbCrLf & "Please fix the problem and run the test again."
                Throw New TestFailedException
            End If

            ' The condition is a constant True, so this block always runs.
            If True Then
                lblChamberGasStatus.Text = "Sealing chamber and closing high vacuum valve..."
                MyDoEvents()
                ' Sealing comes before the high vacuum valve is commanded closed, with a 20 s wait
                ' after each command.
                CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.Seal
                WaitAndDoEvents(20)
                CanList.NamedItem("CRYO_HIVAC_VALVE_OPEN_CLOSE").CanValue = 0
                WaitAndDoEvents(20)
                CanList.NamedItem("CRYO_HIVAC_VALVE_OPEN_CLOSE").CanValue = 0
                WaitAndDoEvents(20)

                lblChamberGasStatus.Text = "Evacuating chamber to test for high vacuum valve operation. This may take up to " & Format(ChamberPumpTimeoutSec / 60, "0") & " minutes."
                MyDoEvents()
                CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.PumpContinuous
                WaitAndDoEvents(10)

                StartTimerForWaitingDuringTest(ChamberPumpTimeoutSec)

                While Not timedOut
                    MyDoEvents()
                    casepressure = CanList.NamedItem("HIVAC_PRESSURE").CanValue
                    If casepressure < ChamberPumpTarget Then Exit While
                    Thread.Sleep(100)
                End While
                timerForWaitingDuringTest.Stop()
                trEvacChamber2.Measured = Format(casepressure, "0.0")
                ' Unlike the earlier steps, the verdict here is judged from the last reading
                ' rather than from timedOut. A timeout whose final reading is already below target
                ' therefore still passes.
                If casepressure < ChamberPumpTarget Then
                    trEvacChamber2.Success = TriState.True
                Else
                    trEvacChamber2.Success = TriState.False
                    lblChamberGasStatus.Text = "Timed out while evacuating chamber." & vbCrLf & "Please fix the problem and run the test again."
                    Throw New TestFailedException
                End If

                ' ---- TEST HIGH VACUUM VALVE -------------------------------------------------------
                lblChamberGasStatus.Text = "Testing high vacuum valve..."
                ' With the chamber sealed after its pump-down, the high vacuum valve is opened and
                ' given 30 s before a single reading is taken.
                CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.Seal
                WaitAndDoEvents(10)
                CanList.NamedItem("CRYO_HIVAC_VALVE_OPEN_CLOSE").CanValue = 1
                WaitAndDoEvents(30)

                casepressure = CanList.NamedItem("HIVAC_PRESSURE").CanValue
                ' The reading must lie strictly within
                ' TypicalChamberPressureAfterFillingFromCryopumpTorr ±
                ' ChamberPressureAfterFillingFromCryopumpTolPct %.
                trHighVacValve.Measured = Format(casepressure, "0.0")

                If casepressure < TypicalChamberPressureAfterFillingFromCryopumpTorr * (1 + ChamberPressureAfterFillingFromCryopumpTolPct / 100) And casepressure > TypicalChamberPressureAfterFillingFromCryopumpTorr * (1 - ChamberPressureAfterFillingFromCryopumpTolPct / 100) Then
                    trHighVacValve.Success = TriState.True
                Else
                    trHighVacValve.Success = TriState.False
                    lblChamberGasStatus.Text = "Pressure indicates that high vacuum valve did not operate properly." & vbCrLf & "Please fix the problem and run the test again."
                    Throw New TestFailedException
                End If


                ' close high vac valve after done
                CanList.NamedItem("CRYO_HIVAC_VALVE_OPEN_CLOSE").CanValue = 0
            End If

            'Enable Heartbeat
            CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = 60


        Catch ex As TestFailedException
            ' As in the circulation test, wasError makes Finally rethrow TestFailedException.
            wasError = True
            SetSafeState()
        Catch ex As ApplicationExitException
            ' wasError stays False on this path, so Finally shows the success text and does not
            ' rethrow.
            SetSafeState()
        Catch ex As AbortException
            lblChamberGasStatus.Text = "Chamber gas test aborted."
            wasError = True
            SetSafeState()
        Catch ex As CANException
            SetSafeState()
            ' MsgBox blocks until it is dismissed, and only then is the CAN status text set.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "CAN Error")
            ' Use default error action
            lblChamberGasStatus.Text = "CAN error." & vbCrLf & "Please verify that the Cryostat Controller and High Vaccum Gauge are turned on and connected to CAN, then try again."
            wasError = True
        Finally
            ' Finally runs on every path, so the controls are re-enabled before any rethrow.
            EnableAllGroups()
            btnAbortChamberGasTests.Enabled = False
            btnRunChamberGasTests.Enabled = True
            If Not wasError Then
                lblChamberGasStatus.Text = "Chamber gas test successful."
            Else
                ' The caller receives a fresh TestFailedException, whatever the exception caught
                ' above was.
                Throw New TestFailedException
            End If
        End Try
    End Sub

#End Region


End Class
