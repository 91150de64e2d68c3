''' <summary>
''' Runs a step-by-step wizard for taking out, servicing and putting back the circulation pump. It
''' works as a state machine: ChooseState calls the handler for the current StateIndexes value. Each
''' handler either waits for Back or Next or does its work and changes state by one, so the enum
''' order sets the procedure's order. Early states can warm the chamber and zero the field through
''' MultiVu, creating and releasing a DynaCool object around each use. Later states write valves,
''' heater power and flow through CanList, and while the pump is out they keep tank pressure between
''' LowerPressure and UpperPressure. When notSimulating is False, the MultiVu and CanList calls in
''' these handlers are skipped, so the same sequence can be rehearsed.
''' </summary>
Public Class MainForm
    Inherits WizardForm
    ''' <summary>
    ''' Stays True unless the user picks 'Do not control' in ChooseControl. It decides whether
    ''' StartWarmingOrCheckConnectionToMultiVu sends set points or only connects, and whether Next
    ''' from RemoveNuts can reach WaitForChamberWarm.
    ''' </summary>
    Private controllingTemperature As Boolean = True

    ' LocalQDInstrumentClasses.DynaCool object used to control MultiVu. We need this outside all subs because we want to keep it alive in between calls
    ' to ChooseState(). Otherwise the instrument can get hung up when LocalQDInstrumentClasses.DynaCool gets released as soon as the object falls out of scope
    ' at the end of ChooseState().
    Dim MultiVu As LocalQDInstrumentClasses.DynaCool

#Region "Constants"
    ''' <summary>
    ''' Chamber set point sent to MultiVu when controllingTemperature is True; the prompt formats it
    ''' with "0" and shows it as 320 K.
    ''' </summary>
    Const TargetTemperature As Double = 320
    ''' <summary>
    ''' UpperPressure and LowerPressure are the edges of the band that
    ''' WaitForBackOrNextAndHoldTankPressure holds. AchieveTankPressure fills only until
    ''' LowerPressure is reached.
    ''' </summary>
    Const UpperPressure As Double = 1000       ' Torr
    Const LowerPressure As Double = 950        ' Torr
    ''' <summary>
    ''' These are values for SECOND_STAGE_HEATER_POWER. HighPressurePower (1) is written when the
    ''' tank is above UpperPressure, and LowPressurePower (2) when it is below LowerPressure, so the
    ''' lower setting goes with the higher pressure.
    ''' </summary>
    Const HighPressurePower As Double = 1
    Const LowPressurePower As Double = 2
    ''' <summary>
    ''' WaitForReducedTankPressure waits until DUMP_PRESSURE is at or below this value, so a reading
    ''' of exactly 1000 already passes.
    ''' </summary>
    Const RestartTankPressure As Double = 1000  ' Pressure below which we are allowed to shut off power.
    ''' <summary>
    ''' Two-decimal format for the live pressure readout; for example, 951.3 is shown as 951.30.
    ''' </summary>
    Const TFormat As String = "0.00"
