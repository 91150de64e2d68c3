Imports System.Xml
Imports System.IO
Imports System.Xml.Serialization
Imports System.Text.RegularExpressions
Imports System.Threading.Thread
Imports System.Math
Imports ThermCal.LocalQDInstrumentClasses

Public Class MainFrm

    'Local module variables
    Dim cd As CalibrationData
    Dim savedState As CalibrationData.StateIndexes
    Const DEFAULT_STARTING_STATE As CalibrationData.StateIndexes = CalibrationData.StateIndexes.SetupCalibrationAndChooseStartingState
    Dim IniFileFromCommandLine As String = ""

    'GUI simulation specific items
    Dim GUISimulationItems As New List(Of String)
    Dim SimulatingGUI As Boolean = False

    'Error handling
    Dim errorString As String

    'User input handling
    Dim nextRequested As Boolean = False
    Dim backRequested As Boolean = False
    Dim abortRequested As Boolean = False
    Dim timeoutReached As Boolean = False
    Dim waitReached As Boolean = False

    'MultiVu update variables
    Dim runUpdate As Boolean = False
    Dim TemperatureFromMVU As Double ' Kelvin, full precision
    Dim FieldFromMultiVu As Double ' Oe, full precision
    Dim TemperatureStatusFromMVU As String
    Dim FieldStatusFromMultiVu As String

    ' Display formats
    Const T_FORMAT As String = "0.00"
    Const H_FORMAT As String = "0.0"
    Const PCT_FORMAT As String = "0.00"

    Private Const ERROR_ACCESS_DENIED As Integer = 5

    Private Sub MainFrm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load


        'Set the window icon
        Me.Icon = My.Resources.Thermometer_Snowflake

        'Set up MultiVu communications
        QdCan.Instance(False).numberOfAttempts = 5
        ' The SROM pumps messages through this while it waits up to 10 s for ready.
        QDSROM.SROMComm.Instance().MyDoEventsMethod = AddressOf Application.DoEvents

        'Initialize the calibration data
        cd = New CalibrationData
        cd.SetInternalVariables()

        'Look for command line switches
        Dim args() As String
        args = System.Environment.GetCommandLineArgs

        'Look for the IniFile and GUIFile switches
        Dim m As Match
        ' Each argument is matched anywhere in its text. For example, "-IniFile:C:\cal\run.xml"
        ' gives "C:\cal\run.xml". The IniFile pattern runs to the last "xml" in the argument, in
        ' any letter case.
        For Each s As String In args
            'Look for an IniFile=xxx.xml. 
            m = Regex.Match(s, "-IniFile:.*[xX][mM][lL]")
            If m.Success Then
                IniFileFromCommandLine = Replace(m.Value, "-IniFile:", "")
            End If

            'Look for a GUIFile=xxx.XYZ
            m = Regex.Match(s, "-GUIFile:.*")
            If m.Success Then
                Dim GUIFile As String = Replace(m.Value, "-GUIFile:", "")
                If File.Exists(GUIFile) Then
                    SimulatingGUI = True
                    ' Each line of the GUI file becomes one scripted step, consumed in order by
                    ' GetGUISimulationRequest.
                    Dim lines() As String = File.ReadAllLines(GUIFile)
                    For Each line In lines
                        GUISimulationItems.Add(line)
                    Next
                End If
            End If
        Next

        'Start the state machine
        startTimer.Enabled = True

    End Sub

    Private Sub startTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles startTimer.Tick
        ' Disabled first so the machine is started only once.
        startTimer.Enabled = False
        RunStateMachine()
    End Sub

    ''' <summary>
    ''' Runs the states until one of them ends the run by an exception. An abort puts the
    ''' instrument in the safe state; a stop or any other error shows the error screen, which waits
    ''' for Next. The application exits in every case.
    ''' </summary>
    Private Sub RunStateMachine()
        Try
            While True
                ChooseState()
            End While

        Catch ex As AbortException
            SetSafeState()

        Catch ex As ExitException
            'do nothing

        Catch ex As Exception
            If TypeOf ex Is StopException Or TypeOf ex Is Thermometer.ThermometerException Then
                errorString = ex.Message
            ElseIf TypeOf ex Is CANException Then
                errorString = "CAN Error: " & ex.Message
            Else
                errorString = UnexpectedExceptionMessage(ex)
            End If
            WriteMessageToLog(errorString)
            Try
                ' Closing the window here is an abort request, which ends the error screen.
                ErrorState()
            Catch exAbort As AbortException
            End Try

        Finally
            Application.Exit()
        End Try
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A user close becomes an abort request, so it goes through the same confirmation and
        ' AbortException path. Other close reasons are not intercepted.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            abortRequested = True
        End If
    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        nextRequested = True
    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        backRequested = True
    End Sub

    Private Sub btnAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbort.Click
        abortRequested = True
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click

        Dim fn As String = GetXMLFilenameFromUser()
        If fn <> "" Then
            ReadStateFromFile(fn)
        End If

    End Sub

    Private Sub timeoutTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timeoutTimer.Tick
        timeoutReached = True
        timeoutTimer.Stop()
    End Sub

    Private Sub waitTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles waitTimer.Tick
        waitReached = True
        waitTimer.Stop()
    End Sub

    Private Sub multiVuReadTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles multiVuReadTimer.Tick
        ' Fires every 1000 ms. With runUpdate off the worker does nothing, and the completion
        ' handler hides the readout.
        If Not UpdateTextWorker.IsBusy Then
            UpdateTextWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' This runs on a worker thread. It only fills the fields below, and the text box is written in
    ''' RunWorkerCompleted, which runs back on the UI thread. The IsBusy checks at each start keep
    ''' two reads from running at once.
    ''' </summary>
    Private Sub UpdateTextWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles UpdateTextWorker.DoWork

        If runUpdate Then
            Dim inst As LocalQDInstrument
            inst = QDInstSingleton.Instance
            Dim TStatus As QDInstrumentBase.TemperatureStatus
            Dim HStatus As QDInstrumentBase.FieldStatus
            inst.GetTemperature(TemperatureFromMVU, TStatus)
            inst.GetField(FieldFromMultiVu, HStatus)
            TemperatureStatusFromMVU = inst.TemperatureStatusString(TStatus)
            FieldStatusFromMultiVu = inst.FieldStatusString(HStatus)
        End If

    End Sub

    Private Sub UpdateTextWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles UpdateTextWorker.RunWorkerCompleted

        If runUpdate Then
            tbUpdate.Text = "Temperature: " & Format(TemperatureFromMVU, T_FORMAT) & " K, " & TemperatureStatusFromMVU _
                    & vbNewLine & "Field: " & Format(FieldFromMultiVu, H_FORMAT) & " Oe, " & FieldStatusFromMultiVu
            tbUpdate.Visible = True
        Else
            tbUpdate.Visible = False
        End If

    End Sub

    Private Sub ThermCalHelpToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ThermCalHelpToolStripMenuItem1.Click
        ShowFormAtCursor(frmHelp)
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim TheForm As New AboutBox
        TheForm.AppDetailsButton = True
        TheForm.ShowDialog(Me)
        TheForm = Nothing
    End Sub

    Private Sub btnBrowseRefTherm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseRefTherm.Click
        cd.RefTherm.CFGFileInfo.FileName = GetCFGFileFromUser(cd.RefTherm.CFGFileInfo.StartingDirectory)
        tbRefThermFileName.Text = cd.RefTherm.CFGFileInfo.FileName
        TestForDoneGettingCFGFileNames()
    End Sub

    Private Sub btnBrowseCalTherm1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseCalTherm1.Click
        cd.CalTherm1.CFGFileInfo.FileName = GetCFGFileFromUser(cd.CalTherm1.CFGFileInfo.StartingDirectory)
        tbCalTherm1FileName.Text = cd.CalTherm1.CFGFileInfo.FileName
        TestForDoneGettingCFGFileNames()
    End Sub

    Private Sub btnBrowseCalTherm2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseCalTherm2.Click
        cd.CalTherm2.CFGFileInfo.FileName = GetCFGFileFromUser(cd.CalTherm2.CFGFileInfo.StartingDirectory)
        tbCalTherm2FileName.Text = cd.CalTherm2.CFGFileInfo.FileName
        TestForDoneGettingCFGFileNames()
    End Sub

#Region "State machine"


    Private Sub ChooseState()
        'First write the state into the GUI for reference.
        tbState.Text = cd.State.ToString
        'The code here uses reflection, so each enum list item needs a matching function
        'in calibrationdata.vb, and each function must be private, have no paramters and return
        'no value.
        'This change was made on May 11, 2010 to fix the state advancement when states were 
        'changed with DoEvents.
        Try
            ' State dispatch is by name. The current StateIndexes member name is looked up as a
            ' private, parameterless, instance method of this form and invoked. Renaming either
            ' the enum member or the method, or giving the method a parameter, breaks the lookup.
            ' That failure shows up only at run time, through the MissingMethodException branch
            ' below.
            Me.GetType().InvokeMember( _
            cd.State.ToString, _
            Reflection.BindingFlags.InvokeMethod Or _
            Reflection.BindingFlags.NonPublic Or _
            Reflection.BindingFlags.Instance, _
            Nothing, _
            Me, _
            Nothing)
        Catch err As Reflection.TargetInvocationException
            ' Reflection wraps whatever the state method throws. Unwrapping it lets
            ' AbortException, StopException and ExitException reach the caller as their own types
            ' rather than as TargetInvocationException.
            Throw err.InnerException
            ' the following can occur if the state function doesn't exist
        Catch err As MissingMethodException
            ' The error screen is shown and waits for Next before ExitException ends the run. The
            ' message is therefore seen before the program stops.
            errorString = "Internal error: unsupported state."
            ErrorState()
            Throw New ExitException
        End Try
    End Sub

