''' <summary>
''' Perform a cryopump regeneration by calling the stop and start services
''' </summary>
Public Class MainForm

    Inherits WizardForm

    ''' <summary>
    ''' Each state that talks to the instrument creates its own instance and releases it before
    ''' leaving, so this field is Nothing between states.
    ''' </summary>
    Dim MultiVu As LocalQDInstrumentClasses.DynaCool

    ''' <summary>
    ''' Set in ChooseType. PurgeChamber, PerformRegen, FinishRegen and EndMessage read it to choose
    ''' the path, duration and messages.
    ''' </summary>
    Private fullRegen As Boolean = False


    ''' <summary>
    ''' Several handlers use state += 1, so these values must stay consecutive and in this order.
    ''' Inserting a member shifts every following step.
    ''' </summary>
    Protected Enum StateIndexes
        Init = 0
        ChooseType
        SetFieldToZeroAndWait
        RemoveHardwareFromChamber
        SealChamber
        TestChamberSealed
        PurgeChamber
        StopServices
        SetupCryostatControllerAndGotoRegen
        PerformRegen
        FinishRegen
        StartServices
        EndMessage
        Done
    End Enum

    ''' <summary>
    ''' Heater voltage written to CRYOPUMP_HEATER_VOLTS for the whole regeneration period, for both
    ''' quick and full runs.
    ''' </summary>
    Private Const REGEN_VOLTAGE As Double = 47.9
    ''' <summary>
    ''' 3 * 60 = 180 seconds for a quick run; 2 * 60 * 60 = 7200 seconds for a full run.
    ''' </summary>
    Private Const QUICK_REGEN_TIME_SEC As Integer = 3 * 60
    Private Const FULL_REGEN_TIME_SEC As Integer = 2 * 60 * 60


    ''' <summary>
    ''' Runs the handler for the current state value. Handlers either advance state themselves or
    ''' leave it unchanged. Reaching Done, or any value outside the enum, ends the wizard by
    ''' throwing ExitException.
    ''' </summary>
    Protected Overrides Sub ChooseState()

        Select Case state

            Case StateIndexes.Init

                Init()

            Case StateIndexes.ChooseType

                ChooseType()

            Case StateIndexes.SetFieldToZeroAndWait

                SetFieldToZeroAndWait()

            Case StateIndexes.RemoveHardwareFromChamber

                RemoveHardwareFromChamber()


            Case StateIndexes.SealChamber

                SealChamber()

            Case StateIndexes.TestChamberSealed

                TestChamberSealed()

            Case StateIndexes.PurgeChamber

                PurgeChamber()

            Case StateIndexes.StopServices

                StopServices()

            Case StateIndexes.SetupCryostatControllerAndGotoRegen

                SetupCryostatControllerAndGotoRegen()

            Case StateIndexes.PerformRegen

                PerformRegen()

            Case StateIndexes.FinishRegen

                FinishRegen()

            Case StateIndexes.StartServices

                StartServices()

            Case StateIndexes.EndMessage

                EndMessage()

            Case StateIndexes.Done ' states can return this to generate a fall-thru exit

                Throw (New ExitException())

            Case Else

                errorString = "Internal error: unsupported state."
                ErrorState()

                Throw (New ExitException())

        End Select
    End Sub

    Private Sub ChooseType()

        btnBack.Enabled = True
        btnNext.Enabled = True

        pbMain.Visible = False

        rb1.Text = "Quick Regeneration"

        rb2.Text = "Full Regeneration"

        ' Quick regeneration is the default, so fullRegen ends up False unless rb2 is checked.
        rb1.Select()
        rb1.Checked = True
        gbRadio.Visible = True

        tbUpdate.Text = ""
        SetMainTextWithNext("Choose which type of regeneration to perform." & vbCrLf & vbCrLf & _
        "A quick regeneration will pump on the cryopump and warm it up enough to remove adsorbed helium. Other contaminants, such as air and water, will not be removed. The regeneration process will take about 5 minutes. The cryopump will be ready to use 10-30 minutes after the regeneration is complete." & vbCrLf & vbCrLf & _
        "A full regeneration will pump on the cryopump and warm it up above room temperature in order to remove air and most water. Liquid helium will be lost from the bucket. The regeneration process will take about 2 hours, and the system will take about 3 hours to cool back down and condense liquid.")

        MyDoEvents()

        WaitForBackOrNext(-1, -1)

        ' Read only after WaitForBackOrNext returns, so the radio choice made at that moment
        ' decides the path.
        If rb2.Checked Then

            fullRegen = True

        Else

            fullRegen = False

        End If

    End Sub

    Private Sub SetFieldToZeroAndWait()

        btnBack.Enabled = False
        btnNext.Enabled = False
        pbMain.Visible = False
        gbRadio.Visible = False

        tbMain.Text = "Setting the magnetic field to zero and waiting."
        AppendWait()
        WaitAndDoEvents(2)

        If notSimulating Then

            MultiVu = New LocalQDInstrumentClasses.DynaCool

            Dim field As Double
            Dim status As QDInstrumentBase.FieldStatus


            ' Drives the field to zero at rate 200 with a linear approach. The loop below then
            ' blocks until the instrument reports the wait condition reached.
            MultiVu.SetField(0, 200, QDInstrumentBase.FieldApproach.Linear, QDInstrumentBase.FieldMode.Driven)

            ' Polls once a second, showing the field status each pass. The only exit is
            ' WaitConditionReached returning True; there is no time limit.
            While Not MultiVu.WaitConditionReached(False, True, False, False)

                MultiVu.GetField(field, status)
                tbUpdate.Text = "Field status: " & MultiVu.FieldStatusString(status)
                WaitAndDoEvents(1)

            End While

            MultiVu.Release()
            MultiVu = Nothing

        End If

        tbUpdate.Text = ""
        ' Advances to RemoveHardwareFromChamber.
        state += 1

    End Sub

    Private Sub RemoveHardwareFromChamber()

        btnBack.Enabled = False
        btnNext.Enabled = True

        tbUpdate.Text = ""

        SetMainTextWithNext("Remove any samples and option hardware from the chamber before proceeding. If you do not, these items may be exposed to contaminants from the cryopump.")

        MyDoEvents()

        ' This handler does not change state itself, so what follows depends on WaitForBackOrNext.
        WaitForBackOrNext(-1, -1)


    End Sub

    Private Sub SealChamber()

        btnBack.Enabled = True
        btnNext.Enabled = True

        pbMain.Image = My.Resources.ClosedChamber
        pbMain.Visible = True
        gbRadio.Visible = False

        tbUpdate.Text = ""

        SetMainTextWithNext("Seal the chamber using a KF flange, O-ring, and KF clamp before continuing. You can use a blank KF flange or a flange with a baffle set attached.")

        MyDoEvents()

        WaitForBackOrNext(-1, -1)
        pbMain.Visible = False

    End Sub

    Private Sub TestChamberSealed()


        confirmAbort = True

        btnBack.Enabled = False
        btnNext.Enabled = False

        ' In simulation, AndAlso skips the CAN read, so the else branch runs with a 5 second wait.
        ' On real hardware, a pressure already at 10 Torr or below skips pumping.
        If notSimulating AndAlso CanList.NamedItem("CHAMBER_PRESSURE").CanValue <= 10.0 Then

            state += 1

        Else

            tbMain.Text = String.Format("Verifying that the chamber is by sealed pumping down the chamber.", 10.0)
            AppendWait()
            MyDoEvents()

            ' PumpContinuous is the same chamber command written in PerformRegen; writing Seal stops it
            ' in FinishRegen and SetSafeState.
            If notSimulating Then CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.PumpContinuous
            ' waitDone is cleared here and checked inside the loop. The timer is armed for 60
            ' seconds, which is the pump-down limit.
            waitDone = False
            waitTimer.Interval = 60 * 1000
            waitTimer.Enabled = True

            Dim pressure As Single

            If notSimulating Then

                Do

                    pressure = CanList.NamedItem("CHAMBER_PRESSURE").CanValue

                    tbUpdate.Text = String.Format("Chamber pressure: {0:f1} Torr. Target: {1:f1} Torr", pressure, 10.0)
                    WaitAndDoEvents(1)

                    If waitDone Then

                        ' Seals before throwing so the chamber is not left pumping when the wizard
                        ' stops.
                        CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.Seal
                        Throw New WizardForm.StopException("Failed to pump down chamber. Please check the chamber KF flange and then restart the program.")

                    End If

                Loop Until pressure <= 10.0

            Else

                WaitAndDoEvents(5)

            End If

            state += 1

        End If


    End Sub

    Private Sub PurgeChamber()

        btnBack.Enabled = False
        btnNext.Enabled = False

        If notSimulating Then MultiVu = New LocalQDInstrumentClasses.DynaCool

        ' This local shadows the form's state field, which is why the transitions below write
        ' Me.state.
        Dim state As QDInstrumentBase.ChamberStatus

        If notSimulating Then MultiVu.GetChamber(state)

        If notSimulating AndAlso state = QDInstrumentBase.ChamberStatus.PurgedAndSealed Then

            MultiVu.Release()
            MultiVu = Nothing
            ' A full run goes on to StopServices. A quick run jumps straight to PerformRegen,
            ' skipping StopServices and SetupCryostatControllerAndGotoRegen.
            Me.state = If(fullRegen, StateIndexes.StopServices, StateIndexes.PerformRegen)

        Else

            tbMain.Text = "Purging the sample chamber."
            AppendWait()
            MyDoEvents()

            If notSimulating Then MultiVu.SetChamber(QDInstrumentBase.ChamberCommand.PurgeAndSeal)
            waitDone = False
            ' Purging gets a two-minute limit (2 * 60 * 1000 ms), checked through waitDone in the
            ' loop.
            waitTimer.Interval = 2 * 60 * 1000
            waitTimer.Enabled = True

            If notSimulating Then

                Do

                    MultiVu.GetChamber(state)

                    tbUpdate.Text = String.Format("Chamber status: {0}", MultiVu.ChamberStatusString(state))
                    WaitAndDoEvents(1)

                    If waitDone Then

                        ' Releases the instrument before throwing so the handle does not stay open
                        ' after the failure.
                        MultiVu.Release()
                        MultiVu = Nothing
                        Throw New WizardForm.StopException("Failed to purge chamber.")

                    End If

                Loop Until state = QDInstrumentBase.ChamberStatus.PurgedAndSealed

            Else

                WaitAndDoEvents(5)

            End If

            If notSimulating Then MultiVu.Release()
            MultiVu = Nothing

            Me.state = If(fullRegen, StateIndexes.StopServices, StateIndexes.PerformRegen)

        End If

    End Sub

    Private Sub SetupCryostatControllerAndGotoRegen()

        tbUpdate.Text = ""

        If notSimulating Then

            Dim can As QdCan = QdCan.Instance()

            ' Written before SetOperational is called on CRYO_NODE_ID, so the value is in place
            ' when the node becomes operational.
            CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = -1
            can.SetOperational(CRYO_NODE_ID)

        End If

        state += 1

    End Sub

    Private Sub PerformRegen()

        ' The duration is 7200 s for a full run, 180 s for a quick run, and 10 s in simulation.
        ' The largest value, 7200, fits in Int16.
        Dim regenTime As Int16 = If(notSimulating, If(fullRegen, FULL_REGEN_TIME_SEC, QUICK_REGEN_TIME_SEC), 10)

        btnBack.Enabled = False
        btnNext.Enabled = False
        tbMain.Text = String.Format("Now performing {0} regeneration.", If(fullRegen, "full", "quick"))
        AppendWait()
        MyDoEvents()

        If notSimulating Then

            ' Order on hardware: pump the chamber continuously, wait 10 s, open the high-vacuum
            ' valve, then apply REGEN_VOLTAGE to the heater.
            CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.PumpContinuous
            WaitAndDoEvents(10)
            CanList.NamedItem("CRYO_HIVAC_VALVE_OPEN_CLOSE").CanValue = 1
            CanList.NamedItem("CRYOPUMP_HEATER_VOLTS").CanValue = REGEN_VOLTAGE

        End If


        Dim startTime As Date = Date.Now
        Dim regenInterval As New System.TimeSpan(0, 0, regenTime)
        Dim remaining As TimeSpan

        Do

            ' Elapsed time is measured against the wall clock, so slow UI updates do not lengthen
            ' the run. The loop exits once remaining turns negative.
            remaining = regenInterval - (Date.Now - startTime)
            If remaining.Ticks < 0 Then Exit Do

            ' Builds a Date from the remaining ticks to format the TimeSpan as a clock. For
            ' example, 1 h 59 min 30 s left on a full run shows "01:59:30". A quick run starting
            ' at 180 s shows "03:00".
            tbUpdate.Text = String.Format("Time remaining: {0}", New Date(remaining.Ticks).ToString(If(fullRegen, "HH:mm:ss", "mm:ss")))
            WaitAndDoEvents(1)

        Loop

        tbUpdate.Text = ""

        state += 1

    End Sub

    Private Sub FinishRegen()

        btnBack.Enabled = False
        btnNext.Enabled = False
        tbMain.Text = "Sealing cryopump after regeneration."
        AppendWait()
        MyDoEvents()

        If notSimulating Then

            ' The heater goes to zero before the chamber is sealed, in the same order as
            ' SetSafeState.
            CanList.NamedItem("CRYOPUMP_HEATER_VOLTS").CanValue = 0.0
            CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.Seal

        End If

        ' This 3 second pause runs in simulation as well, so the step is visible there too.
        WaitAndDoEvents(3)

        ' A full run continues to StartServices; a quick run goes directly to the closing message.
        state = If(fullRegen, StateIndexes.StartServices, StateIndexes.EndMessage)

    End Sub

    Private Sub EndMessage()

        btnBack.Enabled = False
        btnNext.Enabled = True

        ' The message depends on fullRegen. Only a full run warns about the roughly 3 hour
        ' cooldown.
        tbMain.Text = "Cryopump regeneration complete." & vbCrLf & vbCrLf & _
           If(fullRegen, "The system will take about 3 hours to cool back down and condense liquid. Wait for the Cryostat Status to read 'Cold' before using the system.", "The system is ready to use. The cryopump needs to cool for 10-30 minutes before it can achieve high vacuum.") & vbCrLf & vbCrLf & _
            "Press Next to exit."
        WaitForBackOrNext(-1, -1)

    End Sub

    Protected Overrides Sub InitializeVariables()

        ' The base values are set first, then replaced with this wizard's icon, window titles and
        ' option texts.
        MyBase.InitializeVariables()

        myIcon = My.Resources.Vacuum
        normalWindowText = "Regenerate DynaCool Cryopump"
        simulatingWindowText = "Simulate Regenerate DynaCool Cryopump"
        normalOptionText = "Regenerate Cryopump"
        simulatingOptionText = "Simulate Regeneration of Cryopump"

        ' Built with String.Format from the option texts assigned just above, so those assignments
        ' must come before this line.
        initInstructions = "This wizard will guide you through the process of regenerating the DynaCool cryopump." & _
         vbCrLf & vbCrLf & _
         String.Format("Select '{0}' to perform the actual regeneration. Select '{1}' in order to rehearse the operation without actually regenerating the cryopump.", normalOptionText, simulatingOptionText)

        ' Tells the user that aborting leaves the regeneration unfinished and that CryoMon is the
        ' manual fallback.
        abortText = "Are you sure you want to abort?" & vbCr & vbCr & _
            "You will need to start this program over again or finish" & vbCr & _
            "the cryopump regeneration manually using CryoMon."

    End Sub

    Protected Overrides Sub SetSafeState()

        ' Both writes share one Try. If the heater write throws, the seal command is skipped, and
        ' the exception is discarded so that putting the system in a safe state never raises.
        Try
            ' set heater voltage to zero first so pump won't seal until cryopump is cold
            CanList.NamedItem("CRYOPUMP_HEATER_VOLTS").CanValue = 0.0
            CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.Seal

        Catch ex As Exception


        End Try


    End Sub


End Class
