''' <summary>
''' Drives a step-by-step wizard for swapping the sample chamber, built on WizardForm. ChooseState
''' runs the handler for the current state; each handler sets up the buttons, picture and text, does
''' any hardware work, then either changes state itself or waits for Back or Next. The hardware is
''' reached two ways: an instrument object, created and released within a step, for temperature and
''' field, and named CAN items in CanList for valves, heaters, pressures and thermometers. Every
''' hardware action is guarded by notSimulating, so a rehearsal only pauses and uses fixed readings.
''' The early controllingTemperature choice decides which warm-up waits run and which thermometer
''' ranges count as passing at the end.
''' </summary>
Public Class MainForm
    Inherits WizardForm
    ''' <summary>
    ''' Set by ChooseControl. When False, ChamberOnModuleBay skips both warm-up waits, and
    ''' VerifyChamberTemperatures uses the wide no-control range instead of the warm-annulus ranges.
    ''' </summary>
    Dim controllingTemperature As Boolean = True
    ''' <summary>
    ''' Instrument connection for temperature, field and status. Each step that uses it creates a
    ''' new one and, on its normal exits, calls Release and sets it to Nothing, so no connection is
    ''' held between steps.
    ''' </summary>
    Dim MultiVu As LocalQDInstrumentClasses.DynaCool
    ''' <summary>
    ''' Back target for both warm-up waits and for ReadyToReplace. Nothing in this class reassigns
    ''' it, so Back from those steps lands on ChamberOnModuleBay rather than re-entering a wait
    ''' loop.
    ''' </summary>
    Dim stateToGoBackToAfterWaitingForWarmChamber As StateIndexes = StateIndexes.ChamberOnModuleBay

    ''' <summary>
    ''' Chamber setpoint in K, sent in the StartWarming step when the wizard controls temperature.
    ''' </summary>
    Const TargetTemperature As Double = 320
    ''' <summary>
    ''' NeckIsWarm requires the neck to be strictly above this value and the upper neck strictly
    ''' above the next one, both at the same time.
    ''' </summary>
    Const TargetNeckTemperature As Double = 315
    Const TargetUpperNeckTemperature As Double = 295
    ''' <summary>
    ''' Bench-test window for the new chamber: 300 ± 10 gives 290–310 K for all three thermometers.
    ''' </summary>
    Const expectedRoomT = 300.0
    Const expectedRoomTErr = 10.0
    ''' <summary>
    ''' Windows used after replacement when controlling: block and neck are 260 ± 50, giving 210–310
    ''' K; the upper neck is 280 ± 30, giving 250–310 K.
    ''' </summary>
    Const expectedBlockTForWarmAnnulus = 260.0
    Const expectedBlockTErrorForWarmAnnulus = 50.0
    Const expectedNeckTForWarmAnnulus = 260.0
    Const expectedNeckTErrorForWarmAnnulus = 50.0
    Const expectedUpperNeckTForWarmAnnulus = 280.0
    Const expectedUpperNeckTErrorForWarmAnnulus = 30.0
    ''' <summary>
    ''' Window used when not controlling: 150 − 160 = −10 is raised to the 1.5 K floor in
    ''' TestTemperatureInRangeAndReportResults, so the range is 1.5–310 K.
    ''' </summary>
    Const expectedTForNoControl = 150.0
    Const expectedTErrorForNoControl = 160.0
    ''' <summary>
    ''' Dump-pressure band in Torr. AchieveTankPressure fills up to 950, the hold loop acts only
    ''' outside 950–1000, and ResetTCMAndWaitForReducedTankPressure waits until the pressure is at
    ''' most 1000.
    ''' </summary>
    Const UpperPressure As Double = 1000.0
    Const LowerPressure As Double = 950.0
    ''' <summary>
    ''' Second-stage heater powers for the hold loop. The larger LowPressurePower is applied when
    ''' pressure falls below the band, and HighPressurePower when it rises above it.
    ''' </summary>
    Const HighPressurePower As Double = 1.0
    Const LowPressurePower As Double = 2.0
    Const RestartTankPressure As Double = 1000.0
    ''' <summary>
    ''' When the cryo flow readback is above this value, the hold loop regulates with the fill valve
    ''' instead of the heater.
    ''' </summary>
    Const ReplenishTankFlowRate As Double = 1500.0
    Const TFormat As String = "0.00"

    ''' <summary>
    ''' Member order matters. Several handlers advance with state += 1, so moving a member changes
    ''' which step follows.
    ''' </summary>
    Protected Enum StateIndexes
        Init
        ChooseControl
        StartWarming
        ChamberORingInstructions
        ToolsRequired
        RemoveCosmetics
        ChamberOnModuleBay
        WaitForChamberWarm
        WaitForNeckWarm
        ReadyToReplace
        StopServices
        RemoveCables
        VerifyChamberThermsAtRoomT
        RemoveCableFromChamberAfterRoomTempTest
        AchieveTankPressure
        RemoveBaffle
        RemoveChamber
        InsertChamber
        StartTighteningScrews
        EvacuateAnnulus
        InsertBaffle
        ConnectCables
        ResetTCMAndWaitForReducedTankPressure
        StartServices
        WaitForNear
        VerifyChamberTemperatures
        Done
    End Enum

    ''' <summary>
    ''' Runs one step, the handler for the current state. Done throws ExitException to end the
    ''' wizard. An unrecognised value records an error message and then exits the same way.
    ''' </summary>
    Protected Overrides Sub ChooseState()
        Select Case state
            Case StateIndexes.Init
                Init()
            Case StateIndexes.ChooseControl
                ChooseControl()
            Case StateIndexes.StartWarming
                StartWarmingOrCheckConnectionToMultiVu()
            Case StateIndexes.ChamberORingInstructions
                ChamberORingInstructions()
            Case StateIndexes.ToolsRequired
                ToolsRequired()
            Case StateIndexes.RemoveCosmetics
                RemoveCosmetics()
            Case StateIndexes.ChamberOnModuleBay
                ChamberOnModuleBay()
            Case StateIndexes.WaitForChamberWarm
                WaitForChamberWarm()
            Case StateIndexes.WaitForNeckWarm
                WaitForNeck()
            Case StateIndexes.ReadyToReplace
                ReadyToReplace()
            Case StateIndexes.StopServices
                StopServices()
            Case StateIndexes.VerifyChamberThermsAtRoomT
                VerifyChamberThermsAtRoomT()
            Case StateIndexes.RemoveCableFromChamberAfterRoomTempTest
                RemoveCableFromChamberAfterRoomTempTest()
            Case StateIndexes.AchieveTankPressure
                AchieveTankPressure()
            Case StateIndexes.RemoveBaffle
                RemoveBaffle()
            Case StateIndexes.RemoveCables
                RemoveCables()
            Case StateIndexes.RemoveChamber
                RemoveChamber()
            Case StateIndexes.InsertChamber
                InsertChamber()
            Case StateIndexes.StartTighteningScrews
                StartTighteningScrews()
            Case StateIndexes.EvacuateAnnulus
                EvacuateAnnulus()
            Case StateIndexes.InsertBaffle
                InsertBaffle()
            Case StateIndexes.ConnectCables
                ConnectCables()
            Case StateIndexes.ResetTCMAndWaitForReducedTankPressure
                ResetTCMAndWaitForReducedTankPressure()
            Case StateIndexes.StartServices
                StartServices()
            Case StateIndexes.WaitForNear
                WaitForNear()
            Case StateIndexes.VerifyChamberTemperatures
                VerifyChamberTemperatures()
            Case StateIndexes.Done
                Throw New ExitException
            Case Else
                ErrorString = "Internal error: unsupported state."
                ErrorState()
                Throw New ExitException
        End Select
    End Sub

    ''' <summary>
    ''' Offers Control or Do not control, with Control preselected. Next stores the choice and goes
    ''' to StartWarming; any other result returns to Init.
    ''' </summary>
    Private Sub ChooseControl()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Visible = False
        rb1.Text = "Control"
        rb2.Text = "Do not control"
        rb1.Select()
        rb1.Checked = True
        gbRadio.Visible = True
        tbUpdate.Text = ""
        SetMainTextWithNext("Choose whether or not you want the wizard to warm the chamber and set the field to zero. If the system is malfunctioning (perhaps due to a broken thermometer), you may choose 'Do not control'. Otherwise it is recommended that you choose 'Control'." & vbNewLine & vbNewLine &
                            "If MultiVu is not already running, start it before pressing Next.")

        MyDoEvents()
        Select Case WaitForBackOrNext()
            Case Direction.Forward
                If rb1.Checked Then
                    controllingTemperature = True
                Else
                    controllingTemperature = False
                End If
                state = StateIndexes.StartWarming
            Case Else
                state = StateIndexes.Init
        End Select
    End Sub

    ''' <summary>
    ''' When controlling, commands 320 K with fast settle and a linear ramp of the field to zero,
    ''' then releases the instrument without waiting; WaitForChamberWarm does the waiting. When not
    ''' controlling, it only holds a connection open for 3 s to prove one can be made. Simulation
    ''' skips the instrument but keeps the final 5 s pause.
    ''' </summary>
    Private Sub StartWarmingOrCheckConnectionToMultiVu()
        btnBack.Enabled = False
        btnNext.Enabled = False
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""
        Try
            If controllingTemperature Then
                tbMain.Text = "Setting the chamber to " & Format(TargetTemperature, "0") & " K and magnetic field to zero. This may take a while if MultiVu is not already running."
                AppendWait()
                MyDoEvents()
                If notSimulating Then
                    MultiVu = New LocalQDInstrumentClasses.DynaCool
                    MultiVu.SetTemperature(TargetTemperature, 20, QDInstrumentBase.TemperatureApproach.FastSettle)
                    MultiVu.SetField(0, 200, QDInstrumentBase.FieldApproach.Linear, QDInstrumentBase.FieldMode.Driven)
                    MultiVu.Release()
                    MultiVu = Nothing
                End If
            Else
                ' Not controlling temperature or field. Wait until instruments are in persistent state.
                If notSimulating Then
                    tbMain.Text = "Verifying connection to MultiVu."
                    AppendWait()
                    MyDoEvents()
                    MultiVu = New LocalQDInstrumentClasses.DynaCool
                    ' Holding the connection for 3 s is the whole check. An OLEException raised
                    ' while connecting or holding lands in the catch below.
                    WaitAndDoEvents(3)
                    MultiVu.Release()
                    MultiVu = Nothing
                End If
            End If
        Catch ex As LocalQDInstrumentClasses.OLEException
            Throw New StopException("Failed to connect to MultiVu. Solve this problem using one of the following methods:" & vbNewLine & vbNewLine &
                                    "Run this program and MultiVu in normal user mode (not administrator mode)." & vbNewLine & vbNewLine &
                                    "Set User Account Control to 'Never Notify' in the Windows Control Panel (search for UAC).")
        End Try
        ' This pause runs in every mode before state += 1 moves on to ChamberORingInstructions.
        WaitAndDoEvents(5)
        state += 1
    End Sub

    Private Sub ChamberORingInstructions()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.ChamberORingCheck
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Examine the new sample chamber O-ring and sealing surface:" & vbNewLine & vbNewLine &
                                 "There should be an O-ring in the groove on the top of the chamber top flange. If not, you will need to use the O-ring from the old chamber when you remove it from the system." & vbNewLine & vbNewLine &
                                 "Be sure that the bottom of the PC board under the chamber top flange is clean. This is a sealing surface.")
        MyDoEvents()
        ' Passing ChooseControl as the back state keeps Back from landing on StartWarming, which
        ' would send the warming commands again.
        WaitForBackOrNext(StateIndexes.ChooseControl)
    End Sub

    Private Sub ToolsRequired()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.Tools
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("You will need the following items to complete this procedure:" & vbNewLine &
                            "- 7/64 inch hex key for screws on top-plate" & vbNewLine &
                            "- 1/16 inch hex key for screws on cosmetic cover" & vbNewLine &
                            "- Small slotted screwdriver for screws on D-shell connectors" & vbNewLine &
                            "- Plastic KF-40 flange cover to avoid dropping screws in the chamber. You can find this cover in the DynaCool User Kit. You can use tape instead if you do not have this cover.")
        MyDoEvents()
        WaitForBackOrNext()
    End Sub

    Private Sub RemoveCosmetics()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.Cosmetics
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Disconnect any cable plugged into the gray lemo on the right side of DynaCool." & vbNewLine & vbNewLine &
                            "Remove the large castle top from DynaCool by lifting it up. Set it aside." & vbNewLine & vbNewLine &
                            "Remove the plastic piece surrounding the chamber top plate by removing the four screws marked with green circles in the photo. Set the plastic piece aside.")
        MyDoEvents()
        WaitForBackOrNext()
    End Sub

    Private Sub ChamberOnModuleBay()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.ChamberOnModuleBay
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Place a piece of foam from the sample chamber packaging on the CAN Module Bay, and then place the sample chamber on the foam.")
        MyDoEvents()
        ' Without temperature control there is nothing to wait for, so Next jumps straight to
        ' ReadyToReplace past both warm-up waits; Back is given explicitly as RemoveCosmetics.
        If controllingTemperature Then
            WaitForBackOrNext()
        Else
            WaitForBackOrNext(StateIndexes.RemoveCosmetics, StateIndexes.ReadyToReplace)
        End If
    End Sub

    ''' <summary>
    ''' If the instrument already reports its wait condition met, this releases the instrument and
    ''' moves on. Otherwise it shows temperature and field status once a second until the condition
    ''' is met. Back leaves the loop for stateToGoBackToAfterWaitingForWarmChamber. Simulation goes
    ''' straight to WaitForNeckWarm.
    ''' </summary>
    Private Sub WaitForChamberWarm()
        If notSimulating Then
            MultiVu = New LocalQDInstrumentClasses.DynaCool
            If Not MultiVu.WaitConditionReached(True, True, False, False) Then
                btnBack.Enabled = True
                btnNext.Enabled = False
                pbMain.Visible = False
                gbRadio.Visible = False
                tbUpdate.Text = ""
                tbMain.Text = "Warming up sample chamber and discharging magnet."
                AppendWait()
                MyDoEvents()
                MultiVu.Release()
                MultiVu = New LocalQDInstrumentClasses.DynaCool
                Do While Not MultiVu.WaitConditionReached(True, True, False, False)
                    Dim tempStatus As QDInstrumentBase.TemperatureStatus
                    Dim fieldStatus As QDInstrumentBase.FieldStatus
                    Dim temp As Double
                    MultiVu.GetTemperature(temp, tempStatus)
                    MultiVu.GetField(temp, fieldStatus)
                    tbUpdate.Text = "Temperature status: " & MultiVu.TemperatureStatusString(tempStatus) & vbNewLine & _
                                    "Field status: " & MultiVu.FieldStatusString(fieldStatus)
                    WaitAndDoEvents(1)
                    ' backRequested is checked after WaitAndDoEvents has let a click be processed.
                    ' It is cleared so the step Back leads to does not see it again.
                    If backRequested Then
                        backRequested = False
                        state = stateToGoBackToAfterWaitingForWarmChamber
                        ' The instrument is released before the early exit, as on the normal path
                        ' below.
                        MultiVu.Release()
                        MultiVu = Nothing
                        Exit Sub
                    End If
                Loop
            End If
            MultiVu.Release()
            MultiVu = Nothing
        End If

        state = StateIndexes.WaitForNeckWarm
    End Sub

    ''' <summary>
    ''' Polls NeckIsWarm roughly every 100 ms, and each failed poll refreshes the readings shown. In
    ''' simulation it advances at once. Example: neck 316 K with upper neck 294 K keeps waiting,
    ''' because both thresholds must be exceeded.
    ''' </summary>
    Private Sub WaitForNeck()
        If (notSimulating) Then
            If Not NeckIsWarm() Then
                btnBack.Enabled = True
                btnNext.Enabled = False

                pbMain.Visible = False
                gbRadio.Visible = False
                tbUpdate.Text = ""
                tbMain.Text = "Waiting for the neck and upper neck to warm up."
                AppendWait()
                MyDoEvents()
                Do Until NeckIsWarm()
                    MyDoEvents()
                    Threading.Thread.Sleep(100)
                    If backRequested Then
                        backRequested = False
                        state = stateToGoBackToAfterWaitingForWarmChamber
                        Exit Sub
                    End If
                Loop
            End If
        End If
        ' Advances to ReadyToReplace.
        state += 1
    End Sub

    Private Sub ReadyToReplace()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Next the wizard will stop the temperature, field and crysotat services." & vbNewLine & vbNewLine &
                                 "Disregard any MultiVu errors that appear during this operation.")
        MyDoEvents()
        WaitForBackOrNext(stateToGoBackToAfterWaitingForWarmChamber)
    End Sub

    ''' <summary>
    ''' Lets the user bench-test the new chamber's thermometers with the utility button, which runs
    ''' CheckChamberThermsOnBench, or skip the test with Next. Back is disabled here.
    ''' </summary>
    Private Sub VerifyChamberThermsAtRoomT()
        btnBack.Enabled = False
        btnNext.Enabled = True
        btnUtility.Text = "Test Chamber"
        btnUtility.Enabled = True
        btnUtility.Visible = True
        pbMain.Image = My.Resources.CheckTherms
        pbMain.Visible = True
        gbRadio.Visible = False
        UtilityButtonRoutine = AddressOf CheckChamberThermsOnBench
        tbUpdate.Text = ""
        tbMain.Text = "In order to check the thermometers on the new sample chamber, connect the 44-pin TCM cable to the new chamber. This cable was previously connected to the left side of the old sample chamber." & vbNewLine & vbNewLine &
                      "You may need to remove some velcro straps or zip-ties on order to connect this cable to the new chamber." & vbNewLine & vbNewLine &
                      "Press 'Test Chamber' to run the test." & vbNewLine & vbNewLine &
                      "If you want to skip this step, press Next to continue."

        MyDoEvents()
        WaitForBackOrNext()
        ' Detaching the routine and hiding the button once the wait returns keeps the test from
        ' being reachable in later steps.
        UtilityButtonRoutine = Nothing
        btnUtility.Visible = False
    End Sub

    Private Sub RemoveCableFromChamberAfterRoomTempTest()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.ChamberOnModuleBay
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Disconnect the TCM cable from the new chamber and set the chamber on the CAN Module Bay.")
        MyDoEvents()
        WaitForBackOrNext()
    End Sub

    ''' <summary>
    ''' Raises the tank pressure before the chamber is opened. It seals the circulation loop, closes
    ''' the bypass, sets the flow, turns off second-stage temperature control, then heats at
    ''' LowPressurePower with the fill valve open. It polls each second, with both buttons off,
    ''' until the dump pressure reaches 950 Torr; then it drops to HighPressurePower and closes the
    ''' fill valve.
    ''' </summary>
    Private Sub AchieveTankPressure()
        btnBack.Enabled = False
        btnNext.Enabled = False
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""
        tbMain.Text = "Pressurizing tank so that helium will flow out of the cooling annulus when the chamber is removed."
        AppendWait()
        MyDoEvents()
        If notSimulating Then
            Dim tankPressure As Double
            Dim can As QdCan
            can = QdCan.Instance

            CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = -1
            ' The cryo node is made operational before any of its valves or heaters are written
            ' below.
            can.SetOperational(CRYO_NODE_ID)

            CanList.NamedItem("CIRCULATION_LOOP_STATE").CanValue = TCirculationLoopSettings.SealCircLoop
            CanList.NamedItem("CRYO_BYPASS_VALVE").CanValue = 0
            SetFlow(5000)

            CanList.NamedItem("SECOND_STAGE_TEMP_EXECUTE").CanValue = 0
            CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = LowPressurePower
            CanList.NamedItem("CRYO_FILL_VALVE").CanValue = 1

            MyDoEvents()
            ' Do … Loop While reads the pressure at least once. Example: 940 Torr keeps filling,
            ' while 955 Torr ends the loop after one second.
            Do
                tankPressure = CanList.NamedItem("DUMP_PRESSURE").CanValue
                tbUpdate.Text = "Tank pressure: " + Format(tankPressure, TFormat) + " Torr. Target: " + Format(LowerPressure, TFormat) + " Torr."
                WaitAndDoEvents(1)
            Loop While tankPressure < LowerPressure

            CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = HighPressurePower
            CanList.NamedItem("CRYO_FILL_VALVE").CanValue = 0
        Else
            WaitAndDoEvents(5)
        End If

        state += 1
    End Sub

    ''' <summary>
    ''' Vents the chamber continuously for 10 s and then seals it before asking for the baffle to be
    ''' removed. In real runs the wait that follows also holds the tank pressure while the user
    ''' works.
    ''' </summary>
    Private Sub RemoveBaffle()
        btnBack.Enabled = False
        btnNext.Enabled = False
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""
        tbMain.Text = "Venting chamber."
        AppendWait()
        If notSimulating Then
            CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.VentContinuous
            WaitAndDoEvents(10)
            CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.Seal
        Else
            WaitAndDoEvents(5)
        End If
        ' Next becomes available only after venting and sealing have finished.
        btnNext.Enabled = True
        SetMainTextWithNext("Remove the baffle set from the chamber. Then place the plastic KF-flange cover over the open flange so that screws cannot fall into the chamber. Use tape to cover the opening if you do not have the plastic cover.")
        pbMain.Image = My.Resources.TopPlateWithFlangeCovered
        pbMain.Visible = True
        MyDoEvents()
        ' From RemoveBaffle through StartTighteningScrews, real runs use the holding wait, because
        ' the pressure is regulated only while that loop is polling.
        If notSimulating Then
            WaitForBackOrNextAndHoldTankPressure()
        Else
            WaitForBackOrNext()
        End If
    End Sub

    Private Sub RemoveCables()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.DisconnectCables
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Remove the two D-shell cables from the sample chamber. First you will need to unscrew two screws on each connector marked with green circles in the photo.")
        MyDoEvents()
        If notSimulating Then
            WaitForBackOrNextAndHoldTankPressure()
        Else
            WaitForBackOrNext()
        End If
    End Sub

    Private Sub RemoveChamber()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.TopPlateScrews
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("On the chamber top plate, loosen the seven 6-32 screws that are marked with green circles in the photo. Do not remove the screws that are marked with red Xs." & vbNewLine & vbNewLine &
                            "Then lift up the top plate and set it somewhere close by. Two sheet metal brackets and a gray plastic cover will remain attached to the top plate." & vbNewLine & vbNewLine &
                            "Carefully remove the chamber and set it aside.")
        MyDoEvents()
        If notSimulating Then
            WaitForBackOrNextAndHoldTankPressure()
        Else
            WaitForBackOrNext()
        End If
    End Sub

    Private Sub InsertChamber()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.ManifoldRiserOrings
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Verify that the two O-rings shown in the picture are present on the top surface of the manifold. If not, get them from either the bottom surface of the PC board of the chamber you removed or the bottom surface of the top plate." & vbNewLine & vbNewLine &
                            "Carefully insert the new sample chamber. Be sure the 44-pin connector is on the left and the 25-pin connector is on the right." & vbNewLine & vbNewLine &
                            "Verify that there is an O-ring in the groove on the top of the new chamber top flange. If not, get the O-ring from the old sample chamber.")
        MyDoEvents()
        If notSimulating Then
            WaitForBackOrNextAndHoldTankPressure()
        Else
            WaitForBackOrNext()
        End If
    End Sub

    Private Sub StartTighteningScrews()
        btnBack.Enabled = True
        btnNext.Enabled = True
        pbMain.Image = My.Resources.TopPlateScrews
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        tbMain.Text = "Verify that there are no O-rings on the bottom of the chamber top plate. Place the chamber top plate on top of the chamber. Start tightening the seven 6-32 screws marked with green circles in the picture at right. Tighten the screws just enough to start compressing the O-rings." & vbNewLine & vbNewLine &
                      "As soon as the screws are tight enough to seal the O-rings, press Next to continue."
        MyDoEvents()
        If notSimulating Then
            WaitForBackOrNextAndHoldTankPressure()
        Else
            WaitForBackOrNext()
        End If
    End Sub

    ''' <summary>
    ''' Once the top plate is snug, closes the fill valve, removes second-stage heat, opens the
    ''' recirculate valve, closes the bypass and runs the circulation pump at flow 5000 for 60 s. It
    ''' then switches the loop to circulate at flow 200, turns level control off and lowers the
    ''' impedance heater. Both buttons stay off until the sequence ends.
    ''' </summary>
    Private Sub EvacuateAnnulus()
        btnBack.Enabled = False
        btnNext.Enabled = False
        pbMain.Image = My.Resources.TopPlateScrews
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        tbMain.Text = "Tighten the screws on the top plate the rest of the way while the annulus is being evacuated."
        AppendWait()
        MyDoEvents()
        If notSimulating Then
            ' Start evacuating the annulus
            CanList.NamedItem("CRYO_FILL_VALVE").CanValue = 0
            CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = 0.0
            CanList.NamedItem("CRYO_RECIRCULATE_VALVE").CanValue = 1
            CanList.NamedItem("CRYO_BYPASS_VALVE").CanValue = 0
            CanList.NamedItem("CIRC_PUMP_SWITCH").CanValue = 1 ' switch circ pump on
            SetFlow(5000)
            WaitAndDoEvents(60)
            CanList.NamedItem("CIRCULATION_LOOP_STATE").CanValue = TCirculationLoopSettings.CirculateCircLoop
            SetFlow(200)
            CanList.NamedItem("LEVEL_CONTROL_EXECUTE").CanValue = 0
            CanList.NamedItem("IMPEDANCE_HEATER_POWER").CanValue = 0.040 ' turn down impedance heater
        Else
            WaitAndDoEvents(5)
        End If
        tbMain.Text = "When you are finished tightening the screws on the top plate, press Next to continue."
        btnNext.Enabled = True

        ' Only Next can be pressed here, because Back was disabled at entry.
        WaitForBackOrNext()
    End Sub

    ''' <summary>
    ''' Back stays disabled here and in ConnectCables, so the wizard cannot step back into the
    ''' evacuation sequence.
    ''' </summary>
    Private Sub InsertBaffle()
        btnBack.Enabled = False
        btnNext.Enabled = True
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Remove the plastic cover from the KF flange and place the baffle set in the sample chamber. Then secure the KF clamp.")
        MyDoEvents()
        WaitForBackOrNext()
    End Sub

    Private Sub ConnectCables()
        btnBack.Enabled = False
        btnNext.Enabled = True
        pbMain.Image = My.Resources.ConnectCables
        pbMain.Visible = True
        gbRadio.Visible = False
        tbUpdate.Text = ""
        SetMainTextWithNext("Reconnect the two cables to the sample chamber." & vbNewLine & vbNewLine &
                            "On the left, connect the cable labeled 'DC SAMPLE CHAM.' to the 44-pin connector labeled 'JQP-9.'" & vbNewLine & vbNewLine &
                            "On the right, connect the cable labeled 'SAMPLE CHAMBER' to the 25-pin connector labeled 'JQP-8.'" & vbNewLine & vbNewLine &
                            "Tighten the screws marked with green circles in the photo.")
        MyDoEvents()
        WaitForBackOrNext()
    End Sub

    ''' <summary>
    ''' Writes the TCM reset item and waits 20 s. Then, if the dump pressure is above 1000 Torr,
    ''' polls each second until it is at or below 1000; exactly 1000 already passes. In simulation
    ''' nothing is written and the step advances at once.
    ''' </summary>
    Private Sub ResetTCMAndWaitForReducedTankPressure()
        If notSimulating Then
            CanList.NamedItem("TCM_RESET").CanValue = 1234
            btnBack.Enabled = False
            btnNext.Enabled = False
            pbMain.Visible = False
            gbRadio.Visible = False
            tbUpdate.Text = ""
            tbMain.Text = "Waiting for the TCM to reset."
            AppendWait()
            WaitAndDoEvents(20)

            If CanList.NamedItem("DUMP_PRESSURE").CanValue > UpperPressure Then
                tbMain.Text = "Waiting for the tank pressure to go below " & UpperPressure & " Torr."
                AppendWait()
                MyDoEvents()
                Do
                    WaitAndDoEvents(1)
                Loop While CanList.NamedItem("DUMP_PRESSURE").CanValue > UpperPressure

            End If
        End If

        state += 1
    End Sub


    ''' <summary>
    ''' Waits until the instrument reports Near or Stable temperature status, refreshing the status
    ''' shown each second.
    ''' </summary>
    Private Sub WaitForNear()
        btnBack.Enabled = False
        btnNext.Enabled = False
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""
        tbMain.Text = "Waiting for 'Near' temperature status to check chamber temperature readings."
        AppendWait()
        MyDoEvents()

        If notSimulating Then
            Dim tempStatus As QDInstrumentBase.TemperatureStatus
            Dim temp As Double
            MultiVu = New LocalQDInstrumentClasses.DynaCool
            ' Cleared before the timer starts, so a true value left from an earlier wait cannot
            ' end this one at once.
            waitDone = False
            ' The loop throws once waitDone becomes true; with this 300000 ms interval that is the
            ' five-minute limit. The instrument is released before the StopException.
            waitTimer.Interval = 300000 ' Timeout at 5 minutes
            waitTimer.Enabled = True
            Do
                MultiVu.GetTemperature(temp, tempStatus)
                tbUpdate.Text = "Temperature status: " & MultiVu.TemperatureStatusString(tempStatus)
                WaitAndDoEvents(1)
                If waitDone Then
                    MultiVu.Release()
                    MultiVu = Nothing
                    Throw New StopException("Failed to achieve 'Near' temperature status.")
                End If
            Loop Until tempStatus = QDInstrumentBase.TemperatureStatus.Near Or
                       tempStatus = QDInstrumentBase.TemperatureStatus.Stable
            MultiVu.Release()
            MultiVu = Nothing
        Else
            WaitAndDoEvents(5)
        End If
        ' Advances to VerifyChamberTemperatures.
        state += 1
    End Sub

    ''' <summary>
    ''' Reads the three chamber thermometers and checks each against the window for the chosen mode.
    ''' Simulation uses 225, 265 and 295 K, which fall inside the controlled windows of 210–310,
    ''' 210–310 and 250–310 K.
    ''' </summary>
    Private Sub VerifyChamberTemperatures()
        btnBack.Enabled = False
        btnNext.Enabled = False
        pbMain.Visible = False
        gbRadio.Visible = False
        tbMain.Text = "Chamber thermometer test results:" & vbNewLine & vbNewLine
        tbUpdate.Text = ""
        Dim tempBlock As Double
        Dim tempNeck As Double
        Dim tempUpperNeck As Double
        If notSimulating Then
            tempBlock = CanList.NamedItem("BLOCK_TEMPERATURE").CanValue
            tempNeck = CanList.NamedItem("NECK_TEMPERATURE").CanValue
            tempUpperNeck = CanList.NamedItem("UPPER_NECK_TEMPERATURE").CanValue
        Else 'simulation
            tempBlock = 225
            tempNeck = 265
            tempUpperNeck = TargetUpperNeckTemperature
        End If
        Dim okStatus As Boolean = False
        If controllingTemperature Then
            ' VB's And does not short-circuit, so all three thermometers are tested and reported
            ' even after one fails.
            okStatus = TestTemperatureInRangeAndReportResults(tempBlock, expectedBlockTForWarmAnnulus, expectedBlockTErrorForWarmAnnulus, "Block") And
                TestTemperatureInRangeAndReportResults(tempNeck, expectedNeckTForWarmAnnulus, expectedNeckTErrorForWarmAnnulus, "Neck") And
                TestTemperatureInRangeAndReportResults(tempUpperNeck, expectedUpperNeckTForWarmAnnulus, expectedUpperNeckTErrorForWarmAnnulus, "Upper neck")
        Else
            okStatus = TestTemperatureInRangeAndReportResults(tempBlock, expectedTForNoControl, expectedTErrorForNoControl, "Block") And
                TestTemperatureInRangeAndReportResults(tempNeck, expectedTForNoControl, expectedTErrorForNoControl, "Neck") And
                TestTemperatureInRangeAndReportResults(tempUpperNeck, expectedTForNoControl, expectedTErrorForNoControl, "Upper neck")
        End If
        If okStatus Then
            tbMain.Text &= "Sample chamber replacement complete. You should set the temperature to 300 K and perform a purge and seal once the chamber is at 300 K."
        Else
            tbMain.Text &= "One or more thermometers is not reading as expected. There may be a problem with the chamber calibration. DO NOT change the temperature set point, because doing so could damage the system." & vbNewLine & vbNewLine &
                           "Contact PelroZo Service to resolve the problem."
        End If
        tbMain.Text &= vbNewLine & vbNewLine & "Press Next to exit."
        MyDoEvents()
        btnNext.Enabled = True
        WaitForBackOrNext()
    End Sub

    ''' <summary>
    ''' Runs from the utility button. It resets the TCM and waits 20 s, makes the TCM node
    ''' operational, and sets each of the three bridges to constant-voltage excitation at 10000 µV
    ''' in normal mode. After 5 s it reads all three and checks them against 290–310 K.
    ''' </summary>
    Private Sub CheckChamberThermsOnBench()
        btnBack.Enabled = False
        btnNext.Enabled = False
        ' The utility button is disabled while the test runs, so it cannot be started a second
        ' time mid-test.
        btnUtility.Text = "Test Chamber"
        btnUtility.Enabled = False

        tbMain.Text = "Testing chamber thermometers."
        AppendWait()
        MyDoEvents()
        Dim tempBlock As Double
        Dim tempNeck As Double
        Dim tempUpperNeck As Double
        If notSimulating Then
            Dim can As QdCan = QdCan.Instance
            CanList.NamedItem("TCM_RESET").CanValue = 1234
            WaitAndDoEvents(20)
            can.SetOperational(TCM_NODE_ID)
            CanList.NamedItem("BLOCK_EXCITATION_UVOLTS").CanValue = 10000.0
            CanList.NamedItem("BLOCK_EXCITATION_MODE").CanValue = TBridgeExcitationMode.ConstantVoltage
            CanList.NamedItem("BLOCK_BRIDGE_MODE").CanValue = TBridgeMode.Normal
            CanList.NamedItem("NECK_EXCITATION_UVOLTS").CanValue = 10000.0
            CanList.NamedItem("NECK_EXCITATION_MODE").CanValue = TBridgeExcitationMode.ConstantVoltage
            CanList.NamedItem("NECK_BRIDGE_MODE").CanValue = TBridgeMode.Normal
            CanList.NamedItem("UPPER_NECK_EXCITATION_UVOLTS").CanValue = 10000.0
            CanList.NamedItem("UPPER_NECK_EXCITATION_MODE").CanValue = TBridgeExcitationMode.ConstantVoltage
            CanList.NamedItem("UPPER_NECK_BRIDGE_MODE").CanValue = TBridgeMode.Normal
            WaitAndDoEvents(5)
            tempBlock = CanList.NamedItem("BLOCK_TEMPERATURE").CanValue
            tempNeck = CanList.NamedItem("NECK_TEMPERATURE").CanValue
            tempUpperNeck = CanList.NamedItem("UPPER_NECK_TEMPERATURE").CanValue
        Else 'simulation
            WaitAndDoEvents(5)
            ' Simulation uses 295 K for all three, which is inside 290–310, so the rehearsal
            ' passes.
            tempBlock = TargetUpperNeckTemperature
            tempNeck = TargetUpperNeckTemperature
            tempUpperNeck = TargetUpperNeckTemperature

        End If

        ' Cleared first, because TestTemperatureInRangeAndReportResults appends its lines to
        ' tbMain.
        tbMain.Text = ""
        ' With And not short-circuiting, every thermometer's line is written whether or not an
        ' earlier one failed.
        If TestTemperatureInRangeAndReportResults(tempBlock, expectedRoomT, expectedRoomTErr, "Block") And _
            TestTemperatureInRangeAndReportResults(tempNeck, expectedRoomT, expectedRoomTErr, "Neck") And _
            TestTemperatureInRangeAndReportResults(tempUpperNeck, expectedRoomT, expectedRoomTErr, "Upper neck") Then
            tbMain.Text &= "New sample chamber thermometers are reading as expected."
            AppendNext()
        Else
            tbMain.Text &= "One or more thermometers is not reading as expected. There may be a problem with the chamber calibration." & vbNewLine & vbNewLine &
                           "If you wish to continue anyway, press 'Next'. Otherwise you may abort, or press 'Test Chamber' to test the chamber again."
        End If
        ' Next and the utility button are re-enabled whatever the result, so the user can continue
        ' or repeat the test.
        btnUtility.Enabled = True
        btnNext.Enabled = True
        MyDoEvents()

    End Sub

    ''' <summary>
    ''' Reads the neck and upper neck over CAN. When they are not warm enough, it writes both
    ''' readings and their targets to tbUpdate before returning False. A CAN failure becomes a
    ''' StopException that keeps the original as its inner exception.
    ''' </summary>
    Private Function NeckIsWarm() As Boolean
        Dim neck, upperNeck As Double
        Try
            neck = CanList.NamedItem("NECK_TEMPERATURE").CanValue
            upperNeck = CanList.NamedItem("UPPER_NECK_TEMPERATURE").CanValue
            If neck > TargetNeckTemperature And upperNeck > TargetUpperNeckTemperature Then
                Return True
            Else
                tbUpdate.Text = "Neck: " & Format(neck, TFormat) & " K. Target: " & Format(TargetNeckTemperature, TFormat) & " K." & vbNewLine &
                                "Upper Neck: " & Format(upperNeck, TFormat) & " K. Target: " & Format(TargetUpperNeckTemperature, TFormat) & " K."
                Return False
            End If
        Catch ex As CANException
            Throw New StopException("CAN Error: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Holds the dump pressure in the 950–1000 Torr band while polling for Back or Next every ~100
    ''' ms. With flow above 1500, the heater is off and the fill valve regulates: closed above 1000,
    ''' opened below 950. Otherwise the fill valve stays closed and the heater regulates:
    ''' HighPressurePower above 1000, LowPressurePower below 950. Inside the band nothing changes.
    ''' Example: flow 1200 at 1010 Torr closes the fill valve and sets the heater to 1.0.
    ''' </summary>
    Private Function WaitForBackOrNextAndHoldTankPressure(Optional ByVal backState As StateIndexes = -1, Optional ByVal nextState As StateIndexes = -1) As Direction
        ' Set pressure in tank and wait for the user to press back or next. Repeat until user presses back or next.
        Dim result As Direction
        Do
            If CanList.NamedItem("CRYO_FLOW_READBACK").canValue > ReplenishTankFlowRate Then
                CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = 0.0
                If CanList.NamedItem("DUMP_PRESSURE").canValue > UpperPressure Then
                    CanList.NamedItem("CRYO_FILL_VALVE").CanValue = 0
                End If
                If CanList.NamedItem("DUMP_PRESSURE").canValue < LowerPressure Then
                    CanList.NamedItem("CRYO_FILL_VALVE").CanValue = 1
                End If
            Else
                CanList.NamedItem("CRYO_FILL_VALVE").CanValue = 0
                If CanList.NamedItem("DUMP_PRESSURE").canValue > UpperPressure Then
                    CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = HighPressurePower
                End If
                If CanList.NamedItem("DUMP_PRESSURE").canValue < LowerPressure Then
                    CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = LowPressurePower
                End If
            End If

            ' backState and nextState are passed straight to TestBackOrNext. The loop ends on any
            ' result other than Stationary, and that result is returned.
            result = TestBackOrNext(backState, nextState)
            MyDoEvents()
            Threading.Thread.Sleep(100)
        Loop Until result <> Direction.Stationary
        Return result
    End Function

    ''' <summary>
    ''' Appends the thermometer name and a pass or fail line with its range to tbMain, so callers
    ''' clear or seed tbMain first. The range is targetT ± temperatureError, inclusive at both ends,
    ''' with the low end raised to 1.5 K. Example: 150 ± 160 gives 1.5–310 K.
    ''' </summary>
    Private Function TestTemperatureInRangeAndReportResults(ByVal temperature As Double, ByVal targetT As Double, ByVal temperatureError As Double, ByVal thermName As String) As Boolean
        tbMain.Text &= thermName & " thermometer:" & vbNewLine
        Dim lowT As Double = targetT - temperatureError
        If lowT < 1.5 Then lowT = 1.5
        Dim highT As Double = targetT + temperatureError
        If temperature <= highT And temperature >= lowT Then
            tbMain.Text &= Format(temperature, "0.0") & " K is in the expected range " & Format(lowT, "0") & " - " & Format(highT, "0") & " K." & vbNewLine & vbNewLine
            Return True
        Else
            tbMain.Text &= Format(temperature, "0.0") & " K is NOT in the expected range " & Format(lowT, "0") & " - " & Format(highT, "0") & " K." & vbNewLine & vbNewLine
            Return False
        End If
    End Function

    ''' <summary>
    ''' Base initialization runs first; then this wizard sets its icon, start instructions, window
    ''' and option captions for normal and simulated runs, and its abort warning.
    ''' </summary>
    Protected Overrides Sub InitializeVariables()
        MyBase.InitializeVariables()
        myIcon = My.Resources.Chamber
        initInstructions = "This wizard will guide you through the process of replacing the DynaCool sample chamber." & vbNewLine & vbNewLine &
                           "Select 'Replace Sample Chamber' to perform an actual replacement of the chamber. Select 'Simulate Replacing Sample Chamber' in order to rehearse the operation without actually replacing the chamber."
        normalWindowText = "Replace DynaCool Sample Chamber"
        simulatingWindowText = "Simulate Replacing DynaCool Sample Chamber"
        normalOptionText = "Replace Sample Chamber"
        simulatingOptionText = "Simulate Replacing Sample Chamber"
        abortText = "Are you sure you want to abort?" & vbCr & vbCr &
                    "You will need to start this program over again or finish" & vbCr &
                    "the chamber replacement manually using CryoMon."
    End Sub
End Class