#Region "States Prior to Data Collection"
    ' ********************************************************
    ' Setup GUI

    'Template - copy this and rename to create a new state for the state machine.

    Private Sub Template()
        DefaultGUISetup()

        'Set Text here before calling MyDoEvents
        SetMainText("Text")

        'Follow the SetMainText with a call to MyDoEvents and then a call to WaitForBackOrNext
        MyDoEvents()
        WaitForBackOrNext()

        'Make sure that the next state gets set in the WaitForBackOrNext

    End Sub

    'PromptForIniFile
    Private Sub PromptForIniFile()
        ' A file given on the command line is used once and then cleared. Going Back later shows
        ' the prompt instead of reloading it.
        ' A file that can't be read leaves its error on the screen, with Browse.
        Dim commandLineFileFailed As Boolean = False
        If IniFileFromCommandLine <> "" And File.Exists(IniFileFromCommandLine) Then
            commandLineFileFailed = Not ReadStateFromFile(IniFileFromCommandLine)
            IniFileFromCommandLine = ""
            If Not commandLineFileFailed Then Return
        End If

        DefaultGUISetup()
        btnBrowse.Visible = True
        If Not commandLineFileFailed Then SetMainText("To start a calibration, press the 'Browse...' button and choose a ThermCal xml initialization file." & vbNewLine & vbNewLine _
                    & "To resume a previously aborted calibration, press the 'Browse...' button and select an xml file in " & vbNewLine _
                    & CalibrationData.OUTPUT_PATH_BASE & ".")
        MyDoEvents()
        WaitForBackOrNext()

        'If WaitForBackOrNext returns true, then the user selected an XML file using the browse
        'button and ReadStateFromFile called. In that process, cd.State was modified so that
        'execution will automatically proceed to the appropriate setup state.
    End Sub

    'IniFileReport
    Private Sub IniFileReport()
        DefaultGUISetup()
        btnBack.Enabled = True
        btnNext.Enabled = True

        Dim s As String = ""

        'We're starting fresh here, so a report should be shown and that's it.
        If savedState <> CalibrationData.StateIndexes.SetupCalibrationAndChooseStartingState Then 'Indicates a restart
            s = " the program will attempt to resume a previously started calibration."
        Else
            'Temperature and field calibration/verification steps

            If cd.TCal.RunProcedure Then
                s = s & vbNewLine & "Temperature Calibration"
            End If
            If cd.TVer.RunProcedure Then
                s = s & vbNewLine & "Temperature Verification"
            End If

            If cd.MRCal.RunProcedure Then
                s = s & vbNewLine & "Magneto-resistance Calibration"
            End If
            If cd.MRVer.RunProcedure Then
                s = s & vbNewLine & "Magneto-resistance Verification"
            End If

            ' With no procedure selected, Next stays disabled so the run cannot go on with nothing
            ' to do.
            If s = "" Then
                s = ", no calibration or verification procedures will be performed. Please go back and select a different ThermCal xml initialization file."
                btnNext.Enabled = False
            Else
                s = ", the following procedures will be performed: " & vbNewLine & s
            End If
            s = s & vbNewLine & cd.GUISettings.InitialInstructions
        End If

        SetMainTextWithNext("Based on the settings in " & cd.StartFile & s)
        MyDoEvents()
        WaitForBackOrNext()

    End Sub

    'GetCFGFileNames
    Private Sub GetCFGFileNames()
        Dim cfg As Thermometer.CFGFileInfoClass
        Dim n As Int16 = 0

        'Test to see if user input is required.
        If cd.RefTherm.CFGFileInfo.PromptUserForFile Then
            n += 1
        End If

        If cd.CalTherm1.CFGFileInfo.PromptUserForFile Then
            n += 1
        End If

        If cd.CalTherm2.CFGFileInfo.PromptUserForFile Then
            n += 1
        End If

        'No prompts required, continue to next state - because we haven't done anything, a
        'reverse in the state machine will take us back to the initialization file selection stage.
        If n = 0 Then
            cd.State += 1
            Return
        End If

        'User input is required.
        'Create a common GUI form and set the property settings as needed for the thermometers
        'requiring user input here
        DefaultGUISetup()
        btnBack.Enabled = True

        'Reference thermometer
        cfg = cd.RefTherm.CFGFileInfo
        If cfg.PromptUserForFile Then
            lblRefThermFile.Visible = True
            lblRefThermFile.Text = cfg.Prompt
            tbRefThermFileName.Visible = True
            btnBrowseRefTherm.Visible = True
        End If

        'Cal therm 1
        cfg = cd.CalTherm1.CFGFileInfo
        If cfg.PromptUserForFile Then
            lblCalTherm1File.Visible = True
            lblCalTherm1File.Text = cfg.Prompt
            tbCalTherm1FileName.Visible = True
            btnBrowseCalTherm1.Visible = True
        End If

        'Cals therm 2
        cfg = cd.CalTherm2.CFGFileInfo
        If cfg.PromptUserForFile Then
            lblCalTherm2File.Visible = True
            lblCalTherm2File.Text = cfg.Prompt
            tbCalTherm2FileName.Visible = True
            btnBrowseCalTherm2.Visible = True
        End If

        SetMainText(cd.GUISettings.CFGFileInputInstructions & vbNewLine & vbNewLine _
                & "When you are finished selecting files, press Next to continue.")
        MyDoEvents()
        WaitForBackOrNext()

    End Sub

    'GetSerialNumbers
    Private Sub GetSerialNumbers()

        Dim numberOfControls As Int16

        DefaultGUISetup()

        'Stop early if neither thermometer is to be calibrated
        If Not cd.CalTherm1.Enabled And Not cd.CalTherm2.Enabled Then
            btnBack.Enabled = True
            SetMainText("No thermometers are selected to be calibrated. Please go back and select a different ThermCal xml initialization file.")
            MyDoEvents()
            ' Back goes to PromptForIniFile, whatever state precedes this one.
            WaitForBackOrNext(backState:=CalibrationData.StateIndexes.PromptForIniFile)
            Return
        End If

        'Use the existing serial numbers if this is a restart.
        'Revision made on Nov 10, 2010 to handle presetting textboxes with serial numbers for the
        'initial calibration run.
        'Revision made on Jan 19, 2011 to handle python presetting of serial numbers
        If savedState <> CalibrationData.StateIndexes.SetupCalibrationAndChooseStartingState Then

            Dim s As String = "The program will resume the calibration for the following item(s):" & vbNewLine
            If cd.CalTherm1.Enabled Then
                s = s & cd.CalTherm1.SerialNumberInfo.SerialNumber & vbNewLine
            End If

            If cd.CalTherm2.Enabled Then
                s = s & cd.CalTherm2.SerialNumberInfo.SerialNumber
            End If

            btnNext.Enabled = True
            btnBack.Enabled = True
            SetMainTextWithNext(s)
            MyDoEvents()
            WaitForBackOrNext()
            Return

        End If
        SetMainTextWithWait("Reading reference thermometer serial number.")
        WaitAndDoEvents(cd.MinTextDisplayTime_sec)

        'Read reference therm serial number
        If Not cd.SimulateAll Then
            cd.RefTherm.ReadSerialNumber()
        End If

        'Read the calibration thermometer serial numbers.
        'look at the source (GUI is the only preset option with plans to add more for future string box unpopulations)
        'If this is set as a GUI variable, then the serial number should have been preset from python on the initial GUI run
        numberOfControls = 0
        ' Serial numbers are read from hardware only for thermometers whose source is not GUI.
        ' GUI-sourced numbers are typed in, or set by a script line, on the next screen.
        If cd.CalTherm1.Enabled And cd.CalTherm1.SerialNumberInfo.Source <> Thermometer.SerialNumberInfoClass.Sources.GUI Then
            numberOfControls += 1
        End If
        If cd.CalTherm2.Enabled And cd.CalTherm2.SerialNumberInfo.Source <> Thermometer.SerialNumberInfoClass.Sources.GUI Then
            numberOfControls += 1
        End If

        If numberOfControls > 0 Then
            SetMainTextWithWait("Reading calibration thermometer serial number(s).")
            WaitAndDoEvents(cd.MinTextDisplayTime_sec)

            If cd.CalTherm1.Enabled And cd.CalTherm1.SerialNumberInfo.Source <> Thermometer.SerialNumberInfoClass.Sources.GUI Then
                If Not cd.SimulateAll Then
                    cd.CalTherm1.ReadSerialNumber()
                End If
            End If

            If cd.CalTherm2.Enabled And cd.CalTherm2.SerialNumberInfo.Source <> Thermometer.SerialNumberInfoClass.Sources.GUI Then
                If Not cd.SimulateAll Then
                    cd.CalTherm2.ReadSerialNumber()
                End If
            End If

        End If

        'Test to see if user input is required.  If only one thermometer is being calibrated,
        'input will be required only if it can't be read from the instrument.  If both
        'thermometers are being calibrated, input will be required if either therm's serial
        'number can't be read from the instrument.
        numberOfControls = 0
        If cd.CalTherm1.Enabled And cd.CalTherm1.SerialNumberInfo.Source = Thermometer.SerialNumberInfoClass.Sources.GUI Then
            lblPrompt1.Text = cd.CalTherm1.SerialNumberInfo.Prompt
            lblPrompt1.Visible = True
            tbInput1.Text = ""
            tbInput1.Visible = True
            numberOfControls = numberOfControls + 1
        End If

        If cd.CalTherm2.Enabled And cd.CalTherm2.SerialNumberInfo.Source = Thermometer.SerialNumberInfoClass.Sources.GUI Then
            lblPrompt2.Text = cd.CalTherm2.SerialNumberInfo.Prompt
            lblPrompt2.Visible = True
            tbInput2.Text = ""
            tbInput2.Visible = True
            numberOfControls = numberOfControls + 1
        End If

        'If there are user input controls
        If numberOfControls > 0 Then
            btnNext.Enabled = True
            btnBack.Enabled = True
            SetMainTextWithNext(cd.GUISettings.SerialNumberInputInstructions)
            MyDoEvents()
            WaitForBackOrNext()

            'Read the GUI settings after a next button click
            If cd.CalTherm1.Enabled And cd.CalTherm1.SerialNumberInfo.Source = Thermometer.SerialNumberInfoClass.Sources.GUI Then
                ' These are copied from the text boxes after either Next or Back.
                ' VerifySerialNumbers then checks them for blanks.
                cd.CalTherm1.SerialNumberInfo.SerialNumber = tbInput1.Text
            End If

            If cd.CalTherm2.Enabled And cd.CalTherm2.SerialNumberInfo.Source = Thermometer.SerialNumberInfoClass.Sources.GUI Then
                cd.CalTherm2.SerialNumberInfo.SerialNumber = tbInput2.Text
            End If

        Else
            'If user input is not required, then we can save time by skipping the
            'GetSerialNumbers step and verify them in the next state.
            cd.State += 2
        End If

    End Sub

    'VerifySerialNumbers
    Private Sub VerifySerialNumbers()
        'Make sure that the serial number is non-blank.

        Dim nonBlankSerialNumbers As Boolean = True
        If cd.CalTherm1.Enabled And cd.CalTherm1.SerialNumberInfo.Source = Thermometer.SerialNumberInfoClass.Sources.GUI Then
            If cd.CalTherm1.SerialNumberInfo.SerialNumber = "" Then
                nonBlankSerialNumbers = False
            End If
        End If

        If cd.CalTherm2.Enabled And cd.CalTherm2.SerialNumberInfo.Source = Thermometer.SerialNumberInfoClass.Sources.GUI Then
            If cd.CalTherm2.SerialNumberInfo.SerialNumber = "" Then
                nonBlankSerialNumbers = False
            End If
        End If

        If nonBlankSerialNumbers Then
            cd.State = cd.State + 1
            lblPrompt1.Visible = False
            tbInput1.Visible = False
            lblPrompt2.Visible = False
            tbInput2.Visible = False
        Else
            btnBack.Enabled = True
            btnNext.Enabled = True
            SetMainTextWithNext("Please enter a non-blank value for the serial number(s)." & vbNewLine & vbNewLine _
                    & cd.GUISettings.SerialNumberInputInstructions)
            MyDoEvents()
            ' Both targets are fixed states: Back leads to the ini report and Next to this check
            ' again.
            WaitForBackOrNext(backState:=CalibrationData.StateIndexes.IniFileReport, nextState:=CalibrationData.StateIndexes.VerifySerialNumbers)

            If cd.CalTherm1.Enabled And cd.CalTherm1.SerialNumberInfo.Source = Thermometer.SerialNumberInfoClass.Sources.GUI Then
                cd.CalTherm1.SerialNumberInfo.SerialNumber = tbInput1.Text
            End If

            If cd.CalTherm2.Enabled And cd.CalTherm2.SerialNumberInfo.Source = Thermometer.SerialNumberInfoClass.Sources.GUI Then
                cd.CalTherm2.SerialNumberInfo.SerialNumber = tbInput2.Text
            End If
        End If

    End Sub

    'SetupInstructions
    Private Sub SetupInstructions()
        DefaultGUISetup()
        btnBack.Enabled = True
        btnNext.Enabled = True

        'Special case
        If savedState = CalibrationData.StateIndexes.SetupCalibrationAndChooseStartingState Then
            SetMainTextWithNext("Now perform the following steps:" & vbNewLine & cd.GUISettings.SetupInstructions)
        Else
            SetMainTextWithNext("The following setup instructions were presented when the calibration was originally started. " & _
                                "Depending on the current system state, you may need to perform some of these steps again:" & vbNewLine & vbNewLine & _
                                cd.GUISettings.SetupInstructions)
        End If
        MyDoEvents()
        WaitForBackOrNext(backState:=CalibrationData.StateIndexes.IniFileReport)

    End Sub

    ' ********************************************************
    ' Setup control

    'SetupMultiVuConnection
    Private Sub SetupMultiVuConnectionAndStartOrRestart()
        DefaultGUISetup()
        SetMainTextWithWait("Verifying connection to " & cd.InstrumentType.ToString & " MultiVu. If MultiVu is not already running, this may take some time (typically less than one minute).")
        MyDoEvents()

        'Make sure that the instrument type from the xml file is right and MultiVu is up and running.
        Dim myQDInst As LocalQDInstrument

        'Negotiate connection to MultiVu
        Try
            ' This is where the instrument type from the file is checked against a running
            ' MultiVu. A COM failure is turned into a StopException that carries the original
            ' exception.
            myQDInst = QDInstSingleton.InstanceOfType(cd.InstrumentType)
        Catch e As OLEException
            Throw New StopException("Failed to connect to MultiVu. Solve this problem using one of the " & _
                                "following methods:" & vbNewLine & vbNewLine & _
                                "Run this program and MultiVu in normal user mode (not administrator mode)." & _
                                vbNewLine & vbNewLine & _
                                "Set User Account Control to 'Never Notify' in the Windows Control Panel (search for UAC).", _
                                e)
        End Try

        'Wait 3 seconds
        WaitAndDoEvents(3) 'seconds

        'Advance to the next state
        If savedState = CalibrationData.StateIndexes.SetupCalibrationAndChooseStartingState Then
            ' Both branches jump to a fixed state rather than stepping, so new-run and resumed-run
            ' setup paths split here.
            cd.State = CalibrationData.StateIndexes.SetupCalibrationAndChooseStartingState
        Else
            cd.State = CalibrationData.StateIndexes.RestartCalibrationAndChooseRestartState
        End If

    End Sub

    'SetupCalibrationAndChooseStartingState
    Private Sub SetupCalibrationAndChooseStartingState()
        ' The name becomes the prefix of every output file. For example, serials "A1" and "B2"
        ' give "A1_B2", and only the second thermometer enabled gives "_B2". The state directory
        ' is created before the data and log files are made in it.
        cd.SetupProceduresForNewCalibration()
        cd.CalibrationName = ""
        If cd.CalTherm1.Enabled Then cd.CalibrationName &= cd.CalTherm1.SerialNumberInfo.SerialNumber
        If cd.CalTherm2.Enabled Then cd.CalibrationName &= "_" & cd.CalTherm2.SerialNumberInfo.SerialNumber

        cd.CreateStateDirectory()
        cd.MakeAndDisplayDataFile()
        cd.MakeAndDisplayLogFile(False)

        cd.State = cd.State + 1
    End Sub

    'StartReport
    Private Sub StartReport()

        DefaultGUISetup()
        btnNext.Enabled = True

        Dim msg As String = "The program will now start the following procedures:" & vbNewLine

        If cd.TCal.RunProcedure Then
            msg &= vbNewLine _
                & "Temperature calibration: " & cd.TCal.LimitsReport & "."
        End If

        If cd.TVer.RunProcedure Then
            msg &= vbNewLine _
                & "Temperature verification: " & cd.TVer.LimitsReport & "."
        End If

        If cd.MRCal.RunProcedure Then
            msg &= vbNewLine _
                & "Magneto-resistance calibration: " & cd.MRCal.LimitsReport & "."
        End If

        If cd.MRVer.RunProcedure Then
            msg &= vbNewLine _
                & "Magneto-resistance verification: " & cd.MRVer.LimitsReport & "."
        End If

        SetMainTextWithNext(msg)
        WaitForBackOrNext()
        cd.State = CalibrationData.StateIndexes.StartTCal
    End Sub

    'RestartCalibrationAndChooseRestartState
    Private Sub RestartCalibrationAndChooseRestartState()
        DefaultGUISetup()
        SetMainTextWithWait("Setting up thermometers for calibration restart.")
        WaitAndDoEvents(cd.MinTextDisplayTime_sec)

        ' Set up procedures
        cd.SetupProceduresForRestartCalibration()

        'Restart thermometer setup and tables
        PerformRestartThermometerSetup(cd.RefTherm)
        PerformRestartThermometerSetup(cd.CalTherm1)
        PerformRestartThermometerSetup(cd.CalTherm2)

        cd.MakeAndDisplayDataFile()
        cd.MakeAndDisplayLogFile(True)
        cd.State = cd.State + 1

    End Sub

    'RestartReport
    Private Sub RestartReport()

        DefaultGUISetup()
        btnNext.Enabled = True
        SetMainTextWithNext("The program will now resume the calibration.")
        WaitForBackOrNext()
        ' Resuming continues at the step stored in the file. Files are written at the start of
        ' each SaveStateAndSetAndWait state, so the stored step is normally one of those, and the
        ' interrupted setpoint is sent again and re-measured.
        cd.State = savedState

    End Sub