#End Region

    ' The state machine. Each sub represents an action to take in that state.
    Protected Overrides Sub ChooseState()
        ' Only the value of state picks a handler, and the order of these cases has no effect. The
        ' sequence comes from the StateIndexes order and the state changes each handler makes.
        Select Case state
            Case StateIndexes.Init : Init()
            Case StateIndexes.ChooseControl : ChooseControl()
            Case StateIndexes.StartWarming : StartWarmingOrCheckConnectionToMultiVu()
            Case StateIndexes.ItemsNeeded : ItemsNeeded()
            Case StateIndexes.VerifyPumpVoltage : VerifyPumpVoltage()
            Case StateIndexes.RemovePanels : RemovePanels()
            Case StateIndexes.RemoveNuts : RemoveNuts()
            Case StateIndexes.WaitForChamberWarm : WaitForChamberWarm()
            Case StateIndexes.ReadyToReplace : ReadyToReplace()
            Case StateIndexes.StopServices : StopServices()
            Case StateIndexes.AchieveTankPressure : AchieveTankPressure()
            Case StateIndexes.DisconnectPumpOutlet : DisconnectPumpOutlet()
            Case StateIndexes.DisconnectPumpInlet : DisconnectPumpInlet()
            Case StateIndexes.CleanFilter : CleanFilter()
            Case StateIndexes.RemovePump : RemovePump()
            Case StateIndexes.PerformMaintenance : PerformMaintenance()
            Case StateIndexes.InstallPump : InstallPump()
            Case StateIndexes.ConnectPumpPower : ConnectPumpPower()
            Case StateIndexes.ConnectPumpInlet : ConnectPumpInlet()
            Case StateIndexes.ExhaustPumpContents : ExhaustPumpContents()
            Case StateIndexes.WaitForReducedTankPressure : WaitForReducedTankPressure()
            Case StateIndexes.StartServices : StartServices()
            Case StateIndexes.CompleteMessage : CompleteMessage()
            ' Done leaves ChooseState only by throwing ExitException, never by returning normally.
            Case StateIndexes.Done : Throw New ExitException()
            ' Any value not listed, including ErrorState, stores an error message, runs
            ' ErrorState() and then throws ExitException, just as Done does.
            Case Else
                errorString = "Internal error: unsupported state."
                ErrorState()
                Throw New ExitException()
        End Select
    End Sub

    Private Sub ChooseControl()
        ' The shared radio group is reused for the control choice with 'Control' preselected;
        ' Select and Checked are both set so that focus and selection land on rb1.
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Visible = False
        rb1.Text = "Control"
        rb2.Text = "Do not control"
        rb1.Select()
        rb1.Checked = True
        gbRadio.Visible = True
        tbUpdate.Text = ""

        SetMainTextWithNext("Choose whether or not you want the wizard to warm the chamber and set the field to zero. If the system is malfunctioning, you may choose 'Do not control'. Otherwise it is recommended that you choose 'Control'." & vbCrLf & vbCrLf & _
                            "If MultiVu is not already running, start it before pressing Next.")

        MyDoEvents()
        ' Next stores the radio choice and moves to StartWarming; Back returns to Init.
        If Me.WaitForBackOrNext() = Direction.Forward Then
            If rb1.Checked = True Then controllingTemperature = True Else controllingTemperature = False
            state = StateIndexes.StartWarming
        Else
            state = StateIndexes.Init
        End If
    End Sub

    ' If we are controlling temperature, tell MultiVu to heat to the proper chamber temperature and set the field to zero. Otherwise just check
    ' that we can connect to MultiVu.
    Private Sub StartWarmingOrCheckConnectionToMultiVu()
        ' Both buttons are off because this state has no prompt and moves on by itself once the
        ' MultiVu calls finish.
        btnBack.Enabled = False
        btnNext.Enabled = False
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""
        Try
            If controllingTemperature = True Then
                tbMain.Text = "Setting the chamber to " & Format(TargetTemperature, "0") & " K and magnetic field to zero. This may take a while if MultiVu is not already running."
                AppendWait()
                MyDoEvents()
                If notSimulating = True Then
                    ' The DynaCool object is created, given both set points and released within
                    ' this one call, so MultiVu is Nothing again before the next state runs.
                    MultiVu = New LocalQDInstrumentClasses.DynaCool
                    MultiVu.SetTemperature(TargetTemperature, 20, QDInstrumentBase.TemperatureApproach.FastSettle)
                    MultiVu.SetField(0, 200, QDInstrumentBase.FieldApproach.Linear, QDInstrumentBase.FieldMode.Driven)
                    MultiVu.Release()
                    MultiVu = Nothing
                End If
            Else
                tbMain.Text = "Verifying connection to MultiVu."
                If notSimulating = True Then
                    AppendWait()
                    MyDoEvents()
                    ' Creating and at once releasing the object serves as the connection check; an
                    ' OLEException raised here is turned into the advice message below.
                    MultiVu = New LocalQDInstrumentClasses.DynaCool
                    MultiVu.Release()
                    MultiVu = Nothing
                End If
            End If
        Catch qe As LocalQDInstrumentClasses.OLEException
            Throw New StopException("Failed to connect to MultiVu. Solve this problem using one of the following methods:" & vbCrLf & vbCrLf & _
                                    "Run this program and MultiVu in normal user mode (not administrator mode)." & vbCrLf & vbCrLf & _
                                    "Set User Account Control to 'Never Notify' in the Windows Control Panel (search for UAC).")
        End Try
        ' A fixed five-second pause follows either branch, in simulation too, before state += 1
        ' moves on to ItemsNeeded.
        WaitAndDoEvents(5)
        state += 1
    End Sub

    Private Sub ItemsNeeded()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.ItemsNeeded
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("You will need the following items to complete this procedure:" & vbCrLf & _
                            "- KF-25 blank flange to seal pumping line" & vbCrLf & _
                            "- 7/16 inch wrench to remove nuts securing circulation pump" & vbCrLf & _
                            "- 11/16 wrench for VCO fitting on pump outlet")
        MyDoEvents()
        ' Back goes to ChooseControl and skips StartWarming, which has no prompt and would send the
        ' temperature and field commands again.
        WaitForBackOrNext(StateIndexes.ChooseControl)
    End Sub

    Private Sub VerifyPumpVoltage()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.PumpVoltage
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("If you are installing a new pump, make sure the voltage setting is correct on the new pump. The voltage should be set to '220'. If it is set to '110', remove the plastic cover and change the voltage selector to '220'." & vbCrLf & vbCrLf & _
                            "If you will be reinstalling the pump that is already in the cabinet, skip this step.")
        MyDoEvents()
        ' Back goes to ChooseControl and passes over both ItemsNeeded and the prompt-free
        ' StartWarming state.
        WaitForBackOrNext(StateIndexes.ChooseControl)
    End Sub

    Private Sub RemovePanels()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.Cabinet
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Remove the lower front and left panels from the pump cabinet by pulling on them near the bottom. A sharp tug will release the ball studs that secure these panels to the cabinet.")
        MyDoEvents()
        WaitForBackOrNext()
    End Sub

    Private Sub RemoveNuts()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.Nuts
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Remove the four nuts and accompanying washers securing the circulation pump to the cabinet using a 7/16 inch wrench.")
        MyDoEvents()
        If controllingTemperature = True Then
            WaitForBackOrNext()
        Else ' If we are not controlling temperature, we can skip waiting for the chamber to warm.
            ' Back here is state - 1, which is RemovePanels, because RemoveNuts directly follows
            ' it in StateIndexes. Next jumps to ReadyToReplace, so WaitForChamberWarm is never
            ' entered.
            WaitForBackOrNext(state - 1, StateIndexes.ReadyToReplace)
        End If
    End Sub

    ' If we are controlling the temperature, check that the system is warm.
    Private Sub WaitForChamberWarm()
        ' This state has no prompt of its own. In simulation, or when the first condition check
        ' already passes, it goes straight to state += 1, which is ReadyToReplace.
        If notSimulating = True Then
            Dim temperature As Double
            Dim field As QDInstrumentBase.FieldStatus
            Dim temperatureStatus As QDInstrumentBase.TemperatureStatus
            MultiVu = New LocalQDInstrumentClasses.DynaCool
            ' This first check alone decides whether any screen is shown; only when it fails is
            ' the wait screen drawn, with Back enabled and Next disabled.
            If MultiVu.WaitConditionReached(True, True, False, False) = False Then ' Don't turn off the pump if the chamber is still cold.
                btnBack.Enabled = True
                btnNext.Enabled = False
                pbMain.Visible = False
                gbRadio.Visible = False
                tbUpdate.Text = ""
                tbMain.Text = "Warming up sample chamber and discharging magnet."
                AppendWait()
                MyDoEvents()
                MultiVu.Release()
                ' The first object is released and a new one is created before polling; the loop
                ' then reuses that single object on every pass.
                MultiVu = New LocalQDInstrumentClasses.DynaCool
                ' The loop polls about once a second with no time limit, rebuilding the status
                ' text on each pass from the temperature and field status codes.
                Do Until MultiVu.WaitConditionReached(True, True, False, False) = True
                    MultiVu.GetTemperature(temperature, temperatureStatus)
                    MultiVu.GetField(temperature, field)
                    tbUpdate.Text = "Temperature status: " & MultiVu.TemperatureStatusString(temperatureStatus) & vbCrLf & _
                                    "Field status: " & MultiVu.FieldStatusString(field)
                    WaitAndDoEvents(1)
                    ' Since Next is disabled, backRequested is the only way out before the
                    ' condition is met; the flag is cleared here so the request is used only once.
                    If backRequested = True Then
                        backRequested = False
                        ' state - 1 is RemoveNuts. The Return skips both the state += 1 and the
                        ' Release after the If, which is why the object is released right here.
                        state -= 1
                        MultiVu.Release()
                        MultiVu = Nothing
                        Return  ' The return overrides the Next and points us to our preceding state.
                    End If
                Loop
            End If
            ' Reached when the first check passed and also when the loop ends, so the object that
            ' is current at that point is released on both paths.
            MultiVu.Release()
            MultiVu = Nothing
        End If
        state += 1
    End Sub

    Private Sub ReadyToReplace()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Next the wizard will stop the temperature, magnet and crysotat services, and then instruct you to remove the pump." & vbCrLf & vbCrLf & _
                            "Disregard any MultiVu errors that appear during this operation.")
        MyDoEvents()
        ' Back returns to RemoveNuts and passes over WaitForChamberWarm, which has no prompt and
        ' would only move forward again.
        WaitForBackOrNext(StateIndexes.RemoveNuts)
    End Sub

    Private Sub AchieveTankPressure()
        btnBack.Enabled = False
        btnNext.Enabled = False
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""

        tbMain.Text = "Pressurizing tank so that helium will flow out of the pumping line when the pump is removed."
        AppendWait()
        MyDoEvents()

        ' With real hardware, the circulation loop is sealed and the tank is fed through the fill
        ' valve at LowPressurePower until DUMP_PRESSURE reaches LowerPressure. The heater then
        ' drops to HighPressurePower and the fill valve closes.
        If notSimulating = True Then
            Dim canInterface As QdCan = QdCan.Instance
            Dim pressureTorr As Double

            CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = -1    ' Disable heartbeats
            canInterface.SetOperational(CRYO_NODE_ID)
            CanList.NamedItem("CIRCULATION_LOOP_STATE").CanValue = TCirculationLoopSettings.SealCircLoop
            CanList.NamedItem("CRYO_BYPASS_VALVE").CanValue = 0 ' Start with cryo compressor so we can balance pressure
            SetFlow(5000)
            CanList.NamedItem("SECOND_STAGE_TEMP_EXECUTE").CanValue = 0
            CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = LowPressurePower
            CanList.NamedItem("CRYO_FILL_VALVE").CanValue = 1

            ' We set the recirculate valve to 1 to block it because it does not have a VCO fitting.
            CanList.NamedItem("CRYO_RECIRCULATE_VALVE").CanValue = 1
            MyDoEvents()

            ' Do...Loop Until tests after the first pass, so one reading is shown even if the tank
            ' is already at 950 Torr or more. With both buttons disabled, nothing ends the loop
            ' before the target is reached.
            Do
                pressureTorr = CanList.NamedItem("DUMP_PRESSURE").CanValue
                tbUpdate.Text = "Tank pressure: " & Format(pressureTorr, TFormat) & " Torr. Target: " & Format(LowerPressure, TFormat) & " Torr."
                WaitAndDoEvents(1)
            Loop Until pressureTorr >= LowerPressure
            ' The following manual steps start from this lower heater setting and closed fill
            ' valve; WaitForBackOrNextAndHoldTankPressure adjusts from there.
            CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = HighPressurePower
            CanList.NamedItem("CRYO_FILL_VALVE").CanValue = 0
        Else
            ' In simulation this state only pauses for five seconds.
            WaitAndDoEvents(5)
        End If

        ' Moves on to DisconnectPumpOutlet.
        state += 1
    End Sub

    Private Sub DisconnectPumpOutlet()
        ' Back is off in the first prompt after pressurizing, so it cannot lead back into
        ' AchieveTankPressure, which has no prompt.
        btnBack.Enabled = False
        btnNext.Enabled = True
        pbMain.Image = My.Resources.PumpOutlet
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Disconnect the VCO fitting (circled in green in the photo) at the pump outlet. Use an 11/16 inch wrench to partially loosen the fitting. Then support the filter and flow meter assembly while loosening the fitting the rest of the way. Set the filter and flow meter assembly on the bottom of the cabinet." & vbCrLf & vbCrLf & _
                            "Do not disconnect the wires running to the solenoid valve on the filter and flow meter assembly.")
        MyDoEvents()
        ' When not simulating, the wait also regulates tank pressure; every manual step from here
        ' through ConnectPumpInlet makes the same choice.
        If notSimulating = True Then
            WaitForBackOrNextAndHoldTankPressure()
        Else
            WaitForBackOrNext()
        End If
    End Sub

    Private Sub DisconnectPumpInlet()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.PumpingLineSealed
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Disconnect the pumping line from the pump inlet at the KF-25 flange. Immediately cap the pumping line using the:" & vbCrLf & _
                            "- KF-25 blank flange" & vbCrLf & _
                            "- KF-25 O-ring from the pump inlet" & vbCrLf & _
                            "- KF clamp from the pump inlet")
        MyDoEvents()
        If notSimulating = True Then
            WaitForBackOrNextAndHoldTankPressure()
        Else
            WaitForBackOrNext()
        End If
    End Sub

    ''' <summary>
    ''' In StateIndexes, RemovePump follows DisconnectPumpInlet and comes before CleanFilter, even
    ''' though ChooseState lists CleanFilter first.
    ''' </summary>
    Private Sub RemovePump()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Disconnect the power cord from the circulation pump. Carefully lift the pump and remove it from the cabinet.")

        MyDoEvents()
        If notSimulating = True Then
            WaitForBackOrNextAndHoldTankPressure()
        Else
            WaitForBackOrNext()
        End If
    End Sub


    Private Sub CleanFilter()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("If you are replacing the tip seals in the scroll pump, you should clean out the particulate filter now. See Section 5.3 of the user manual.")
        MyDoEvents()
        If notSimulating = True Then
            WaitForBackOrNextAndHoldTankPressure()
        Else
            WaitForBackOrNext()
        End If
    End Sub

    Private Sub PerformMaintenance()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""
        ' tbMain is set directly here, as in ConnectPumpInlet and CompleteMessage; these texts
        ' carry their own Next instruction.
        tbMain.Text = "Perform pump maintenance such as replacing tip seals. You may leave the system in this state while performing the maintenance, or immediately continue to the next step if you have a replacement pump ready to install." & vbCrLf & vbCrLf & _
                      "When you are ready to reinstall the circulation pump, press Next to continue."

        MyDoEvents()
        If notSimulating = True Then
            ' The user may stay in this state for a long time, and the holding loop keeps
            ' adjusting heater power about every 100 ms throughout.
            WaitForBackOrNextAndHoldTankPressure()
        Else
            WaitForBackOrNext()
        End If
    End Sub

    Private Sub InstallPump()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.PumpOutletORing
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Verify that the O-ring is installed on the VCO fitting on the pump outlet and that the O-ring is clean." & vbCrLf & vbCrLf & _
                            "Carefully install the pump into the cabinet." & vbCrLf & vbCrLf & _
                            "Connect the filter and flow meter assembly to the pump outlet using the VCO fitting. Finger tighten the fitting, then tighten the fitting about 1/8 turn further using an 11/16 inch wrench.")
        MyDoEvents()
        If notSimulating = True Then
            WaitForBackOrNextAndHoldTankPressure()
        Else
            WaitForBackOrNext()
        End If
    End Sub

    Private Sub ConnectPumpPower()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.PumpPower
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Connect the power cord to the pump and verify that the power switch is set to the ON position. The pump will not run at this time, but the switch needs to be set to the ON position.")
        MyDoEvents()
        If notSimulating = True Then
            WaitForBackOrNextAndHoldTankPressure()
        Else
            WaitForBackOrNext()
        End If
    End Sub

    Private Sub ConnectPumpInlet()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.InletConnected
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        tbMain.Text = "Connect the pumping line to the pump inlet. Make sure that both KF flanges and the O-ring are clean." & vbCrLf & vbCrLf & _
                      "Press Next to continue as soon as you make this connection."
        MyDoEvents()
        If notSimulating = True Then
            WaitForBackOrNextAndHoldTankPressure()
        Else
            WaitForBackOrNext()
        End If
    End Sub

    Private Sub ExhaustPumpContents()
        btnBack.Enabled = False
        btnNext.Enabled = False
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""
        tbMain.Text = "Evacuating the pumping line and exhausting air from the pump."
        AppendWait()
        MyDoEvents()
        If notSimulating = True Then
            ' Pressure holding ends here: the fill valve is closed and the second-stage heater is
            ' set to 0 before the pump is switched on.
            CanList.NamedItem("CRYO_FILL_VALVE").CanValue = 0
            CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = 0.0
            CanList.NamedItem("CRYO_RECIRCULATE_VALVE").CanValue = 1    ' Keep recirculate valve blocked because it has no VCO fitting.
            CanList.NamedItem("CRYO_BYPASS_VALVE").CanValue = 0
            ' The pump starts while the loop is still sealed and flow is 5000, and it runs for 120
            ' seconds before the loop is changed.
            CanList.NamedItem("CIRC_PUMP_SWITCH").CanValue = 1
            SetFlow(5000)
            WaitAndDoEvents(120)
            ' Only after that two-minute run is the loop set to circulate and the flow reduced to
            ' 200.
            CanList.NamedItem("CIRCULATION_LOOP_STATE").CanValue = TCirculationLoopSettings.CirculateCircLoop
            SetFlow(200)
            CanList.NamedItem("LEVEL_CONTROL_EXECUTE").CanValue = 0 ' Prevent cryo compressor from running when tank pressure increases.
            CanList.NamedItem("IMPEDANCE_HEATER_POWER").CanValue = 0.04 ' 40 micro-amps to make sure tank pressure stays above atmospheric pressure.
        Else
            WaitAndDoEvents(5)
        End If
        ' Moves on to WaitForReducedTankPressure.
        state += 1
    End Sub

    ' This state allows helium to enter the tank from the pumping line without triggering a software interlock that would turn off the circ
    ' pump. The software interlock applies because the circulation loop is open to the main tank and the main tank pressure is above 10 Torr.
    Private Sub WaitForReducedTankPressure()
        If notSimulating = True Then
            ' The screen and the wait are skipped when the reading is already at or below
            ' RestartTankPressure; for example, 1000 moves straight on, while 1000.5 waits.
            If CanList.NamedItem("DUMP_PRESSURE").CanValue > RestartTankPressure Then
                btnBack.Enabled = False
                btnNext.Enabled = False
                pbMain.Visible = False
                gbRadio.Visible = False
                tbUpdate.Text = ""
                tbMain.Text = "Waiting for the tank pressure to go below " & RestartTankPressure & " Torr."
                AppendWait()
                MyDoEvents()
                ' The pressure is rechecked once a second, with no time limit and no buttons,
                ' until the reading is 1000 or less.
                Do
                    WaitAndDoEvents(1)
                Loop Until CanList.NamedItem("DUMP_PRESSURE").CanValue <= RestartTankPressure
            End If
        End If
        ' Moves on to StartServices.
        state += 1
    End Sub

    Private Sub CompleteMessage()
        ' Back is disabled, so the final message cannot lead back into the automatic states before
        ' it; Done follows in StateIndexes.
        btnBack.Enabled = False
        btnNext.Enabled = True
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""
        tbMain.Text = "Reinstall the four nuts and accompanying washers that secure the pump to the cabinet. Then reinstall the lower front and left panels on the cabinet." & vbCrLf & vbCrLf & _
                      "The pump maintenance operation is now complete." & vbCrLf & vbCrLf & _
                      "Press Next to exit."
        MyDoEvents()
        WaitForBackOrNext()
    End Sub


    ' These are the indexes of the state machine. If you add or change a state, modify this constant set to keep it consistent with ChooseState()
    Protected Enum StateIndexes
        Init
        ChooseControl
        StartWarming
        ItemsNeeded
        VerifyPumpVoltage
        RemovePanels
        RemoveNuts
        WaitForChamberWarm
        ReadyToReplace
        StopServices
        AchieveTankPressure
        DisconnectPumpOutlet
        DisconnectPumpInlet
        RemovePump
        CleanFilter
        PerformMaintenance
        InstallPump
        ConnectPumpPower
        ConnectPumpInlet
        ExhaustPumpContents
        WaitForReducedTankPressure
        StartServices
        CompleteMessage
        Done
        ErrorState
    End Enum

    Protected Overrides Sub InitializeVariables()
        ' MyBase.InitializeVariables runs first, so any of these fields that it also sets end up
        ' with the values assigned below.
        MyBase.InitializeVariables()
        Me.Icon = My.Resources.Pump
        initInstructions = "This wizard will guide you through the process of removing and reinstalling the DynaCool circulation pump. You use this procedure to remove the pump for maintenance and then reinstall it. You can also use this procedure to swap in a different pump." & vbCrLf & vbCrLf & _
                           "Use this wizard if the system is cold. If it is warm, simply shut off the power to the system and remove the pump for maintenance." & vbCrLf & vbCrLf & _
                           "Select 'Pump Maintenance' to actually remove and reinstall the pump. Select 'Simulate Pump Maintenance' in order to rehearse the operation without actually removing the pump."
        normalWindowText = "DynaCool Pump Maintenance"
        simulatingWindowText = "Simulate DynaCool Pump Maintenance"
        normalOptionText = "Pump Maintenance"
        simulatingOptionText = "Simulate Pump Maintenance"
        abortText = "Are you sure you want to abort?" & vbCr & vbCr & "You will need to start this program over again or finish" & vbCr & "the pump replacement manually using CryoMon."
    End Sub

    ''' <summary>
    ''' Polls about every 100 ms until TestBackOrNext reports a direction other than Stationary,
    ''' holding DUMP_PRESSURE in the LowerPressure to UpperPressure band meanwhile. backState and
    ''' nextState default to -1 and are passed on unchanged.
    ''' </summary>
    Private Function WaitForBackOrNextAndHoldTankPressure(Optional ByVal backState As StateIndexes = -1, Optional ByVal nextState As StateIndexes = -1) As Direction
        ' Keep heater power at a value programmed to maintain pressure
        Dim choice As Direction
        Do
            ' The fill valve is forced closed on every pass, so only the heater setting changes
            ' the pressure during the wait.
            CanList.NamedItem("CRYO_FILL_VALVE").CanValue = 0
            ' This forms a hysteresis band. At 1010 Torr the heater power is set to 1; if the
            ' pressure falls to 970 it stays at 1, and at 940 it is set to 2. Between 950 and 1000
            ' neither line writes.
            If CanList.NamedItem("DUMP_PRESSURE").CanValue > UpperPressure Then CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = HighPressurePower
            If CanList.NamedItem("DUMP_PRESSURE").CanValue < LowerPressure Then CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = LowPressurePower
            ' TestBackOrNext is checked once per pass, after the heater writes, so the pass on
            ' which the user presses still adjusts the heater first.
            choice = TestBackOrNext(backState, nextState)
            MyDoEvents()
            Threading.Thread.Sleep(100)
        Loop Until choice <> Direction.Stationary
        ' The chosen direction is returned, though each caller here calls this as a statement and
        ' discards it.
        Return choice
    End Function
End Class
