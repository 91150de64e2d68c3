Public Class WizardForm
    'Handle at least the following states:
    'Next proceeds to the next state.
    'Back returns to the previous state.
    'Abort displays a message asking to confirm when confirmation is required. If confirmed, the system is returned to a safe state and the wizard exits. If not confirmed, there is no effect.


    'Various events and responses
    Private started As Boolean = False
    Protected nextRequested As Boolean = False
    Protected backRequested As Boolean = False
    Protected abortRequested As Boolean = False
    Protected utilityPressed As Boolean = False
    Protected confirmAbort As Boolean = False
    Protected state As Integer
    Protected errorString As String
    Protected waitDone As Boolean = False
    Protected notSimulating As Boolean = True
    Protected UtilityButtonRoutine As UtilityButtonDelegate
    Protected CanList As New CanVarList


    'CAN node ids
    Protected Const CRYO_NODE_ID As Integer = 5
    Protected Const TCM_NODE_ID As Integer = 3
    Protected Const VACUUM_GAUGE_NODE_ID As Integer = 13

    'The services to be stopped
    Private TemperatureService As New System.ServiceProcess.ServiceController("DynacoolTempCtrl")
    Private MagnetService As New System.ServiceProcess.ServiceController("DynacoolMagnetCtrl")
    Private CryostatService As New System.ServiceProcess.ServiceController("DynacoolCryostatCtrl")
    'Ability to start a service programmatically
    Private Const ERROR_ACCESS_DENIED As Integer = 5

    'Instructions for  states
    Protected initInstructions As String = "Initialization instructions"

    'The following strings are meant to be replaced in derived versions of the form
    Protected normalWindowText As String = "Window Text"
    Protected simulatingWindowText As String = "Simulating Window Text"

    Protected normalOptionText As String = "Normal wizard"
    Protected simulatingOptionText As String = "Simulate wizard"
    Protected abortText As String = "Abort text"

    'The icon that is displayed in the window
    Protected myIcon As Icon

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Run initialization code
        InitializeVariables()

        'Initialize the UI
        If Not myIcon Is Nothing Then
            Me.Icon = myIcon
        End If


        Me.Text = normalWindowText

        'Initially invisible items
        gbRadio.Visible = False
        pbMain.Visible = False

        'Start the state machine
        startTimer.Enabled = True

        'Set the number of attempts to use CAN
        Dim q As QdCan = QdCan.Instance()
        ' This is set on the shared QdCan instance, so it applies to all CAN access from this
        ' process.
        q.attempts = 3

        ' The timer tick runs on this same UI thread, so it cannot fire before the list below is
        ' loaded.
        LoadCanVarList()
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' Only the window's close button is turned into an abort. The close caused by
        ' Application.Exit has a different reason and is not cancelled.
        If e.CloseReason = CloseReason.UserClosing Then
            'User pressed the X button to close this form
            'Cancel the close event
            e.Cancel = True

            'Request abort
            abortRequested = True

        End If

    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        'Next button was clicked
        nextRequested = True
    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        'Back button was clicked
        backRequested = True
    End Sub
    Private Sub btnAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbort.Click
        'Abort button was clicked
        abortRequested = True
    End Sub

    Private Sub btnUtility_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUtility.Click
        utilityPressed = True
    End Sub

    ''' <summary>
    ''' Load enables this timer so the state machine starts only after Load has returned. Disabling
    ''' it first means the machine is entered once.
    ''' </summary>
    Private Sub startTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles startTimer.Tick
        'Disable the timer
        startTimer.Enabled = False
        RunStateMachine()
    End Sub

    Private Sub waitTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles waitTimer.Tick
        'Disable the timer
        waitTimer.Enabled = False
        waitDone = True
    End Sub

    ''' <summary>
    ''' The states run inside this one timer tick and never return here normally. Only an exception
    ''' ends the loop, and the Finally always exits the application. AbortException puts the
    ''' hardware in the safe state. StopException and CANException go to ErrorState, which calls
    ''' SetSafeState itself. ExitException ends without calling SetSafeState.
    ''' </summary>
    Private Sub RunStateMachine()
        Try

            While True

                'Run the current state
                ChooseState()

            End While

        Catch ex As AbortException
            'Handle abort
            SetSafeState()

        Catch ex As StopException
            errorString = ex.Message
            Try
                ' ErrorState pumps events, so closing the window there raises AbortException with
                ' no dialog because confirmAbort is False. It is swallowed here so the Finally
                ' still exits.
                ErrorState()
            Catch exAbort As AbortException
            End Try

        Catch ex As CANException
            errorString = "CAN Error: " & ex.Message
            Try
                ErrorState()
            Catch exAbort As AbortException
            End Try

        Catch ex As ExitException
            'do nothing;

        Finally
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Runs the current state. Each wizard overrides it with its own states; the base form has
    ''' none, so it ends the run.
    ''' </summary>
    Protected Overridable Sub ChooseState()
        Throw New ExitException
    End Sub

    ''' <summary>
    ''' Shows the usual shape of a state. Buttons and text are set, then WaitForBackOrNext changes
    ''' state.
    ''' </summary>
    Private Sub Template()
        'Enable navigation buttons
        btnBack.Enabled = True
        btnNext.Enabled = True

        'Initially invisible items
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""

        'Text
        SetMainTextWithNext("Text")
        MyDoEvents()


        WaitForBackOrNext()
    End Sub
    ''' <summary>
    ''' Back is disabled because this is the first state. The choice is read only after Next, and
    ''' rb1 (normal) is preselected.
    ''' </summary>
    Protected Sub Init()
        'Use this state to initialize the user interface and set any parameters not set in the form load routine
        'Disable back button
        btnBack.Enabled = False
        btnNext.Enabled = True

        'Initially invisible items
        pbMain.Visible = False

        rb1.Text = normalOptionText
        rb2.Text = simulatingOptionText
        rb1.Select()
        rb1.Checked = True
        gbRadio.Visible = True
        tbUpdate.Text = ""

        SetMainTextWithNext(initInstructions)
        MyDoEvents()

        WaitForBackOrNext()

        ' notSimulating decides whether StopServices and StartServices touch the real services.
        If rb1.Checked Then
            notSimulating = True
            Me.Text = normalWindowText
        Else
            notSimulating = False
            Me.Text = simulatingWindowText
        End If

        MyDoEvents()

    End Sub

    Protected Sub StopServices()
        'Stops temperature control, magnet control, and cryostat services
        Dim IsAdmin As Boolean = False

        'If this service is stopped, make sure the system can't reach the unsafe configuration
        confirmAbort = True

        btnBack.Enabled = False
        btnNext.Enabled = False

        'Initially invisible items
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""

        tbMain.Text = "Stopping temperature, magnet, and cryostat services."

        AppendWait()
        MyDoEvents()

        'If simulating don't worry about stopping services.
        'Otherwise, stop the services then wait until none are running
        If notSimulating Then
            Try
                'First try using ServiceController
                TemperatureService.Refresh()
                ' Only a service that is already Running is stopped; other states are left as they
                ' are.
                If TemperatureService.Status = ServiceProcess.ServiceControllerStatus.Running Then TemperatureService.Stop()
                MagnetService.Refresh()
                If MagnetService.Status = ServiceProcess.ServiceControllerStatus.Running Then MagnetService.Stop()
                CryostatService.Refresh()
                If CryostatService.Status = ServiceProcess.ServiceControllerStatus.Running Then CryostatService.Stop()

            Catch x As InvalidOperationException
                'This may mean this program does not have permission to stop services
                'Check whether this is indeed the problem
                Dim y As System.ComponentModel.Win32Exception = x.InnerException

                ' Without permission the user is asked to stop the services by hand. The wait
                ' below then has no timeout, and only Abort ends it.
                If y.NativeErrorCode = ERROR_ACCESS_DENIED Then
                    IsAdmin = True
                    tbMain.Text = MakeServiceProblemMessage(False)
                    MyDoEvents()

                Else
                    Throw New StopException("Failed to stop services.")


                End If
            End Try

            'Sleep for two seconds to make sure the OS has registered the requests and that the services stopped
            WaitAndDoEvents(2)

            'Set a timer so that the user can't possibly get stuck

            'Wait for the services to stop
            waitDone = False
            ' A one-shot timeout of 10 s that starts after the 2 s pause. waitTimer_Tick sets
            ' waitDone.
            waitTimer.Interval = 10000
            waitTimer.Enabled = True
            'Taking out magnet service since it's a pain and may not be running
            While TemperatureService.Status <> ServiceProcess.ServiceControllerStatus.Stopped Or _
            CryostatService.Status <> ServiceProcess.ServiceControllerStatus.Stopped

                ' Status is cached by ServiceController, so it must be refreshed for the loop
                ' condition to change.
                TemperatureService.Refresh()
                CryostatService.Refresh()

                'Sleep for 1 seconds
                WaitAndDoEvents(1)

                'Could not stop one of the services
                If waitDone And Not IsAdmin Then
                    Throw New StopException("Failed to stop services.")

                End If

            End While

            ' This advances the state directly, without waiting for Next.
            state += 1

        Else
            ' When simulating, no service is touched; the pause only mimics the delay.
            WaitAndDoEvents(5)
            state += 1
        End If

    End Sub

    Protected Sub StartServices()
        'Starts temperature control, magnet, and cryostat services
        Dim IsAdmin As Boolean = False
        btnBack.Enabled = False
        btnNext.Enabled = False

        'Initially invisible items
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""

        tbMain.Text = "Starting temperature, magnet, and cryostat services."
        AppendWait()
        MyDoEvents()

        'If simulating don't worry about starting services.
        'Otherwise, start the services then wait until they acknowledge
        If notSimulating Then
            Try
                TemperatureService.Start()
                MagnetService.Start()
                CryostatService.Start()
            Catch x As Exception
                'This may mean this program does not have permission to start services
                'Check whether this is indeed the problem
                'Even if you are not running under Admin, if you disable the UAC,
                'when you click on the control panel to start the service, Windows
                'asks if you're sure you want to start the service. The dialog the OS
                'pops up contains a checkbox which says
                ' "Do not ask me this again for services except x" where x
                'is the service you are currently trying to start/stop.
                'This will automate starting and stopping of services,
                'period.
                Dim y As System.ComponentModel.Win32Exception = x.InnerException
                ' As in StopServices, without permission there is no timeout, and the user starts
                ' the services by hand.
                If y.NativeErrorCode = ERROR_ACCESS_DENIED Then
                    IsAdmin = True

                    tbMain.Text = MakeServiceProblemMessage(True)

                    MyDoEvents()

                Else
                    Throw New StopException("Failed to start services.")


                End If
            End Try

            'Sleep for two seconds to make sure the OS has registered the requests and that the services started
            WaitAndDoEvents(2)

            'Set a timer so that the user can't possibly get stuck

            'Wait for the services to start
            waitDone = False
            'Taking out magnet again
            waitTimer.Interval = 10000
            waitTimer.Enabled = True

            ' Only the temperature and cryostat services are waited on.
            While TemperatureService.Status <> ServiceProcess.ServiceControllerStatus.Running Or _
            CryostatService.Status <> ServiceProcess.ServiceControllerStatus.Running

                TemperatureService.Refresh()
                CryostatService.Refresh()

                'Sleep for 1 seconds
                WaitAndDoEvents(1)

                'Could not start one of the services
                If waitDone And Not IsAdmin Then
                    Throw New StopException("Failed to start services.")

                End If

            End While

            state += 1

        Else
            WaitAndDoEvents(5)
            state += 1

        End If

    End Sub

    Protected Sub ErrorState()
        'Shows the error message stored in errorString and only allows exit.

        confirmAbort = False
        ' Abort is disabled as well, so Next is the only way out of this state.
        btnBack.Enabled = False
        btnNext.Enabled = False
        btnAbort.Enabled = False

        'Initially invisible items
        pbMain.Visible = False
        gbRadio.Visible = False
        tbUpdate.Text = ""

        tbMain.Text = "An error was encountered. Fix the error and run the program again or contact PelroZo Service for assistance." & vbCrLf & vbCrLf & errorString & vbCrLf & vbCrLf & "Press Next to exit."
        MyDoEvents()
        ' Called after the message is shown, so the user sees the error even if the hardware
        ' writes are slow.
        SetSafeState()
        btnNext.Enabled = True
        MyDoEvents()
        ' After Next, the state returns and RunStateMachine's Finally exits the application.
        WaitForBackOrNext()

    End Sub


    ' Can variables are listed with their physical can address.
    Protected Overridable Sub LoadCanVarList()
        'Clear the list
        CanList.Clear()

        CanList.Add("BLOCK_TEMPERATURE", TCM_NODE_ID, 24866, 2, TCanType.F32, TCanAttr.RO)
        CanList.Add("NECK_TEMPERATURE", TCM_NODE_ID, 24865, 2, TCanType.F32, TCanAttr.RO)
        CanList.Add("UPPER_NECK_TEMPERATURE", TCM_NODE_ID, 24867, 2, TCanType.F32, TCanAttr.RO)
        CanList.Add("TCM_RESET", TCM_NODE_ID, 24575, 1, TCanType.U32, TCanAttr.WO)

        ' These three entries share a node and number and differ only in the next argument; the
        ' NECK and UPPER_NECK groups follow the same pattern.
        CanList.Add("BLOCK_EXCITATION_MODE", TCM_NODE_ID, 24834, 1, TCanType.U8, TCanAttr.RW)
        CanList.Add("BLOCK_BRIDGE_MODE", TCM_NODE_ID, 24834, 2, TCanType.U8, TCanAttr.RW)
        CanList.Add("BLOCK_EXCITATION_UVOLTS", TCM_NODE_ID, 24834, 3, TCanType.F32, TCanAttr.RW)
        CanList.Add("NECK_EXCITATION_MODE", TCM_NODE_ID, 24833, 1, TCanType.U8, TCanAttr.RW)
        CanList.Add("NECK_BRIDGE_MODE", TCM_NODE_ID, 24833, 2, TCanType.U8, TCanAttr.RW)
        CanList.Add("NECK_EXCITATION_UVOLTS", TCM_NODE_ID, 24833, 3, TCanType.F32, TCanAttr.RW)
        CanList.Add("UPPER_NECK_EXCITATION_MODE", TCM_NODE_ID, 24835, 1, TCanType.U8, TCanAttr.RW)
        CanList.Add("UPPER_NECK_BRIDGE_MODE", TCM_NODE_ID, 24835, 2, TCanType.U8, TCanAttr.RW)
        CanList.Add("UPPER_NECK_EXCITATION_UVOLTS", TCM_NODE_ID, 24835, 3, TCanType.F32, TCanAttr.RW)

        CanList.Add("HEARTBEAT_TIMEOUT_SET", CRYO_NODE_ID, 24597, 2, TCanType.S32, TCanAttr.RW)
        CanList.Add("CRYO_FLOW_READBACK", CRYO_NODE_ID, 24609, 4, TCanType.F32, TCanAttr.RO)
        CanList.Add("CRYO_MFC_ENGAGE", CRYO_NODE_ID, 24608, 4, TCanType.U8, TCanAttr.WO)
        CanList.Add("CRYO_MFC_DIRECT_SET", CRYO_NODE_ID, 24608, 5, TCanType.F32, TCanAttr.WO)
        CanList.Add("CRYO_MFC_FLOW_TARGET", CRYO_NODE_ID, 24608, 6, TCanType.F32, TCanAttr.RO)
        CanList.Add("CIRCULATION_LOOP_STATE", CRYO_NODE_ID, 24640, 1, TCanType.U8, TCanAttr.RW)

        CanList.Add("CRYO_HE_VENT_VALVE", CRYO_NODE_ID, 25088, 1, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_FLUSH_VALVE", CRYO_NODE_ID, 25088, 2, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_BYPASS_VALVE", CRYO_NODE_ID, 25088, 3, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_FILL_VALVE", CRYO_NODE_ID, 25088, 4, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_RECIRCULATE_VALVE", CRYO_NODE_ID, 25088, 5, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_AIR_VENT_VALVE", CRYO_NODE_ID, 25088, 6, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_ISOLATION_VALVE", CRYO_NODE_ID, 25088, 11, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_CASE_VALVE", CRYO_NODE_ID, 25088, 12, TCanType.U8, TCanAttr.RW)
        CanList.Add("CIRC_PUMP_SWITCH", CRYO_NODE_ID, 25600, 1, TCanType.U8, TCanAttr.RW)

        CanList.Add("SECOND_STAGE_TEMP_EXECUTE", CRYO_NODE_ID, 24656, 6, TCanType.U8, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_HEATER_PCT", CRYO_NODE_ID, 24704, 1, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_HEATER_POWER", CRYO_NODE_ID, 24659, 4, TCanType.F32, TCanAttr.RW)
        CanList.Add("SECOND_STAGE_TEMP_TARGET", CRYO_NODE_ID, 24656, 1, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_TEMP_BAND", CRYO_NODE_ID, 24656, 2, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_UPPER_BAND_LIM", CRYO_NODE_ID, 24656, 3, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_LOWER_BAND_LIM", CRYO_NODE_ID, 24656, 4, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_CONTROL_MODE", CRYO_NODE_ID, 24656, 5, TCanType.U8, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_TEMP_TARGET_READ", CRYO_NODE_ID, 24657, 1, TCanType.F32, TCanAttr.RO)

        CanList.Add("EXHAUST_FLOW", CRYO_NODE_ID, 25344, 2, TCanType.F32, TCanAttr.RO)
        CanList.Add("DUMP_PRESSURE", CRYO_NODE_ID, 25344, 3, TCanType.F32, TCanAttr.RO)
        CanList.Add("ANNULUS_PRESSURE", CRYO_NODE_ID, 25344, 4, TCanType.F32, TCanAttr.RO)

        CanList.Add("CHAMBER_COMMAND", CRYO_NODE_ID, 24592, 1, TCanType.U8, TCanAttr.RW)
        CanList.Add("LEVEL_CONTROL_EXECUTE", CRYO_NODE_ID, 24688, 6, TCanType.U8, TCanAttr.WO)
        CanList.Add("IMPEDANCE_HEATER_POWER", CRYO_NODE_ID, 24692, 4, TCanType.F32, TCanAttr.RW)
        CanList.Add("CRYOPUMP_HEATER_VOLTS", CRYO_NODE_ID, 24723, 3, TCanType.F32, TCanAttr.RW)
        CanList.Add("CHAMBER_PRESSURE", VACUUM_GAUGE_NODE_ID, 24576, 1, TCanType.F32, TCanAttr.RO)

        CanList.Add("CRYO_HIVAC_VALVE_OPEN_CLOSE", CRYO_NODE_ID, 25856, 1, TCanType.U8, TCanAttr.WO)

    End Sub

    ''' <summary>
    ''' Best effort: any failure is swallowed so abort and error handling still reach
    ''' Application.Exit. An override should keep that behaviour.
    ''' </summary>
    Protected Overridable Sub SetSafeState()
        Try
            Const SAFE_HEATER_POWER As Double = 0.7
            ' The heater power is written before the loop is sealed. If this write fails, the seal
            ' is not attempted either.
            CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = SAFE_HEATER_POWER
            'Send the device to Seal circulation loop
            CanList.NamedItem("CIRCULATION_LOOP_STATE").CanValue = TCirculationLoopSettings.SealCircLoop
        Catch ex As Exception
            'ignore errors, make best attempt.
        End Try
    End Sub

    Protected Sub SetFlow(ByVal flowRateSCCM)

        Try
            ' The MFC is disengaged before the direct setpoint is written. A CAN error here is
            ' ignored, but one from the direct set propagates to RunStateMachine.
            CanList.NamedItem("CRYO_MFC_ENGAGE").CanValue = 0
        Catch ex As CANException
            'Likely already 0
        End Try
        CanList.NamedItem("CRYO_MFC_DIRECT_SET").CanValue = flowRateSCCM

    End Sub
    Protected Sub SetMainTextWithNext(ByVal s As String)
        tbMain.Text = s & vbCrLf & vbCrLf & "Press Next to continue."
    End Sub

    Protected Sub AppendNext()
        tbMain.Text &= vbCrLf & vbCrLf & "Press Next to continue."
    End Sub
    Protected Sub AppendWait()
        tbMain.Text &= vbCrLf & vbCrLf & "Please wait..."
    End Sub

    ''' <summary>
    ''' A value of -1 means step by one, so state -1 cannot be targeted explicitly. If both requests
    ''' are pending, Next wins and the Back request stays set.
    ''' </summary>
    Protected Function TestBackOrNext(Optional ByVal backState As Integer = -1, Optional ByVal nextState As Integer = -1) As Direction
        'Tests whether the back or next buttons are pushed. If so, sets state, resets requests, and returns backwards or forwards, respectively.
        'If neither button is pushed, returns stationary
        If nextRequested Then
            'Reset the request
            nextRequested = False
            'Advance to next state
            If nextState = -1 Then
                state += 1
            Else
                state = nextState
            End If
            Return Direction.Forward
        ElseIf backRequested Then
            'Reset the request
            backRequested = False
            If backState = -1 Then
                'Go back to the previous state
                state -= 1
            Else
                state = backState
            End If
            Return Direction.Back
        Else
            Return Direction.Stationary
        End If
    End Function
    ''' <summary>
    ''' Blocks until a direction is chosen, never returning Stationary. Abort can still end it
    ''' through MyDoEvents.
    ''' </summary>
    Protected Function WaitForBackOrNext(Optional ByVal backState As Integer = -1, Optional ByVal nextState As Integer = -1) As Direction
        'Waits until Back or Next is pushed and changes state accordingly. Checks Abort after DoEvents.
        'Returns direction of change
        Dim q As Direction
        'Wait for stationary response
        Do

            ' The state is tested before events are pumped. A click seen during the pump is acted
            ' on in the next 100 ms round.
            q = TestBackOrNext(backState, nextState)
            MyDoEvents()
            Threading.Thread.Sleep(100)

        Loop Until Not q = Direction.Stationary
        Return q
    End Function

    Protected Sub WaitAndDoEvents(ByVal WaitTimeSeconds As Integer)

        ' VB's / is floating division, so 2 seconds gives 20 rounds of 100 ms plus event time.
        ' Zero or a negative value skips the wait.
        For i As Integer = 1 To WaitTimeSeconds * 1000 / 100
            MyDoEvents()
            Threading.Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' Button clicks only set flags, so Abort and Utility take effect only when a state calls this.
    ''' A state that loops without calling it cannot be aborted.
    ''' </summary>
    Protected Sub MyDoEvents()
        Application.DoEvents()

        If utilityPressed Then
            utilityPressed = False
            If Not UtilityButtonRoutine Is Nothing Then
                ' Runs inside the current state's event pump, so it can raise AbortException or
                ' CANException into that state.
                UtilityButtonRoutine()
            End If
        End If

        If abortRequested Then
            'Reset the request
            abortRequested = False
            If confirmAbort Then
                ' Cancel is the default button, so pressing Enter keeps the wizard running.
                If MessageBox.Show(Me, abortText, "Abort?", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2, CType(16, MessageBoxOptions)) = DialogResult.OK Then
                    ' Unwinds out of whatever state is running, straight to RunStateMachine.
                    Throw New AbortException()
                End If
            Else
                Throw New AbortException()
            End If
        End If

    End Sub

    Protected Overridable Sub InitializeVariables()
        state = 0


    End Sub

    Private Function MakeServiceProblemMessage(ByVal starting As Boolean) As String
        Dim temp1, temp2 As String
        If starting Then
            temp1 = "start"
            temp2 = "started"
        Else
            temp1 = "stop"
            temp2 = "stopped"
        End If
        ' The first sentence always says "stop and start"; only the instruction word and the
        ' closing verb change.
        Return "This program does not have permission to stop and start services. Run ServiceControl.exe as administrator and use that program to " & temp1 _
& " all services. ServiceControl.exe is located at" & vbCrLf & "C:\QdDynacool\Tools\." _
& vbCrLf & vbCrLf & "The wizard will continue when you have " & temp2 & " the services."
    End Function


    Protected Enum Direction
        Stationary
        Back
        Forward
    End Enum
    
    'These constants were taken directly from the TCM manual
    Public Enum TBridgeExcitationMode
        ConstantVoltage = 0
        ConstantCurrent = 1
    End Enum

    ''' <summary>
    ''' There are no explicit values, so the numbers follow declaration order from 0. Reordering
    ''' changes what is written.
    ''' </summary>
    Public Enum TBridgeMode
        Uninitialized
        Idle
        Reset
        GainCal
        Normal
        Diag
        OffsetCal
        LeadResCal
        HeaterMode
    End Enum

    Protected Enum TChamberGasSettings
        Seal
        Purge
        VentAndSeal
        PumpContinuous
        VentContinuous
        PumpHivac
    End Enum


    ''' <summary>
    ''' SealCircLoop is 0 and is written to CIRCULATION_LOOP_STATE in SetSafeState, so the order
    ''' matters.
    ''' </summary>
    Protected Enum TCirculationLoopSettings
        SealCircLoop
        FillCircLoop
        VentCircLoop
        PumpCircLoop
        CirculateCircLoop
    End Enum

    Protected Delegate Sub UtilityButtonDelegate()


    Public Class AbortException
        Inherits ApplicationException
        Public Sub New()
            MyBase.New("Abort requested")
        End Sub
    End Class
    Public Class StopException
        Inherits ApplicationException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(ByVal message As String, ByRef innerEx As Exception)
            MyBase.New(message, innerEx)
        End Sub
    End Class

    ''' <summary>
    ''' Caught silently by RunStateMachine, so it exits without calling SetSafeState.
    ''' </summary>
    Public Class ExitException
        Inherits ApplicationException

    End Class

End Class