#End Region

#Region "Temperature Calibration"
    ' ********************************************************
    ' Temperature calibration

    'StartTCal
    Private Sub StartTCal()

        If Not cd.TCal.RunProcedure Then
            cd.State = CalibrationData.StateIndexes.StartTVer
            Return
        End If

        DefaultGUISetup()
        SetMainTextWithWait("Setting up thermometers for temperature calibration.")
        WaitAndDoEvents(cd.MinTextDisplayTime_sec)

        'Thermometer setup
        cd.RefTherm.PerformTCalSetup()
        cd.CalTherm1.PerformTCalSetup()
        cd.CalTherm2.PerformTCalSetup()

        'Add a comment to the data file to indicate the start of TCal.
        cd.AddComment("Starting temperature calibration")

        'Set initial temperature
        cd.TCal.SetCurrentFieldAndTemperatureToInitialValues()

        cd.State += 1

    End Sub

    'TCalSaveStateAndSetAndWait
    Private Sub TCalSaveStateAndSetAndWait()
        'Robustness: write the state to disk before going to the next setpoint
        WriteStateToFile()

        'State specific comands
        DefaultGUISetup()
        StartMultiVuTAndHUpdate()
        SetMainTextWithWait(TCalText("Going to " & TAndHString(cd.TCal.CurrentTemperature_K, cd.TCal.CurrentField_Oe) & "."))
        MyDoEvents()
        cd.TCal.SendCurrentTemperatureAndFieldToMultiVu()
        WaitForSetpoint(cd.TCal.CurrentTemperature_K, cd.TCal.CurrentField_Oe, cd.TCal.OnLowestTemperature(), False)

        'Transition to next state
        cd.State += 1

    End Sub

    'TCalStability
    Private Sub TCalStability()
        Dim isStable As Boolean
        Dim isStableOnLastLoopPass As Boolean
        Dim SuccessfulStabilityTest As Boolean
        Dim refThermStabilityMonitor As StabilityMonitor
        Dim CT1StabilityMonitor As StabilityMonitor
        Dim CT2StabilityMonitor As StabilityMonitor

        DefaultGUISetup()
        StartMultiVuTAndHUpdate()

        SetMainTextWithWait(TCalText("Waiting for stable readings at " & TString(cd.TCal.CurrentTemperature_K) & "."))
        MyDoEvents()

        ' skip stability monitoring if in simulation mode
        If cd.SimulateAll Then
            WaitAndDoEvents(cd.MinTextDisplayTime_sec)
            cd.State = cd.State + 1
            Exit Sub
        End If

        Dim inst As LocalQDInstrument = QDInstSingleton.Instance

        'Initialize the timeout timer and the variables that track
        'stability and timeout condition.
        isStableOnLastLoopPass = False
        isStable = False
        SuccessfulStabilityTest = False

        StartTimeoutTimer(cd.tau_sec(cd.TCal.CurrentTemperature_K) * cd.StabilityTimeoutAfterNumTimeConstants)
        ' Two consecutive windows must both pass before data are taken. Each window uses fresh
        ' monitors, so readings from an earlier window never enter the fit. The timeout is only
        ' checked after a whole window has finished, so the actual wait can exceed the timeout by
        ' up to one tau.
        Do
            'Create new stability monitors for the next measurement series
            refThermStabilityMonitor = New StabilityMonitor
            CT1StabilityMonitor = New StabilityMonitor
            CT2StabilityMonitor = New StabilityMonitor

            'After the wait time, all and CalTherm resitances within tolerance
            'then the measurement is stable.
            StartWaitTimer(cd.tau_sec(cd.TCal.CurrentTemperature_K))
            ' Each thermometer's point gets its own timestamp call, so the three monitors have
            ' slightly different time bases. Monitors for disabled thermometers are created but
            ' never filled or tested.
            Do
                refThermStabilityMonitor.AddPt(inst.GetTimeStamp(), cd.RefTherm.GetTCalReading())
                If cd.CalTherm1.Enabled Then
                    CT1StabilityMonitor.AddPt(inst.GetTimeStamp(), cd.CalTherm1.GetTCalReading)
                End If

                If cd.CalTherm2.Enabled Then
                    CT2StabilityMonitor.AddPt(inst.GetTimeStamp(), cd.CalTherm2.GetTCalReading)
                End If

                WaitAndDoEvents(CSng(cd.TCal.WaitBetweenReadings_sec))
            Loop Until waitReached

            'Test for stability
            isStable = Me.IsStable(refThermStabilityMonitor, cd.TCal.StabilityCriterion_pct, "Ref")
            If isStable And cd.CalTherm1.Enabled Then
                isStable = Me.IsStable(CT1StabilityMonitor, cd.TCal.StabilityCriterion_pct, cd.CalTherm1.SerialNumberInfo.SerialNumber)
            End If

            If isStable And cd.CalTherm2.Enabled Then
                isStable = Me.IsStable(CT2StabilityMonitor, cd.TCal.StabilityCriterion_pct, cd.CalTherm2.SerialNumberInfo.SerialNumber)
            End If

            ' A failing window resets the pair, so one unstable window after a stable one starts
            ' the count again.
            If isStable And isStableOnLastLoopPass Then
                SuccessfulStabilityTest = True
                Exit Do
            Else
                isStableOnLastLoopPass = isStable
            End If

            'Continue the timeout loop
        Loop Until timeoutReached

        ' A timeout does not stop the run. The point is still measured, and only the log records
        ' that stability was not reached.
        If Not SuccessfulStabilityTest Then
            WriteMessageToLog("Timed out waiting for stable readings at " & TString(cd.TCal.CurrentTemperature_K) & ". Taking data anyway.")
        End If

        'The next state
        cd.State = cd.State + 1

    End Sub

    'TCalReadData
    Private Sub TCalReadData()
        DefaultGUISetup()
        StartMultiVuTAndHUpdate()

        SetMainTextWithWait(TCalText("Reading thermometer data at " & TString(cd.TCal.CurrentTemperature_K) & "."))
        MyDoEvents()

        Dim inst As LocalQDInstrument = QDInstSingleton.Instance

        Dim r1 As Double
        Dim r2 As Double
        Dim rAvg1 As Double
        Dim rAvg2 As Double
        Dim h As Double
        Dim hStatus As QDInstrumentBase.FieldStatus

        ' In simulation the setpoint itself stands in for the reference reading and the field, and
        ' the calibration values come from the thermometer's simulation functions.
        If cd.SimulateAll Then
            WaitAndDoEvents(cd.MinTextDisplayTime_sec)
            If cd.CalTherm1.Enabled Then
                r1 = cd.CalTherm1.SimulatedResistance(cd.TCal.CurrentTemperature_K)
            End If
            If cd.CalTherm2.Enabled Then
                r2 = cd.CalTherm2.SimulatedResistance(cd.TCal.CurrentTemperature_K)
            End If

            cd.AddTCalData(inst.GetTimeStamp(), cd.TCal.CurrentTemperature_K, r1, r2, cd.TCal.CurrentField_Oe)

        Else

            Dim R01Readings As New List(Of Double)
            Dim r1Readings As New List(Of Double)
            Dim r2Readings As New List(Of Double)
            Dim hReadings As New List(Of Double)

            ' NumAverages must be at least 1. Average() of an empty list throws for the reference
            ' and field lists, which are always filled. Disabled thermometers leave their lists
            ' empty and are recorded as 0.
            For i As Integer = 1 To cd.TCal.NumAverages

                R01Readings.Add(cd.RefTherm.GetTCalReading())

                If cd.CalTherm1.Enabled Then
                    r1Readings.Add(cd.CalTherm1.GetTCalReading)
                End If

                If cd.CalTherm2.Enabled Then
                    r2Readings.Add(cd.CalTherm2.GetTCalReading)
                End If

                inst.GetField(h, hStatus)
                hReadings.Add(h)
                WaitAndDoEvents(CSng(cd.TCal.WaitBetweenReadings_sec))

            Next
            rAvg1 = 0
            rAvg2 = 0
            If r1Readings.Count > 0 Then rAvg1 = r1Readings.Average()
            If r2Readings.Count > 0 Then rAvg2 = r2Readings.Average()
            cd.AddTCalData(inst.GetTimeStamp(), R01Readings.Average(), rAvg1, rAvg2, hReadings.Average())
        End If
        cd.State = cd.State + 1

    End Sub

    'TCalGotoNextStep
    Private Sub TCalGotoNextStep()
        Dim DoneCondition As Boolean
        DoneCondition = cd.TCal.SetCurrentFieldAndTemperatureToNextFieldAndTemperatureAndReportDoneCondition()

        ' ProcedureComplete is set before the state is written. A restart from this file then
        ' treats the procedure as finished and rebuilds its tables, rather than measuring it
        ' again.
        If DoneCondition Then
            cd.TCal.ProcedureComplete = True
            WriteStateToFile()
            cd.State += 1
        Else
            cd.State = CalibrationData.StateIndexes.TCalSaveStateAndSetAndWait
        End If

    End Sub

    'TCalMakeTables
    Private Sub TCalMakeTables()
        DefaultGUISetup()
        SetMainTextWithWait(TCalText("Creating R vs. T table(s)."))
        Make_RT_Tables()
        WaitAndDoEvents(cd.MinTextDisplayTime_sec)
        cd.State = cd.State + 1
    End Sub

#End Region

#Region "Temperature Verification"
    ' ********************************************************
    ' Temperature verification

    'StartTVer
    Private Sub StartTVer()

        If Not cd.TVer.RunProcedure Then
            cd.State = CalibrationData.StateIndexes.StartMRCal
            Return
        End If

        DefaultGUISetup()
        SetMainTextWithWait("Setting up thermometers for temperature verification.")
        WaitAndDoEvents(cd.MinTextDisplayTime_sec)

        'Thermometer setup
        cd.RefTherm.PerformTVerSetup()
        cd.CalTherm1.PerformTVerSetup()
        cd.CalTherm2.PerformTVerSetup()

        'Add a comment the log file indicating the start of temperature verification
        cd.AddComment("Starting temperature verification")

        'Set initial temperature
        cd.TVer.SetCurrentFieldAndTemperatureToInitialValues()

        cd.State += 1

    End Sub

    'TVerSaveStateAndSetAndWait
    Private Sub TVerSaveStateAndSetAndWait()
        'Robustness: write the state to disk before going to the next setpoint
        WriteStateToFile()

        'State specific comands
        DefaultGUISetup()
        StartMultiVuTAndHUpdate()
        SetMainTextWithWait(TVerText("Going to " & TString(cd.TVer.CurrentTemperature_K) & "."))
        MyDoEvents()
        cd.TVer.SendCurrentTemperatureAndFieldToMultiVu()
        WaitForSetpoint(cd.TVer.CurrentTemperature_K, cd.TVer.CurrentField_Oe, False, False)

        'Transition to next state
        cd.State += 1

    End Sub

    'TVerStability
    Private Sub TVerStability()
        Dim isStable As Boolean
        Dim isStableOnLastLoopPass As Boolean
        Dim SuccessfulStabilityTest As Boolean
        Dim refThermStabilityMonitor As StabilityMonitor
        Dim CT1StabilityMonitor As StabilityMonitor
        Dim CT2StabilityMonitor As StabilityMonitor

        DefaultGUISetup()
        StartMultiVuTAndHUpdate()

        SetMainTextWithWait(TVerText("Waiting for stable readings at " & TString(cd.TVer.CurrentTemperature_K) & "."))
        MyDoEvents()

        ' skip stability monitoring if in simulation mode
        If cd.SimulateAll Then
            WaitAndDoEvents(cd.MinTextDisplayTime_sec)
            cd.State = cd.State + 1
            Exit Sub
        End If

        Dim inst As LocalQDInstrument = QDInstSingleton.Instance

        'Initialize the timeout timer and the variables that track
        'stability and timeout condition.
        isStableOnLastLoopPass = False
        isStable = False
        SuccessfulStabilityTest = False

        StartTimeoutTimer(cd.tau_sec(cd.TVer.CurrentTemperature_K) * cd.StabilityTimeoutAfterNumTimeConstants)
        Do
            'Create new stability monitors for the next measurement series
            refThermStabilityMonitor = New StabilityMonitor
            CT1StabilityMonitor = New StabilityMonitor
            CT2StabilityMonitor = New StabilityMonitor

            'After the wait time, all and CalTherm resitances within tolerance
            'then the measurement is stable.
            StartWaitTimer(cd.tau_sec(cd.TVer.CurrentTemperature_K))
            Do
                refThermStabilityMonitor.AddPt(inst.GetTimeStamp(), cd.RefTherm.GetTVerReading())
                If cd.CalTherm1.Enabled Then
                    CT1StabilityMonitor.AddPt(inst.GetTimeStamp(), cd.CalTherm1.GetTVerReading)
                End If

                If cd.CalTherm2.Enabled Then
                    CT2StabilityMonitor.AddPt(inst.GetTimeStamp(), cd.CalTherm2.GetTVerReading)
                End If

                WaitAndDoEvents(CSng(cd.TVer.WaitBetweenReadings_sec))
            Loop Until waitReached

            'Test for stability
            isStable = Me.IsStable(refThermStabilityMonitor, cd.TVer.StabilityCriterion_pct, "Ref")
            If isStable And cd.CalTherm1.Enabled Then
                isStable = Me.IsStable(CT1StabilityMonitor, cd.TVer.StabilityCriterion_pct, cd.CalTherm1.SerialNumberInfo.SerialNumber)
            End If

            If isStable And cd.CalTherm2.Enabled Then
                isStable = Me.IsStable(CT2StabilityMonitor, cd.TVer.StabilityCriterion_pct, cd.CalTherm2.SerialNumberInfo.SerialNumber)
            End If

            If isStable And isStableOnLastLoopPass Then
                SuccessfulStabilityTest = True
                Exit Do
            Else
                isStableOnLastLoopPass = isStable
            End If

            'Continue the timeout loop
        Loop Until timeoutReached

        If Not SuccessfulStabilityTest Then
            WriteMessageToLog("Timed out waiting for stable readings at " & TString(cd.TVer.CurrentTemperature_K) & ". Taking data anyway.")
        End If

        'The next state
        cd.State = cd.State + 1

    End Sub

    'TVerReadData
    Private Sub TVerReadData()
        DefaultGUISetup()
        StartMultiVuTAndHUpdate()

        SetMainTextWithWait(TVerText("Reading thermometer data at " & TString(cd.TVer.CurrentTemperature_K) & "."))
        MyDoEvents()

        Dim inst As LocalQDInstrument = QDInstSingleton.Instance

        Dim r1 As Double
        Dim r2 As Double
        Dim rAvg1 As Double
        Dim rAvg2 As Double
        Dim h As Double
        Dim hStatus As QDInstrumentBase.FieldStatus

        If cd.SimulateAll Then
            WaitAndDoEvents(cd.MinTextDisplayTime_sec)
            If cd.CalTherm1.Enabled Then
                r1 = cd.CalTherm1.SimulatedTemperature(cd.TVer.CurrentTemperature_K)
            End If
            If cd.CalTherm2.Enabled Then
                r2 = cd.CalTherm2.SimulatedTemperature(cd.TVer.CurrentTemperature_K)
            End If

            cd.AddTVerData(inst.GetTimeStamp(), cd.TVer.CurrentTemperature_K, r1, r2, cd.TVer.CurrentField_Oe)

        Else
            Dim R01Readings As New List(Of Double)
            Dim R1Readings As New List(Of Double)
            Dim R2Readings As New List(Of Double)
            Dim hReadings As New List(Of Double)

            For i As Integer = 1 To cd.TVer.NumAverages

                R01Readings.Add(cd.RefTherm.GetTVerReading())

                If cd.CalTherm1.Enabled Then
                    R1Readings.Add(cd.CalTherm1.GetTVerReading)
                End If

                If cd.CalTherm2.Enabled Then
                    R2Readings.Add(cd.CalTherm2.GetTVerReading)
                End If

                inst.GetField(h, hStatus)
                hReadings.Add(h)
                WaitAndDoEvents(CSng(cd.TVer.WaitBetweenReadings_sec))

            Next
            rAvg1 = 0
            rAvg2 = 0
            If R1Readings.Count > 0 Then rAvg1 = R1Readings.Average()
            If R2Readings.Count > 0 Then rAvg2 = R2Readings.Average()

            cd.AddTVerData(inst.GetTimeStamp(), R01Readings.Average(), rAvg1, rAvg2, hReadings.Average())
        End If
        cd.State = cd.State + 1

    End Sub

    'TVerGotoNextStep
    Private Sub TVerGotoNextStep()
        Dim DoneCondition As Boolean
        DoneCondition = cd.TVer.SetCurrentFieldAndTemperatureToNextFieldAndTemperatureAndReportDoneCondition()

        If DoneCondition Then
            cd.TVer.ProcedureComplete = True
            WriteStateToFile()
            ' Once the last verification point has been saved, the system is sent to 300 K.
            cd.TVer.SetTemperature(300) ' K
            cd.State += 1
        Else
            cd.State = CalibrationData.StateIndexes.TVerSaveStateAndSetAndWait
        End If
    End Sub

    'TVerTestResults
    Private Sub TVerTestResults()
        ' Post-verification operations run only for thermometers that passed. Any failure throws
        ' StopException, so the magneto-resistance steps are never reached. The report string s is
        ' overwritten for each thermometer and appended to ErrReport straight away.
        DefaultGUISetup()

        'Stop logging, stopping services and then setting the instrument to record
        'the UserTemp value slows down the process of stopping the services.  This SetMainTextWithWait
        'will help alert the user that there is going to be a delay in the next text.
        SetMainTextWithWait("Performing post temperature verification operations.")
        WaitAndDoEvents(cd.MinTextDisplayTime_sec)

        'Stop services if required
        If cd.TVer.StopServicesForPostVerificationOperations Then
            StopOrStartServices(True)
        End If

        Dim s As String
        Dim ErrReport As String
        ErrReport = "Verification results: "
        s = ""
        Dim r1_TVer_is_OK As Boolean = True
        Dim r2_TVer_is_OK As Boolean = True

        'Test CT1 TVer result and perform post-TVer opertions
        If cd.CalTherm1.Enabled Then
            If TVerErrorReport(cd.CalTherm1, s) Then
                cd.CalTherm1.PerformPostTVerOperations()
            Else
                r1_TVer_is_OK = False
            End If

            ErrReport = ErrReport & vbNewLine & vbNewLine & s
        End If

        If cd.CalTherm2.Enabled Then
            If TVerErrorReport(cd.CalTherm2, s) Then
                cd.CalTherm2.PerformPostTVerOperations()
            Else
                r2_TVer_is_OK = False
            End If

            ErrReport = ErrReport & vbNewLine & vbNewLine & s
        End If

        If Not r1_TVer_is_OK Or Not r2_TVer_is_OK Then
            Throw New StopException("Temperature verification failure. Calibration will not continue." & vbNewLine & vbNewLine & ErrReport)
        End If

        'ErrReport should be good to go at this point

        'Set temperature to 300 K for faster cooldown after turning on the user temp service
        If cd.TVer.StopServicesForPostVerificationOperations Then
            ' After the services are restarted, temperature control must report Near or Stable
            ' before the 300 K setpoint is sent.
            StopOrStartServices(False)
            WaitForNearOrStableTemperature()
            cd.TVer.SetTemperature(300) 'K
        End If

        SetMainText(ErrReport)
        WaitAndDoEvents(cd.MinTextDisplayTime_sec)

        'Go to next state
        cd.State = cd.State + 1

    End Sub
#End Region

#Region "Magneto-resistance Calibration"
    ' ********************************************************
    ' Magneto-resistance calibration

    'StartMRCal
    Private Sub StartMRCal()

        If Not cd.MRCal.RunProcedure Then
            cd.State = CalibrationData.StateIndexes.StartMRVer
            Return
        End If

        DefaultGUISetup()
        SetMainTextWithWait("Setting up thermometers for magneto-resistance calibration.")
        WaitAndDoEvents(cd.MinTextDisplayTime_sec)

        'Thermometer setup
        cd.RefTherm.PerformMRCalSetup()
        cd.CalTherm1.PerformMRCalSetup()
        cd.CalTherm2.PerformMRCalSetup()

        'Add a comment to the data file to indicate the start of MR cal.
        cd.AddComment("Starting MR calibration")

        cd.MRCal.SetCurrentFieldAndTemperatureToInitialValues()
        cd.State += 1

    End Sub

    'MRCalCheckThermometers
    Private Sub MRCalCheckThermometers()
        DefaultGUISetup()
        SetMainTextWithWait(MRCalText("Checking for valid thermometer readings."))
        WaitAndDoEvents(cd.MinTextDisplayTime_sec)

        If Not cd.SimulateAll Then
            Dim inst As LocalQDInstrument = QDInstSingleton.Instance
            inst.SetField(0, 200, QDInstrumentBase.FieldApproach.Linear, QDInstrumentBase.FieldMode.Persistent)
            Dim TLow As Double
            Dim TStatus As QDInstrumentBase.TemperatureStatus
            inst.GetTemperature(TLow, TStatus)
            ' If the temperature is not stable, the current temperature is made the setpoint so
            ' the check runs at a held temperature instead of a drifting one.
            If TStatus <> QDInstrumentBase.TemperatureStatus.Stable Then
                inst.SetTemperature(TLow, 5, QDInstrumentBase.TemperatureApproach.FastSettle)
            End If
            WaitForSetpoint(TLow, 0, AchieveLowestTemperature:=False)

            Dim TRefAvg As Double
            Dim T1Avg As Double
            Dim T2Avg As Double

            Dim TRefList As New List(Of Double)
            Dim TList1 As New List(Of Double)
            Dim TList2 As New List(Of Double)

            ' Twenty readings are averaged regardless of MRCal.NumAverages. The averages feed only
            ' the pass/fail comparison and are not added to the data.
            For i As Integer = 1 To 20
                TRefList.Add(cd.RefTherm.GetMRCalReading())
                If cd.CalTherm1.Enabled Then
                    TList1.Add(cd.CalTherm1.GetMRCalReading())
                End If
                If cd.CalTherm2.Enabled Then
                    TList2.Add(cd.CalTherm2.GetMRCalReading())
                End If
                WaitAndDoEvents(CSng(cd.MRCal.WaitBetweenReadings_sec))
            Next

            TRefAvg = TRefList.Average()

            If cd.CalTherm1.Enabled Then
                T1Avg = TList1.Average()
                CompareThermometersAndThrowExceptionOnFailure(TRefAvg, T1Avg, cd.MRCal.InitialComparisonTolerance_pct, cd.CalTherm1.SerialNumberInfo.SerialNumber)
            End If

            If cd.CalTherm2.Enabled Then
                T2Avg = TList2.Average()
                CompareThermometersAndThrowExceptionOnFailure(TRefAvg, T2Avg, cd.MRCal.InitialComparisonTolerance_pct, cd.CalTherm2.SerialNumberInfo.SerialNumber)
            End If
        End If
        cd.State += 1

    End Sub

    'MRCalInitialCondition
    Private Sub MRCalInitialCondition()
        ' When conditioning is off, the state after this one is skipped as well as this one, so
        ' the jump depends on StateIndexes order.
        If Not cd.MRCal.PerformInitialConditioning Then
            cd.State += 1 'Skip stationary condition.
            Return
        End If

        DefaultGUISetup()
        StartMultiVuTAndHUpdate()
        SetMainTextWithWait(MRCalText("Going to " & TAndHString(cd.MRCal.InitialConditionTemperature_K, 0) & " before starting calibration in order to remove gradients."))
        MyDoEvents()
        ' The system is taken to the conditioning temperature at zero field and held for the
        ' configured wait. The minutes shown are wait_sec / 60.
        cd.MRCal.SetTemperatureAndField(cd.MRCal.InitialConditionTemperature_K, 0) 'Oe
        WaitForSetpoint(cd.MRCal.InitialConditionTemperature_K, 0)
        SetMainTextWithWait(MRCalText("Waiting " & Format(cd.MRCal.InitialConditionWaitTime_sec / 60, H_FORMAT) & " minutes for gradients to decay."))
        WaitAndDoEvents(CSng(cd.MRCal.InitialConditionWaitTime_sec))
        cd.State += 1

    End Sub

    'MRCalSaveStateAndSetAndWait
    Private Sub MRCalSaveStateAndSetAndWait()
        'Robustness: write the state to disk before going to the next setpoint
        WriteStateToFile()

        'State specific comands
        DefaultGUISetup()
        StartMultiVuTAndHUpdate()
        SetMainTextWithWait(MRCalText("Going to " & TAndHString(cd.MRCal.CurrentTemperature_K, cd.MRCal.CurrentField_Oe) & "."))
        MyDoEvents()
        cd.MRCal.SendCurrentTemperatureAndFieldToMultiVu()
        WaitForSetpoint(cd.MRCal.CurrentTemperature_K, cd.MRCal.CurrentField_Oe, cd.MRCal.OnLowestTemperature())

        'Transition to next state
        cd.State += 1

    End Sub

    'MRCalStability
    Private Sub MRCalStability()
        Dim isStable As Boolean
        Dim isStableOnLastLoopPass As Boolean
        Dim SuccessfulStabilityTest As Boolean
        Dim refThermStabilityMonitor As StabilityMonitor
        Dim CT1StabilityMonitor As StabilityMonitor
        Dim CT2StabilityMonitor As StabilityMonitor

        DefaultGUISetup()
        StartMultiVuTAndHUpdate()

        SetMainTextWithWait(MRCalText("Waiting for stable readings at " & TAndHString(cd.MRCal.CurrentTemperature_K, cd.MRCal.CurrentField_Oe) & "."))
        MyDoEvents()

        ' skip stability monitoring if in simulation mode
        If cd.SimulateAll Then
            WaitAndDoEvents(cd.MinTextDisplayTime_sec)
            cd.State = cd.State + 1
            Exit Sub
        End If

        Dim inst As LocalQDInstrument = QDInstSingleton.Instance

        'Initialize the timeout timer and the variables that track
        'stability and timeout condition.
        isStableOnLastLoopPass = False
        isStable = False
        SuccessfulStabilityTest = False

        StartTimeoutTimer(cd.tau_sec(cd.MRCal.CurrentTemperature_K) * cd.StabilityTimeoutAfterNumTimeConstants)
        Do
            'Create new stability monitors for the next measurement series
            refThermStabilityMonitor = New StabilityMonitor
            CT1StabilityMonitor = New StabilityMonitor
            CT2StabilityMonitor = New StabilityMonitor

            'After the wait time, all and CalTherm resitances within tolerance
            'then the measurement is stable.
            StartWaitTimer(cd.tau_sec(cd.MRCal.CurrentTemperature_K))
            Do
                refThermStabilityMonitor.AddPt(inst.GetTimeStamp(), cd.RefTherm.GetMRCalReading())
                If cd.CalTherm1.Enabled Then
                    CT1StabilityMonitor.AddPt(inst.GetTimeStamp(), cd.CalTherm1.GetMRCalReading)
                End If

                If cd.CalTherm2.Enabled Then
                    CT2StabilityMonitor.AddPt(inst.GetTimeStamp(), cd.CalTherm2.GetMRCalReading)
                End If

                WaitAndDoEvents(CSng(cd.MRCal.WaitBetweenReadings_sec))
            Loop Until waitReached

            'Test for stability
            isStable = Me.IsStable(refThermStabilityMonitor, cd.MRCal.StabilityCriterion_pct, "Ref")
            If isStable And cd.CalTherm1.Enabled Then
                isStable = Me.IsStable(CT1StabilityMonitor, cd.MRCal.StabilityCriterion_pct, cd.CalTherm1.SerialNumberInfo.SerialNumber)
            End If

            If isStable And cd.CalTherm2.Enabled Then
                isStable = Me.IsStable(CT2StabilityMonitor, cd.MRCal.StabilityCriterion_pct, cd.CalTherm2.SerialNumberInfo.SerialNumber)
            End If

            If isStable And isStableOnLastLoopPass Then
                SuccessfulStabilityTest = True
                Exit Do
            Else
                isStableOnLastLoopPass = isStable
            End If

            'Continue the timeout loop
        Loop Until timeoutReached

        If Not SuccessfulStabilityTest Then
            WriteMessageToLog("Timed out waiting for stable readings at " & TAndHString(cd.MRCal.CurrentTemperature_K, cd.MRCal.CurrentField_Oe) & ". Taking data anyway.")
        End If

        'The next state
        cd.State = cd.State + 1

    End Sub

    'MRCalReadData
    Private Sub MRCalReadData()
        DefaultGUISetup()
        StartMultiVuTAndHUpdate()

        SetMainTextWithWait(MRCalText("Reading thermometer data at " & TAndHString(cd.MRCal.CurrentTemperature_K, cd.MRCal.CurrentField_Oe) & "."))
        MyDoEvents()
        Dim inst As LocalQDInstrument = QDInstSingleton.Instance

        Dim r1 As Double
        Dim r2 As Double
        Dim rAvg1 As Double
        Dim rAvg2 As Double
        Dim h As Double
        Dim hStatus As QDInstrumentBase.FieldStatus

        If cd.SimulateAll Then
            WaitAndDoEvents(cd.MinTextDisplayTime_sec)
            If cd.CalTherm1.Enabled Then
                r1 = cd.CalTherm1.SimulatedTemperatureWithMRError(cd.MRCal.CurrentTemperature_K, cd.MRCal.CurrentField_Oe, False)
            End If
            If cd.CalTherm2.Enabled Then
                r2 = cd.CalTherm2.SimulatedTemperatureWithMRError(cd.MRCal.CurrentTemperature_K, cd.MRCal.CurrentField_Oe, False)
            End If

            cd.AddMRCalData(inst.GetTimeStamp(), cd.MRCal.CurrentTemperature_K, r1, r2, cd.MRCal.CurrentField_Oe)

        Else
            Dim R0Readings As New List(Of Double)
            Dim r1Readings As New List(Of Double)
            Dim r2Readings As New List(Of Double)
            Dim hReadings As New List(Of Double)

            For i As Integer = 1 To cd.MRCal.NumAverages

                R0Readings.Add(cd.RefTherm.GetMRCalReading())

                If cd.CalTherm1.Enabled Then
                    r1Readings.Add(cd.CalTherm1.GetMRCalReading)
                End If

                If cd.CalTherm2.Enabled Then
                    r2Readings.Add(cd.CalTherm2.GetMRCalReading)
                End If

                inst.GetField(h, hStatus)
                hReadings.Add(h)
                WaitAndDoEvents(CSng(cd.MRCal.WaitBetweenReadings_sec))

            Next
            rAvg1 = 0
            rAvg2 = 0
            If r1Readings.Count > 0 Then rAvg1 = r1Readings.Average()
            If r2Readings.Count > 0 Then rAvg2 = r2Readings.Average()
            cd.AddMRCalData(inst.GetTimeStamp(), R0Readings.Average(), rAvg1, rAvg2, hReadings.Average())
        End If

        cd.State = cd.State + 1

    End Sub

    'MRCalGotoNextStep
    Private Sub MRCalGotoNextStep()
        Dim DoneCondition As Boolean
        DoneCondition = cd.MRCal.SetCurrentFieldAndTemperatureToNextFieldAndTemperatureAndReportDoneCondition()

        If DoneCondition Then
            cd.MRCal.ProcedureComplete = True
            'Robustness: write the state to disk before going to the next setpoint
            WriteStateToFile()
            Dim inst As LocalQDInstrument = QDInstSingleton.Instance
            ' The field is returned to zero in persistent mode once the last MR point is saved,
            ' before the tables are made.
            inst.SetField(0, 200, QDInstrumentBase.FieldApproach.Linear, QDInstrumentBase.FieldMode.Persistent)
            cd.State += 1
        Else
            cd.State = CalibrationData.StateIndexes.MRCalSaveStateAndSetAndWait
        End If

    End Sub

    'MRCalMakeTables
    Private Sub MRCalMakeTables()
        DefaultGUISetup()
        SetMainTextWithWait(MRCalText("Creating magneto-resistance table(s)."))
        MakeMRTables()
        WaitAndDoEvents(cd.MinTextDisplayTime_sec)
        cd.State = cd.State + 1
    End Sub
#End Region

#Region "Magneto_resistance Verification"
    ' ********************************************************
    ' Magneto-resistance verification


    'StartMRVer
    Private Sub StartMRVer()
        If Not cd.MRVer.RunProcedure Then
            cd.State = CalibrationData.StateIndexes.Done
            Return
        End If

        DefaultGUISetup()
        SetMainTextWithWait("Setting up thermometers for magneto-resistance verification.")
        WaitAndDoEvents(cd.MinTextDisplayTime_sec)

        'Thermometer setup
        cd.RefTherm.PerformMRVerSetup()
        cd.CalTherm1.PerformMRVerSetup()
        cd.CalTherm2.PerformMRVerSetup()

        cd.MRVer.SetCurrentFieldAndTemperatureToInitialValues()

        'Add a comment the log file indicating the start of temperature verification
        cd.AddComment("Starting MR verification")
        cd.State += 1

    End Sub

    'MRVerSaveStateAndSetAndWait
    Private Sub MRVerSaveStateAndSetAndWait()
        'Robustness: write the state to disk before going to the next setpoint
        WriteStateToFile()

        'State specific comands
        DefaultGUISetup()
        StartMultiVuTAndHUpdate()
        SetMainTextWithWait(MRVerText("Going to " & TAndHString(cd.MRVer.CurrentTemperature_K, cd.MRVer.CurrentField_Oe) & "."))
        MyDoEvents()
        cd.MRVer.SendCurrentTemperatureAndFieldToMultiVu()
        WaitForSetpoint(cd.MRVer.CurrentTemperature_K, cd.MRVer.CurrentField_Oe)

        'Transition to next state
        cd.State += 1

    End Sub

    'MRVerStability
    Private Sub MRVerStability()
        Dim isStable As Boolean
        Dim isStableOnLastLoopPass As Boolean
        Dim SuccessfulStabilityTest As Boolean
        Dim refThermStabilityMonitor As StabilityMonitor
        Dim CT1StabilityMonitor As StabilityMonitor
        Dim CT2StabilityMonitor As StabilityMonitor

        DefaultGUISetup()
        StartMultiVuTAndHUpdate()

        SetMainTextWithWait(MRVerText("Waiting for stable readings at " & TAndHString(cd.MRVer.CurrentTemperature_K, cd.MRVer.CurrentField_Oe) & "."))
        MyDoEvents()

        ' skip stability monitoring if in simulation mode
        If cd.SimulateAll Then
            WaitAndDoEvents(cd.MinTextDisplayTime_sec)
            cd.State = cd.State + 1
            Exit Sub
        End If

        Dim inst As LocalQDInstrument = QDInstSingleton.Instance

        'Initialize the timeout timer and the variables that track
        'stability and timeout condition.
        isStableOnLastLoopPass = False
        isStable = False
        SuccessfulStabilityTest = False

        StartTimeoutTimer(cd.tau_sec(cd.MRVer.CurrentTemperature_K) * cd.StabilityTimeoutAfterNumTimeConstants)
        Do
            'Create new stability monitors for the next measurement series
            refThermStabilityMonitor = New StabilityMonitor
            CT1StabilityMonitor = New StabilityMonitor
            CT2StabilityMonitor = New StabilityMonitor

            'After the wait time, all and CalTherm resitances within tolerance
            'then the measurement is stable.
            StartWaitTimer(cd.tau_sec(cd.MRVer.CurrentTemperature_K))
            Do
                refThermStabilityMonitor.AddPt(inst.GetTimeStamp(), cd.RefTherm.GetMRVerReading())
                If cd.CalTherm1.Enabled Then
                    CT1StabilityMonitor.AddPt(inst.GetTimeStamp(), cd.CalTherm1.GetMRVerReading)
                End If

                If cd.CalTherm2.Enabled Then
                    CT2StabilityMonitor.AddPt(inst.GetTimeStamp(), cd.CalTherm2.GetMRVerReading)
                End If

                WaitAndDoEvents(CSng(cd.MRVer.WaitBetweenReadings_sec))
            Loop Until waitReached

            'Test for stability
            isStable = Me.IsStable(refThermStabilityMonitor, cd.MRVer.StabilityCriterion_pct, "Ref")
            If isStable And cd.CalTherm1.Enabled Then
                isStable = Me.IsStable(CT1StabilityMonitor, cd.MRVer.StabilityCriterion_pct, cd.CalTherm1.SerialNumberInfo.SerialNumber)
            End If

            If isStable And cd.CalTherm2.Enabled Then
                isStable = Me.IsStable(CT2StabilityMonitor, cd.MRVer.StabilityCriterion_pct, cd.CalTherm2.SerialNumberInfo.SerialNumber)
            End If

            If isStable And isStableOnLastLoopPass Then
                SuccessfulStabilityTest = True
                Exit Do
            Else
                isStableOnLastLoopPass = isStable
            End If

            'Continue the timeout loop
        Loop Until timeoutReached

        If Not SuccessfulStabilityTest Then
            WriteMessageToLog("Timed out waiting for stable readings at " & TAndHString(cd.MRVer.CurrentTemperature_K, cd.MRVer.CurrentField_Oe) & ". Taking data anyway.")
        End If

        'The next state
        cd.State = cd.State + 1

    End Sub

    'MRVerReadData
    Private Sub MRVerReadData()
        DefaultGUISetup()
        StartMultiVuTAndHUpdate()

        SetMainTextWithWait(MRVerText("Reading thermometer data at " & TAndHString(cd.MRVer.CurrentTemperature_K, cd.MRVer.CurrentField_Oe) & "."))
        MyDoEvents()
        Dim inst As LocalQDInstrument = QDInstSingleton.Instance

        Dim r1 As Double
        Dim r2 As Double
        Dim rAvg1 As Double
        Dim rAvg2 As Double
        Dim h As Double
        Dim hStatus As QDInstrumentBase.FieldStatus

        If cd.SimulateAll Then
            WaitAndDoEvents(cd.MinTextDisplayTime_sec)
            If cd.CalTherm1.Enabled Then
                r1 = cd.CalTherm1.SimulatedTemperatureWithMRError(cd.MRVer.CurrentTemperature_K, cd.MRVer.CurrentField_Oe, True)
            End If
            If cd.CalTherm2.Enabled Then
                r2 = cd.CalTherm2.SimulatedTemperatureWithMRError(cd.MRVer.CurrentTemperature_K, cd.MRVer.CurrentField_Oe, True)
            End If

            cd.AddMRVerData(inst.GetTimeStamp(), cd.MRVer.CurrentTemperature_K, r1, r2, cd.MRVer.CurrentField_Oe)

        Else
            Dim R0Readings As New List(Of Double)
            Dim r1Readings As New List(Of Double)
            Dim r2Readings As New List(Of Double)
            Dim hReadings As New List(Of Double)

            For i As Integer = 1 To cd.MRVer.NumAverages

                R0Readings.Add(cd.RefTherm.GetMRVerReading())

                If cd.CalTherm1.Enabled Then
                    r1Readings.Add(cd.CalTherm1.GetMRVerReading)
                End If

                If cd.CalTherm2.Enabled Then
                    r2Readings.Add(cd.CalTherm2.GetMRVerReading)
                End If

                inst.GetField(h, hStatus)
                hReadings.Add(h)
                WaitAndDoEvents(CSng(cd.MRVer.WaitBetweenReadings_sec))

            Next
            rAvg1 = 0
            rAvg2 = 0
            If r1Readings.Count > 0 Then rAvg1 = r1Readings.Average()
            If r2Readings.Count > 0 Then rAvg2 = r2Readings.Average()

            cd.AddMRVerData(inst.GetTimeStamp(), R0Readings.Average(), rAvg1, rAvg2, hReadings.Average())
        End If
        cd.State = cd.State + 1
    End Sub

    'MRVerGotoNextStep
    Private Sub MRVerGotoNextStep()
        Dim DoneCondition As Boolean
        DoneCondition = cd.MRVer.SetCurrentFieldAndTemperatureToNextFieldAndTemperatureAndReportDoneCondition()

        If DoneCondition Then
            cd.MRVer.ProcedureComplete = True
            WriteStateToFile()
            Dim inst As LocalQDInstrument = QDInstSingleton.Instance
            inst.SetField(0, 200, QDInstrumentBase.FieldApproach.Linear, QDInstrumentBase.FieldMode.Persistent)
            cd.State += 1
        Else
            cd.State = CalibrationData.StateIndexes.MRVerSaveStateAndSetAndWait
        End If
    End Sub

    'MRVerTestResults
    Private Sub MRVerTestResults()
        ' Unlike temperature verification, a failure here does not stop the run. Post operations
        ' are skipped for failing thermometers and the result only appears in the report.
        DefaultGUISetup()

        'Stop logging, stopping services and then setting the instrument to record
        'the UserTemp value slows down the process of stopping the services.  This SetMainTextWithWait
        'will help alert the user that there is going to be a delay in the next text.
        SetMainTextWithWait("Performing post magneto-resistance verification operations.")
        WaitAndDoEvents(cd.MinTextDisplayTime_sec)

        'Stop services if required
        If cd.MRVer.StopServicesForPostVerificationOperations Then
            StopOrStartServices(True)
        End If

        Dim s As String
        Dim ErrReport As String
        ErrReport = "Verification results: "
        s = ""

        'Test CT1 MRVer result and perform post-TVer opertions
        If cd.CalTherm1.Enabled Then
            If MRVerErrorReport(cd.CalTherm1, s) Then
                cd.CalTherm1.PerformPostMRVerOperations()
            End If

            ErrReport = ErrReport & vbNewLine & vbNewLine & s
        End If

        If cd.CalTherm2.Enabled Then
            If MRVerErrorReport(cd.CalTherm2, s) Then
                cd.CalTherm2.PerformPostMRVerOperations()
            End If

            ErrReport = ErrReport & vbNewLine & vbNewLine & s
        End If

        If cd.MRVer.StopServicesForPostVerificationOperations Then
            StopOrStartServices(False)
        End If

        'ErrReport should be good to go at this point

        SetMainText(ErrReport)
        WaitAndDoEvents(cd.MinTextDisplayTime_sec)

        'Go to next state
        cd.State = cd.State + 1

    End Sub
#End Region

#Region "States Following Data Collection"

    ' ********************************************************
    ' Done

    'Done
    Private Sub Done()

        'Stop the instrument from trying to control field or temperature in a loop
        WriteStateToFile()
        ' The state is saved before the instrument's logging and user temperature control are
        ' stopped. The final report is rebuilt from the stored verification data, not carried over
        ' from the earlier result screens.
        Dim inst As LocalQDInstrument = QDInstSingleton.Instance
        inst.StopLogging()
        inst.StopUserTemp()

        DefaultGUISetup()
        btnNext.Enabled = True

        'Perform post calibration steps
        Dim s As String
        Dim errReport As String = "The calibration process is complete."
        s = ""

        'Tally TVer PostVerificationOperations
        If cd.TVer.RunProcedure Then
            If cd.CalTherm1.Enabled Then
                TVerErrorReport(cd.CalTherm1, s)
                errReport = errReport & vbNewLine & vbNewLine & s
            End If

            If cd.CalTherm2.Enabled Then
                TVerErrorReport(cd.CalTherm2, s)
                errReport = errReport & vbNewLine & vbNewLine & s
            End If
        End If

        If cd.MRVer.RunProcedure Then
            If cd.CalTherm1.Enabled Then
                MRVerErrorReport(cd.CalTherm1, s)
                errReport = errReport & vbNewLine & vbNewLine & s
            End If

            If cd.CalTherm2.Enabled Then
                MRVerErrorReport(cd.CalTherm2, s)
                errReport = errReport & vbNewLine & vbNewLine & s
            End If
        End If

        errReport = errReport & vbNewLine & vbNewLine & "Press Next to exit."

        SetMainText(errReport)
        WaitForBackOrNext()

        'Stop the state machine
        Throw New ExitException

    End Sub

    'ErrorState
    Private Sub ErrorState()
        DefaultGUISetup()
        btnBack.Enabled = False
        btnNext.Enabled = True

        Dim msg As String = "An error was encountered:" & vbNewLine & vbNewLine _
                & errorString & vbNewLine & vbNewLine

        ' The restart hint is shown only once an output folder exists, since no state files can
        ' have been written before that.
        If cd.OutputPath <> "" Then
            msg = msg & _
               "After fixing the problem, the calibration can be restarted using one of the *.xml files located at " & cd.OutputPath _
               & vbNewLine & vbNewLine
        End If

        msg = msg & "Press Next to exit."
        SetMainText(msg)
        MyDoEvents()
        WaitForBackOrNext()

    End Sub

    'Save
    Private Sub Save()
        WriteStateToFile()
        DefaultGUISetup()
        btnBack.Enabled = True
        btnNext.Enabled = True
        SetMainText("Wrote to xml.")
        MyDoEvents()
        WaitForBackOrNext()
        ' After saving, the run ends through Done whatever button is pressed. Back only changes
        ' the state before it is overwritten here.
        cd.State = CalibrationData.StateIndexes.Done
    End Sub


#End Region

#End Region

#Region "State machine support functions"

    'Performs proper setup of thermometers when restarting a calibration
    Private Sub PerformRestartThermometerSetup(ByRef therm As Thermometer)

        ' Only setups that had already been performed before the interruption are repeated. Tables
        ' for a completed procedure are rebuilt, because the run continues past the states that
        ' would normally create them.
        If cd.TCal.RunProcedure And therm.TCalSetup.SetupHasBeenPerformed Then
            therm.PerformTCalSetup()
        End If

        If cd.TCal.RunProcedure And cd.TCal.ProcedureComplete Then
            Make_RT_Tables()
        End If

        If cd.TVer.RunProcedure And therm.TVerSetup.SetupHasBeenPerformed Then
            therm.PerformTVerSetup()
        End If

        If cd.MRCal.RunProcedure And therm.MRCalSetup.SetupHasBeenPerformed Then
            therm.PerformMRCalSetup()
        End If

        If cd.MRCal.RunProcedure And cd.MRCal.ProcedureComplete Then
            MakeMRTables()
        End If

        If cd.MRVer.RunProcedure And therm.MRVerSetup.SetupHasBeenPerformed Then
            therm.PerformMRVerSetup()
        End If
    End Sub

    Private Sub Make_RT_Tables()
        cd.CalTherm1.Make_RT_Table(cd.TCal.TableMaxTemperature_K, cd.TCal.TableMinTemperature_K, cd.OutputPath)
        cd.CalTherm2.Make_RT_Table(cd.TCal.TableMaxTemperature_K, cd.TCal.TableMinTemperature_K, cd.OutputPath)
    End Sub

    Private Sub MakeMRTables()
        cd.CalTherm1.MakeMRTable(cd.MRCal.TableMaxTemperature_K, cd.MRCal.TableMinTemperature_K, cd.MRCal.TableMaxField_Oe, cd.OutputPath)
        cd.CalTherm2.MakeMRTable(cd.MRCal.TableMaxTemperature_K, cd.MRCal.TableMinTemperature_K, cd.MRCal.TableMaxField_Oe, cd.OutputPath)
    End Sub

    Private Sub StartMultiVuTAndHUpdate()
        runUpdate = True
        If Not UpdateTextWorker.IsBusy Then
            UpdateTextWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' The field is waited for first and then the temperature, each phase with its own timeout. A
    ''' field timeout always throws StopException. A temperature timeout throws unless
    ''' AchieveLowestTemperature is set, in which case it is logged and the routine returns as if
    ''' the setpoint were reached.
    ''' </summary>
    Private Sub WaitForSetpoint(ByVal TSet As Double, ByVal HSet As Double, Optional ByVal AchieveLowestTemperature As Boolean = False, Optional ByVal WaitForField As Boolean = True)
        ' Routine to wait for instrument to settle at the temperature and field
        ' Optional parameter AchieveLowestTemperature when true makes the routine wait for lowest topped out temperature
        ' Parameter WaitForField, when true make the routine wait for field and when false does not wait for field. Default value
        ' is true, wait for field.
        ' Throws StopException if timout is exceeded.

        Dim inst As LocalQDInstrument = QDInstSingleton.Instance

        'Wait 5 seconds to make sure hte instrument has time to start the approach
        WaitAndDoEvents(5)  'seconds

        StartTimeoutTimer(cd.SetPointTimeout_sec)

        ' The first argument of WaitConditionReached is the only one that differs between the two
        ' phases, False here and True below. This phase's timeout message reports the field.
        Do While Not inst.WaitConditionReached(False, WaitForField, False, False)

            WaitAndDoEvents(1)  'seconds
            If timeoutReached Then
                Throw New StopException("Failed to reach " & Format(HSet, H_FORMAT) & "  Oe within timeout.")
            End If
        Loop
        ' The timeout timer is restarted, so the temperature phase gets its full allowance
        ' regardless of how long the field took.
        If AchieveLowestTemperature Then
            StartTimeoutTimer(cd.LowestTemperatureTimeout_sec)
        Else
            StartTimeoutTimer(cd.SetPointTimeout_sec)
        End If

        Do While Not inst.WaitConditionReached(True, WaitForField, False, False)
            WaitAndDoEvents(1)  'seconds

            If timeoutReached Then
                If AchieveLowestTemperature Then
                    WriteMessageToLog("Timed out waiting for lowest temperature. Continuing...")
                    Exit Do
                Else
                    Throw New StopException("Failed to reach " & TAndHString(TSet, HSet) & ".")
                End If

            End If
        Loop
    End Sub

    ''' <summary>
    ''' Windows Forms timers tick on the UI thread, so timeoutReached only changes while messages
    ''' are being pumped. Every loop that waits on it must call MyDoEvents or WaitAndDoEvents. The
    ''' flag is cleared before starting, so a tick left over from an earlier use cannot end the new
    ''' wait at once.
    ''' </summary>
    Private Sub StartTimeoutTimer(ByVal TimeoutSec As Double)
        timeoutReached = False
        ' The interval is in whole milliseconds. For example, a tau of 60 s times a multiplier of
        ' 10 gives 600 s and an interval of 600000. A result below 1 ms is rejected by the Timer
        ' as out of range. Values beyond Integer range, about 2147483 s, overflow CInt.
        timeoutTimer.Interval = CInt(TimeoutSec * 1000)
        timeoutTimer.Start()
    End Sub

    ''' <summary>
    ''' This is a one-shot wait with the same rules as the timeout timer: the flag is reset first,
    ''' and the Tick handler stops the timer after setting waitReached. The same timer is reused by
    ''' the stability windows, the service start/stop wait and the temperature-status wait. Those
    ''' must not overlap.
    ''' </summary>
    Private Sub StartWaitTimer(ByVal WaitTimeSec As Double)
        waitReached = False
        waitTimer.Interval = CInt(WaitTimeSec * 1000)
        waitTimer.Start()
    End Sub

    ''' <summary>
    ''' Every state starts here. Buttons are disabled, the file and serial-number controls are
    ''' hidden and the live readout is switched off, so a state must enable or show whatever it
    ''' needs after this call.
    ''' </summary>
    Private Sub DefaultGUISetup()
        'Default GUI settings
        btnBack.Enabled = False
        btnNext.Enabled = False
        btnBrowse.Visible = False
        lblPrompt1.Visible = False
        lblPrompt2.Visible = False
        tbInput1.Visible = False
        tbInput2.Visible = False

        'Hide other GUI objects created for the init/restart states
        lblRefThermFile.Visible = False
        tbRefThermFileName.Visible = False
        btnBrowseRefTherm.Visible = False
        lblCalTherm1File.Visible = False
        tbCalTherm1FileName.Visible = False
        btnBrowseCalTherm1.Visible = False
        lblCalTherm2File.Visible = False
        tbCalTherm2FileName.Visible = False
        btnBrowseCalTherm2.Visible = False

        'Stop the updated temperature/field textbox
        runUpdate = False
    End Sub

    ''' <summary>
    ''' The log is appended to and closed on each call. Before OutputPath is set, messages are
    ''' dropped, and a write failure is ignored so that logging can never stop the state machine.
    ''' </summary>
    Private Sub WriteMessageToLog(ByVal s As String)

        'Don't write anything if the output path variable has not been initialized.
        If cd.OutputPath = "" Then Return

        Dim tw As StreamWriter = Nothing
        Try
            tw = New StreamWriter(LogFileName(), True)
            tw.WriteLine(Now.ToString("yyyy'-'MM'-'dd' 'HH':'mm':'ss") + " " & cd.State.ToString & ": " & s)
            tw.WriteLine(StrDup(80, "-"))
            tw.Close()
        Catch ex As Exception

            'there are so many places that messages get written to the log, and most of them are in
            'state machine functions; this error message might get repeated quite a few times for
            'the same error, so we're going to bail on the first error rather than spam the user.
            Exit Sub

        End Try
    End Sub

    Private Function LogFileName() As String
        ' OutputPath is joined without a separator, so it must already end with one.
        ' CalibrationStartTime keeps the log name fixed for the whole run, unlike the state files.
        Return cd.OutputPath & cd.CalibrationName & "_" & cd.CalibrationStartTime & ".txt"
    End Function

    Private Sub SetMainText(ByVal s As String)
        tbMain.Text = s
        WriteMessageToLog(s)
    End Sub

    Private Sub SetMainTextWithNext(ByVal s As String)
        SetMainText(s & vbNewLine & vbNewLine & "Press Next to continue.")
    End Sub

    Private Sub SetMainTextWithWait(ByVal s As String)
        SetMainText(s & vbNewLine & vbNewLine & "Please wait...")
    End Sub

    Private Function TCalText(ByVal msg As String) As String
        Return "Temperature calibration" & vbNewLine & vbNewLine & msg
    End Function

    Private Function TVerText(ByVal msg As String) As String
        Return "Temperature verification" & vbNewLine & vbNewLine & msg
    End Function

    Private Function MRCalText(ByVal msg As String) As String
        Return "Magneto-resistance calibration" & vbNewLine & vbNewLine & msg
    End Function

    Private Function MRVerText(ByVal msg As String) As String
        Return "Magneto-resistance verification" & vbNewLine & vbNewLine & msg
    End Function

    Private Function TAndHString(ByVal T As Double, ByVal H As Double) As String
        Return Format(T, T_FORMAT) & " K and " & Format(H, H_FORMAT) & " Oe"
    End Function

    Private Function TString(ByVal T As Double) As String
        Return Format(T, T_FORMAT) & " K"
    End Function

    ''' <summary>
    ''' The worst error is chosen by magnitude but keeps its sign. For example, errors of -0.30 %
    ''' and 0.20 % give -0.30 %, which fails a 0.25 % criterion. A NaN never becomes the worst
    ''' value, because comparisons with NaN are false, so NaNs are flagged separately and always
    ''' fail. With no data points the worst error stays 0 and the thermometer passes. The limit
    ''' itself is inclusive.
    ''' </summary>
    Private Function TVerErrorReport(ByRef therm As Thermometer, ByRef report As String) As Boolean
        Dim worstError As Double = 0 'Percent
        Dim hasNaN As Boolean = False
        For Each pt As Thermometer.TVerPt In therm.TVerData
            If Double.IsNaN(pt.Err_pct) Then
                hasNaN = True
            End If
            If Abs(pt.Err_pct) > Abs(worstError) Then
                worstError = pt.Err_pct
            End If
        Next
        report = "Thermometer " & therm.SerialNumberInfo.SerialNumber & " "
        TVerErrorReport = False
        If hasNaN Then
            report = report & "failed Temperature Verification. Not-a-number entries present."
            TVerErrorReport = False
        Else
            If Abs(worstError) <= therm.TVerPassCriterion_pct Then
                report = report & "passed"
                TVerErrorReport = True
            Else
                report = report & "failed"
                TVerErrorReport = False
            End If
            report = report & " Temperature Verification. The largest error is " & Format(worstError, PCT_FORMAT) & " % and the pass criterion is " & Format(therm.TVerPassCriterion_pct, PCT_FORMAT) & " %."
        End If


    End Function

    ''' <summary>
    ''' Same rules as TVerErrorReport, applied to the MR verification points and
    ''' MRVerPassCriterion_pct.
    ''' </summary>
    Private Function MRVerErrorReport(ByRef therm As Thermometer, ByRef report As String) As Boolean
        ' Thermometer is passed by reference to allow other properties to be accessed in this function
        Dim worstError As Double = 0 'Percent
        Dim hasNaN As Boolean = False
        For Each pt As Thermometer.MRVerPt In therm.MRVerData
            If Double.IsNaN(pt.Err_pct) Then
                hasNaN = True
            End If
            If Abs(pt.Err_pct) > Abs(worstError) Then
                worstError = pt.Err_pct
            End If
        Next

        report = "Thermometer " & therm.SerialNumberInfo.SerialNumber & " "
        MRVerErrorReport = False
        If hasNaN Then
            report = report & "failed MR Verification. Not-a-number entries present."
            MRVerErrorReport = False
        Else
            If Abs(worstError) <= therm.MRVerPassCriterion_pct Then
                report = report & "passed"
                MRVerErrorReport = True
            Else
                report = report & "failed"
                MRVerErrorReport = False
            End If
            report = report & " MR Verification. The largest error is " & Format(worstError, PCT_FORMAT) & " % and the pass criterion is " & Format(therm.MRVerPassCriterion_pct, PCT_FORMAT) & " %."
        End If


    End Function

#Region "Next/back support functions"

    'Used to test whether a back or next operation was requested.
    Protected Enum Direction
        Stationary = 0
        Back = 1
        Forward = 2
    End Enum

    'Function that is run after variable initialization during startup that reads 
    'simulated back/next commands from a list of strings that are generated in the
    'mainform_load function if the command line switch -GUIFile is used.
    Private Sub GetGUISimulationRequest()

        ' Return if there is nothing to do
        If GUISimulationItems.Count = 0 Then
            Return
        End If

        ' Only one script line is handled per poll. Next and Back lines wait at the head of the
        ' list until the matching button is enabled. That keeps the script in step with the
        ' screens. Input lines are applied whenever they reach the head.
        Dim s As String = GUISimulationItems.Item(0)
        If s = "Next" And btnNext.Enabled Then
            nextRequested = True
            GUISimulationItems.RemoveAt(0)
        ElseIf s = "Back" And btnBack.Enabled Then
            backRequested = True
            GUISimulationItems.RemoveAt(0)
        ElseIf s.Contains("Input1:") Then
            tbInput1.Text = Replace(s, "Input1:", "")
            GUISimulationItems.RemoveAt(0)
        ElseIf s.Contains("Input2:") Then
            tbInput2.Text = Replace(s, "Input2:", "")
            GUISimulationItems.RemoveAt(0)
        End If

    End Sub

    'Looks to see if a next or back has occured; sets the state appropriately and clears the user command
    Private Function TestBackOrNext(Optional ByVal backState As Integer = -1, _
                                    Optional ByVal nextState As Integer = -1) As Direction
        ' A script step is applied before the flags are tested, so a scripted Next or Back is
        ' acted on in the same pass. If both flags are set, Next wins and the Back request stays
        ' pending.
        If SimulatingGUI Then
            GetGUISimulationRequest()
        End If

        If nextRequested Then
            nextRequested = False
            ' -1 means a relative move of one state. Any other value is an absolute StateIndexes
            ' value, so callers that pass numbers depend on the order of that enum.
            If nextState = -1 Then
                cd.State += 1
            Else
                cd.State = nextState
            End If

            Return Direction.Forward
        End If

        If backRequested Then
            backRequested = False
            If backState = -1 Then
                cd.State -= 1
            Else
                cd.State = backState
            End If
            Return Direction.Back

        End If
        Return Direction.Stationary
    End Function

    ''' <summary>
    ''' The state has already been changed by TestBackOrNext when this returns. The caller must not
    ''' advance cd.State again for the same click, unless it means to skip a further state. The 100
    ''' ms sleep sets how often the buttons are polled.
    ''' </summary>
    Private Function WaitForBackOrNext(Optional ByVal backState As Integer = -1, _
                                    Optional ByVal nextState As Integer = -1) As Direction
        Dim dir As Direction

        Do
            dir = TestBackOrNext(backState, nextState)
            MyDoEvents()
            Sleep(100) 'ms
        Loop Until dir <> Direction.Stationary 'forward or back results in an exit from the loop

        Return dir
    End Function
#End Region

    ''' <summary>
    ''' Every wait in the state machine passes through here, so this is the only place an Abort
    ''' click takes effect. The flag is cleared before the dialog so that a single request produces
    ''' a single question. Choosing OK throws AbortException out of whatever state is running, and
    ''' Cancel lets the state carry on.
    ''' </summary>
    Private Sub MyDoEvents()
        Application.DoEvents()
        If abortRequested Then
            abortRequested = False

            If MessageBox.Show(Me, "Are you sure you want to abort the calibration?", "Abort?", _
                MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, _
                MessageBoxDefaultButton.Button2, CType(16, MessageBoxOptions)) = Windows.Forms.DialogResult.OK Then

                Throw New AbortException
            End If
        End If
    End Sub

    ''' <summary>
    ''' The wait is split into 10 ms sleeps with a message pump between them, so timers, button
    ''' clicks and Abort are still handled. For example, 0.5 s gives 50 passes. The real duration is
    ''' longer by the time spent in DoEvents. A wait of 0 runs no passes and pumps nothing, and a
    ''' negative wait cannot be converted to UInt32.
    ''' </summary>
    Protected Sub WaitAndDoEvents(ByVal WaitTimeSeconds As Single)
        Dim intervalCount As UInt32
        Dim i As UInt32

        intervalCount = CUInt((WaitTimeSeconds * 1000) / 10)
        For i = 1 To intervalCount
            MyDoEvents()
            Sleep(10) 'ms
        Next i

    End Sub


#Region "Serialization"

    'Serializes the current state of the calibration data into an xml file.
    Private Sub WriteStateToFile()
        ' Each save goes to a new file stamped to the second. Files from earlier setpoints are
        ' kept, and resuming from any of them repeats the run from that point. Two saves within
        ' the same second share a name, and the later one replaces the earlier.
        SerializeData(cd.OutputPath & cd.CalibrationName & "_" & Now.ToString("yyyyMMdd-HHmmss") & ".xml")
    End Sub

    'Opens an XML text writer and gets the serializer to do its work of completely
    'serializing the CalibrationData class.
    Private Sub SerializeData(ByVal fileName As String)
        ' The stylesheet instruction is written before the root element. Its href is relative, so
        ' the file displays with the stylesheet only where a Style folder sits beside it. The
        ' StreamWriter replaces any existing file of the same name.
        Dim writer As New XmlTextWriter(New System.IO.StreamWriter(fileName))
        writer.Formatting = Formatting.Indented
        writer.Indentation = 4
        writer.WriteProcessingInstruction("xml-stylesheet", "type=""text/xsl"" href=""Style/ThermCal.xsl""")
        Dim s As New XmlSerializer(cd.GetType)
        s.Serialize(writer, cd)
        writer.Close()
    End Sub

    'Reads the xml file specified and deserializes it into the cd variable.
    Private Function ReadStateFromFile(ByVal fileName As String) As Boolean

        ' On success the deserialized object replaces cd entirely. On failure cd is left as it
        ' was, because the assignment happens only after Deserialize returns. Only
        ' InvalidOperationException is handled. Other exceptions propagate, with the reader still
        ' closed in the Finally block.
        ReadStateFromFile = False
        Dim xmlTextReader As New XmlTextReader(New System.IO.StreamReader(fileName))
        ' With no resolver, external entities or DTDs referenced by the file are not fetched while
        ' it is read.
        xmlTextReader.XmlResolver = Nothing

        Dim deSerializer As New XmlSerializer(cd.GetType)
        Try
            cd = DirectCast(deSerializer.Deserialize(xmlTextReader), CalibrationData)
            cd.SetInternalVariables()
            Me.Text = cd.GUISettings.WindowTitle
            If cd.SimulateAll Then
                Me.Text = Me.Text & " **Simulating**"
            End If

            ReadStateFromFile = True

        Catch ex As InvalidOperationException

            Dim s As String
            Dim iex As Exception

            ' XmlSerializer wraps parse and format problems in InvalidOperationException. The
            ' inner exception tells which kind it was, while the outer message carries the "(line,
            ' column)" position.
            iex = ex.InnerException 'these errors are always caught as invalid operation exceptions, but the inner exception is the real clue to the problem.
            s = "Error reading file " & fileName & vbNewLine & vbNewLine

            If TypeOf iex Is FormatException Then

                'Parse the next for line number
                'Could not load type 'System.Double' from assembly 'mscorlib, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089'. Error is in XML document (55, 20).
                s = s & "Formatting error near " & GetLineNumberFromXMLExceptionMessage(ex.Message) & "This error is usually caused by an incorrectly formatted number somewhere above this line."
            ElseIf TypeOf iex Is XmlException Then
                s = s & "Invalid XML near " & GetLineNumberFromXMLExceptionMessage(ex.Message)
            Else
                'Don't do anything special with this
            End If

            s = s & vbNewLine & vbNewLine & "Please fix the file or select a different file."
            SetMainText(s)

        Finally
            xmlTextReader.Close()
        End Try

        If ReadStateFromFile Then
            cd.StartFile = fileName

            'Set the state machine appropriately. Force the state machine into the PromptForIniFile
            'state
            If cd.State = CalibrationData.StateIndexes.PromptForIniFile Then 'An error occured reading the state file
                savedState = CalibrationData.StateIndexes.SetupCalibrationAndChooseStartingState
            Else
                savedState = cd.State
            End If

            cd.State = CalibrationData.StateIndexes.PromptForIniFile
            nextRequested = True
            btnNext.Enabled = True
        End If
    End Function

    'This function parses an xml error message to find the line number based
    'on the parentheses notation. In an xml error message, the notation "...(line,col)..."
    'is used to indicated the location of the xml error. This function searches for that
    'text and returns just the line number. A prefix and suffix string are added as well.
    'This function is helpful when a file has a formatting error but the location of the 
    'error needs to be reported.
    Private Function GetLineNumberFromXMLExceptionMessage(ByVal msg As String) As String
        ' Picks the line out of the "(line, col)" part of a serializer message. For example,
        ' "There is an error in XML document (55, 20)." gives "line number 55.". The pattern is
        ' greedy, from the first "(" to the last ",", and it falls back to "unknown line number."
        ' when there is no match.
        Dim lineNumber As String = "unknown line number."
        Dim m As Match

        m = Regex.Match(msg, "\(.*,")
        If m.Success Then
            lineNumber = "line number " & Replace(Replace(m.Value, "(", ""), ",", "") & "."
        End If
        Return lineNumber
    End Function

    'Prompt the user to select an existing calibration XML file that will be used
    'to continue a previously scheduled calibration.

    Private Function GetXMLFilenameFromUser() As String
        ' Static, so the last folder chosen is reused for the whole session. For example, choosing
        ' "C:\a\b.xml" makes the next dialog open in "C:\a".
        Static LastFolderOpened As String = ""
        Dim OpenFileDialog1 As New OpenFileDialog
        With OpenFileDialog1
            .Title = "Open XML Calibration Configuration File"
            .Filter = "XML Files (*.xml)|*.xml|All files (*.*)|*.*"

            If LastFolderOpened = "" Then
                .InitialDirectory = CalibrationData.OUTPUT_PATH_BASE
            Else
                .InitialDirectory = LastFolderOpened
            End If

            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                Dim s As String = .FileName
                LastFolderOpened = Path.GetDirectoryName(s)
                Return s
            Else
                Return ""
            End If
        End With
    End Function

#End Region

    ''' <summary>
    ''' The form is placed 10 px below and right of the cursor. Manual start position is required
    ''' for the Location to be used.
    ''' </summary>
    Private Sub ShowFormAtCursor(ByVal TheForm As System.Windows.Forms.Form)
        TheForm.MaximizeBox = False
        TheForm.ShowInTaskbar = False
        TheForm.Location = New Point(MousePosition.X + 10, MousePosition.Y + 10)
        TheForm.StartPosition = FormStartPosition.Manual
        TheForm.Visible = False
        TheForm.Show(Me)
    End Sub

    ''' <summary>
    ''' The difference is relative to the reference reading. For example, a reference of 2.000 K and
    ''' a calibration reading of 2.010 K give |1 - 1.005| * 100 = 0.5 %. Both checks throw
    ''' StopException. One fires when the reading is too far from the reference, the other when it
    ''' is closer than 0.00001 % of it.
    ''' </summary>
    Private Sub CompareThermometersAndThrowExceptionOnFailure(ByVal RefThermT As Double, ByVal CalThermT As Double, ByVal Tolerance_pct As Double, ByVal CalThermSN As String)

        'What is the percent difference of the cal therm T from the ref therm T
        Dim diff As Double = Abs(1 - CalThermT / RefThermT) * 100

        'Throw exception if the cal therm is out of tolerance
        If diff > Tolerance_pct Then
            Throw New StopException("Thermometer " & CalThermSN & " reading is out of tolerance." & vbNewLine _
                                & CompareThermometerReadingsString(RefThermT, CalThermT, CalThermSN))
        End If

        'Throw exception if the thermometer is too close to the reference for comfort.
        If diff < 0.00001 Then
            Throw New StopException("Thermometer " & CalThermSN & " reading is too close to reference. This may indicate a setup problem." & vbNewLine _
                            & CompareThermometerReadingsString(RefThermT, CalThermT, CalThermSN))
        End If
    End Sub

    Private Function CompareThermometerReadingsString(ByVal RefThermT As Double, ByVal CalThermT As Double, ByVal CalThermSN As String) As String
        Return "Reference thermometer: " & Format(RefThermT, "0.00000") & " K." & vbNewLine _
                    & CalThermSN & " thermometer: " & Format(CalThermT, "0.00000") & " K."
    End Function


    ''' <summary>
    ''' Stopping first ends the user temperature control, then stops each listed service only if it
    ''' is running. Starting calls Start on every listed service. Each service gets up to 30 s to
    ''' reach the target status, polled once a second, before ThermometerException is thrown.
    ''' </summary>
    Private Sub StopOrStartServices(ByVal stopServices As Boolean)

        Dim failure_msg As String
        Dim currentStatus As ServiceProcess.ServiceControllerStatus

        If stopServices Then

            SetMainTextWithWait("Stopping services and then performing post-verification operations.")
            failure_msg = "Failed to stop service "
            currentStatus = ServiceProcess.ServiceControllerStatus.Stopped

            ' Stop the user temp service
            ' Withtout stopping user temp and leaving cals and field running, stopping
            ' the temp and field servicess will not accurately reflect temp regulation.
            Dim myQDInst As LocalQDInstrument = QDInstSingleton.Instance
            myQDInst.StopUserTemp()
        Else
            SetMainTextWithWait("Starting services.")
            failure_msg = "Failed to start service "
            currentStatus = ServiceProcess.ServiceControllerStatus.Running
        End If

        MyDoEvents()
        For Each s As String In cd.ServiceList

            Dim sc As New ServiceProcess.ServiceController(s)
            Try
                If stopServices Then
                    sc.Refresh()
                    If sc.Status = ServiceProcess.ServiceControllerStatus.Running Then
                        sc.Stop()
                    End If
                Else
                    sc.Start()
                End If
            Catch ex As InvalidOperationException
                Dim win32ex As ComponentModel.Win32Exception
                win32ex = ex.InnerException
                ' ERROR_ACCESS_DENIED is the Win32 code for a denied request. Reporting it
                ' separately lets the message tell the user which privilege is missing.
                If win32ex.NativeErrorCode = ERROR_ACCESS_DENIED Then
                    Throw New Thermometer.ThermometerException("ThermCal needs adminstrator access to stop services. Turn off UAC or run both MultiVu and ThermCal as administrator.")
                Else
                    Throw New Thermometer.ThermometerException(failure_msg & s & ".")
                End If
            End Try


            StartWaitTimer(30) ' allow up to 30 seconds for stop or start to occur
            Do Until sc.Status = currentStatus
                sc.Refresh()
                WaitAndDoEvents(1) 'seconds
                If waitReached Then
                    Throw New Thermometer.ThermometerException(failure_msg & s & ".")
                End If
            Loop
        Next

    End Sub

    ''' <summary>
    ''' The temperature status is polled once a second for up to 300 s. The loop exits on Near or
    ''' Stable and throws StopException on timeout.
    ''' </summary>
    Private Sub WaitForNearOrStableTemperature()
        SetMainTextWithWait("Waiting for near or stable temperature status to indicate that temperature service is running.")
        MyDoEvents()
        StartMultiVuTAndHUpdate() ' automattically report some temperature info to display user

        Dim myQDInst As QDInstrumentBase = QDInstSingleton.Instance
        StartWaitTimer(300) ' allow up to 300 seconds for temp control to start
        Dim TStatus As QDInstrumentBase.TemperatureStatus
        Dim TActual As Double
        Do
            WaitAndDoEvents(1) 'seconds
            myQDInst.GetTemperature(TActual, TStatus)
            If waitReached Then
                Throw New StopException("Failed to achieve near or stable temperature status after starting services.")
            End If
        Loop Until TStatus = QDInstrumentBase.TemperatureStatus.Near Or _
            TStatus = QDInstrumentBase.TemperatureStatus.Stable
    End Sub

    ' Produce an error report string with exception heading and all inner exception details, if any
    Private Function UnexpectedExceptionMessage(ByVal ex As Exception) As String
        ' Inner exceptions are followed recursively so that every nested error ends up in one
        ' string.
        Dim msg As String = ex.ToString
        If ex.InnerException IsNot Nothing Then
            msg = msg & vbNewLine & UnexpectedExceptionMessage(ex.InnerException)
        End If
        Return msg
    End Function

    Private Sub SetSafeState()
        ' set the instrument to the "safe state" on exit
        Dim myQDInst As LocalQDInstrument
        myQDInst = QDInstSingleton.Instance
        ' Only the user temperature control is stopped. The field and any set temperature are left
        ' as they are.
        If myQDInst IsNot Nothing Then
            ' Only shuts off the MultiVu user temperature service at this time,
            ' because calibration of the DynaCool operates at high temperature
            ' with no need to maintain condition to any smaller setpoint
            myQDInst.StopUserTemp()
        End If
    End Sub

    Private Function GetCFGFileFromUser(ByVal startingDirectory As String) As String

        ' Prompt for CFG File Name.
        Dim OpenFileDialog1 As New OpenFileDialog
        With OpenFileDialog1
            .Title = "Open Thermometer CFG File"
            .Filter = "CFG Files (*.cfg)|*.cfg|All files (*.*)|*.*"
            .InitialDirectory = startingDirectory

            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                Return .FileName
            Else
                Return ""
            End If
        End With
    End Function

    'TestForDoneGettingCFGFileNames
    Private Sub TestForDoneGettingCFGFileNames()
        ' Next is allowed only when every thermometer that asks for a file has one. A cancelled
        ' dialog returns "" and disables Next again.
        If (Not cd.RefTherm.CFGFileInfo.PromptUserForFile Or tbRefThermFileName.Text <> "") And _
            (Not cd.CalTherm1.CFGFileInfo.PromptUserForFile Or tbCalTherm1FileName.Text <> "") And _
            (Not cd.CalTherm2.CFGFileInfo.PromptUserForFile Or tbCalTherm2FileName.Text <> "") Then

            btnNext.Enabled = True
        Else
            btnNext.Enabled = False
        End If
    End Sub

#Region "Stability monitor"
    ' ******************************************************
    ' IsStable 
    Private Class StabilityMonitor
        ''' <summary>
        ''' Collects one thermometer's readings over a single stability window. Times are stored
        ''' relative to the first point, so the first t is 0. This keeps the values small in the
        ''' sums of squares used by IsStable.
        ''' </summary>
        Friend pts As New List(Of pt)
        Private StartTime As Double

        Friend Structure pt
            Dim t As Double
            Dim y As Double
        End Structure

        Friend Sub AddPt(ByVal time As Double, ByVal value As Double)
            Dim p As pt
            If pts.Count = 0 Then
                StartTime = time
                p.t = 0

            Else
                p.t = time - StartTime
            End If
            p.y = value
            pts.Add(p)
        End Sub

    End Class

    ''' <summary>
    ''' The reading is stable when the drift of a straight-line fit over the window is smaller than
    ''' the criterion fraction of the mean: |slope * (t_last - t_first)| &lt; mean * criterion_pct /
    ''' 100. For example, points at 0, 10, 20, 30 and 40 s reading 100.00, 100.01, 100.02, 100.03
    ''' and 100.04 ohm give a slope of 0.001 ohm/s and a drift of 0.04 ohm. With a 0.1 % criterion
    ''' the allowance is 0.10002 ohm, so the ratio is about 0.400 and the window counts as stable.
    ''' </summary>
    Private Function IsStable(ByRef sm As StabilityMonitor, ByVal StabilityCriterion_pct As Double, ByVal ThermName As String) As Boolean
        'The resistance is said to be stable if |a*DELTAt| < (yC*sc/100), where
        'a is the slope of the resistance line in Ohms/sec, DELTAt is the time between the first and last
        'points (seconds), yC is the average resistance (ohms) during this time, and sc is the
        'stability criterion (in percent).
        Dim stabilityRatio As Double
        Dim slope As Double
        ' With fewer than five points the fit is not trusted and the window is reported unstable.
        ' If tau_sec covers fewer than about five reading intervals, a window can never pass. For
        ' example, a 30 s tau with 10 s between readings collects about three points, and the
        ' stability state then always runs to its timeout.
        If sm.pts.Count < 5 Then
            Return False
        End If

        'Sum for linear regression algorithm and average
        Dim Sum_x As Double = 0
        Dim Sum_Xsq As Double = 0
        Dim Sum_y As Double = 0
        Dim Sum_xy As Double = 0
        Dim x_min As Double
        Dim x_max As Double
        x_min = sm.pts(0).t
        x_max = sm.pts(0).t
        For Each p As StabilityMonitor.pt In sm.pts

            If p.t < x_min Then
                x_min = p.t
            End If

            If p.t > x_max Then
                x_max = p.t
            End If

            Sum_x += p.t
            Sum_y += p.y
            Sum_Xsq += p.t * p.t
            Sum_xy += p.t * p.y

        Next

        Dim D As Double
        ' D is the sum of squared deviations of the times from their mean. For times 0, 10, 20, 30
        ' and 40 s it is 3000 - 100 * 100 / 5 = 1000. It is zero only when every point has the
        ' same time, which would make the slope a division by zero, so that case is reported
        ' unstable.
        D = (Sum_Xsq - Sum_x * Sum_x / sm.pts.Count)
        If D = 0 Then
            Return False
        End If

        ' Linear regression algorithm

        slope = (Sum_xy - Sum_x * Sum_y / sm.pts.Count) / D

        ' The mean reading is used as the scale of the allowed drift, so the criterion is
        ' relative. The logged "tau" is the time actually covered by the points, which can differ
        ' from the requested wait time.
        stabilityRatio = Abs(slope * (x_max - x_min)) / (Sum_y / sm.pts.Count * StabilityCriterion_pct / 100)
        WriteMessageToLog(ThermName & " stability ratio=" & Format(stabilityRatio, "0.000") & _
            ", tau=" & Format(x_max - x_min, H_FORMAT) & " sec, slope=" & slope & " K/s.")

        'If stabilityRatio is less than one, then the data are stable
        If stabilityRatio < 1 Then
            Return True
        Else
            Return False
        End If

    End Function
#End Region

#Region "Exceptions"
    Friend Class AbortException : Inherits ApplicationException
        ''' <summary>
        ''' Thrown from MyDoEvents once the user confirms the abort dialog.
        ''' </summary>
        Sub New()
            MyBase.New("Abort requested")
        End Sub
    End Class
    Friend Class StopException : Inherits ApplicationException
        ''' <summary>
        ''' Carries a message for the user. The second form also keeps the underlying exception.
        ''' </summary>
        Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Sub New(ByVal message As String, ByRef innerEx As Exception)
            MyBase.New(message, innerEx)
        End Sub
    End Class

    ''' <summary>
    ''' Thrown to end the state machine normally, after Done or ErrorState.
    ''' </summary>
    Friend Class ExitException : Inherits ApplicationException
    End Class
#End Region

#End Region

End Class
