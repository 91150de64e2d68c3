Partial Public Class MainFrm
    Inherits System.Windows.Forms.Form

    'boolean that is set true when the user wants to quit the program
    'boolean that is set true when the user wants to abort the test

    'boolean that is set true when the user wants to start the electrical test

    'boolean that is set true when the user wants to start the circulation loop test

    'boolean that is set true when the user wants to start the chamber gas tests

    'boolean that is set true when the user wants to start the chamber electrical tests

    'boolean that is set true when the user wants to start the compressor test

    'boolean that is set true when the user wants to run all tests

    'Bool that is set true when the user wants to run the impedance flow test

    'int used to count the number of errors during a test

    'constants
    'min and max temperatures
    Private Const MinTemperature As Double = 285.0
    ''' <summary>
    ''' Exclusive bounds used by ProcessThermometerResult.
    ''' </summary>
    Private Const MaxTemperature As Double = 305.0

    'compressor pump out pressure
    Private Const CasePumpTargetPressureTorr As Double = 100.0

    ''' <summary>
    ''' Shown as the tooltip only while in main loop circulation mode.
    ''' </summary>
    Private Const CircLoopTip As String = "Simple fixes: " & vbCrLf &
                                        "Check cable connected to mass flow controller on cryostat top plate" & vbCrLf &
                                        "Check cable connected to JQQ-6 on Cryostat Controller" & vbCrLf &
                                        "Check CAN connections and restart USB-CAN Controller"

    'Required by the Windows Form Designer


    'in here is the electrical test and only the electrical test
    Public Sub RunChamberElectricalTest()

        'disable all groups and enable the one for this test
        DisableAllGroupsExcept(grpChamberElectrical)

        'set the abort button to true and the start button to false so the user doesn't try to run 2 tests at once
        btnAbortChamberElectricalTest.Enabled = True
        btnStartChamberElectricalTest.Enabled = False

        'clear the results that may have been in here
        Call ClearResultsInGroup(grpChamberElectrical)
        ' errorCount is a shared field, so it must be reset for each run. Out-of-range readings
        ' add to it instead of throwing, so every thermometer and heater still gets a result.
        errorCount = 0

        Dim q As QdCan = QdCan.Instance

        ' This is set on the failure, abort and CAN error paths. The Finally block then throws
        ' TestFailedException, so callers stop. The exit path leaves it False, so Finally shows
        ' the failure count and does not throw.
        Dim TestFailed As Boolean = False

        Try

            lblChamberElectricalStatus.Text = "Initializing Temperature Control Module..."
            Call MyDoEvents()
            ' Node 3 is the node reported as the TCM in GetSerialNumbers. It is put
            ' pre-operational before the initialize write and switched to operational at
            ' SetOperational(TCM_NODE_ID).
            q.SetPreOperational(TCM_NODE_ID)

            'initialize the TCM
            CanList.NamedItem("INITIALIZE_TEMPERATURE_CONTROL").CanValue = 1

            'wait for its state to change to operational
            Call StartTimerForWaitingDuringTest(10)
            While CanList.NamedItem("INITIALIZE_TEMPERATURE_CONTROL").CanValue <> 1 And Not timedOut
                Call MyDoEvents()
                Threading.Thread.Sleep(100)
            End While
            'turn off the 10 second timeout on the timer
            timerForWaitingDuringTest.Stop()

            'if it failed, report an error
            If timedOut Then
                lblChamberElectricalStatus.Text = "Failed to initialize Temperature Control Module." & vbCrLf &
                "Verify that it is connected to CAN and turned on."
                Throw New TestFailedException
            End If

            'set the heartbeat timeout to 120 s so that it doesn't change modes while we are using it
            CanList.NamedItem("TCM_HEARTBEAT_TIMEOUT").CanValue = 120
            'turn on the heartbeat
            CanList.NamedItem("TCM_HEARTBEAT").CanValue = 1

            'switch to operational mode
            lblChamberElectricalStatus.Text = "Turning on the bridges..."
            MyDoEvents()
            q.SetOperational(TCM_NODE_ID)

            'turn on the bridges so we can read the temperature
            CanList.NamedItem("BLOCK_EXCITATION_UVOLTS").CanValue = 10000.0
            CanList.NamedItem("BLOCK_EXCITATION_MODE").CanValue = TBridgeExcitationMode.ConstantVoltage
            CanList.NamedItem("BLOCK_BRIDGE_MODE").CanValue = TBridgeMode.Normal

            CanList.NamedItem("NECK_EXCITATION_UVOLTS").CanValue = 10000.0
            CanList.NamedItem("NECK_EXCITATION_MODE").CanValue = TBridgeExcitationMode.ConstantVoltage
            CanList.NamedItem("NECK_BRIDGE_MODE").CanValue = TBridgeMode.Normal

            CanList.NamedItem("UPPER_NECK_EXCITATION_UVOLTS").CanValue = 10000.0
            CanList.NamedItem("UPPER_NECK_EXCITATION_MODE").CanValue = TBridgeExcitationMode.ConstantVoltage
            CanList.NamedItem("UPPER_NECK_BRIDGE_MODE").CanValue = TBridgeMode.Normal

            ' All three bridges are configured before this pause. The temperature reads come only
            ' after it.
            Call WaitAndDoEvents(5)

            'run block temperature test
            lblChamberElectricalStatus.Text = "Testing thermometers..."
            Dim Temperature As Double = CanList.NamedItem("BLOCK_TEMPERATURE").CanValue
            If Not ProcessThermometerResult(Temperature, trBlockT) Then
                errorCount += 1
            End If
            Call MyDoEvents()

            'run neck temperature test
            Temperature = CanList.NamedItem("NECK_TEMPERATURE").CanValue
            If Not ProcessThermometerResult(Temperature, trNeckT) Then
                errorCount += 1
            End If
            Call MyDoEvents()

            'run high neck temperature test
            Temperature = CanList.NamedItem("UPPER_NECK_TEMPERATURE").CanValue
            If Not ProcessThermometerResult(Temperature, trHighNeckT) Then
                errorCount += 1
            End If
            Call MyDoEvents()

            'run block heater test
            lblChamberElectricalStatus.Text = "Testing heaters..."
            Call MyDoEvents()
            CanList.NamedItem("BLOCK_HEATER_MODE").CanValue = THeaterMode.DiagOutputOn
            CanList.NamedItem("BLOCK_HEATER_POWER_SETPOINT").CanValue = HeaterSetpointWatts
            Call WaitAndDoEvents(HeaterStabilizationWaitSec)
            Dim BlockHeaterPower As Double = CanList.NamedItem("BLOCK_HEATER_POWER").CanValue
            ' The setpoint is zeroed before the result is judged. The heater is therefore driven
            ' only for about the 2 s wait, whatever the outcome.
            CanList.NamedItem("BLOCK_HEATER_POWER_SETPOINT").CanValue = 0
            If Not ProcessHeaterResult(BlockHeaterPower, HeaterSetpointWatts, trBlockH) Then
                errorCount += 1
            End If

            'run neck heater test
            CanList.NamedItem("NECK_HEATER_MODE").CanValue = THeaterMode.DiagOutputOn
            CanList.NamedItem("NECK_HEATER_POWER_SETPOINT").CanValue = HeaterSetpointWatts
            Call WaitAndDoEvents(HeaterStabilizationWaitSec)
            Dim NeckHeaterPower As Double = CanList.NamedItem("NECK_HEATER_POWER").CanValue
            CanList.NamedItem("NECK_HEATER_POWER_SETPOINT").CanValue = 0
            If Not ProcessHeaterResult(NeckHeaterPower, HeaterSetpointWatts, trNeckH) Then
                errorCount += 1
            End If

            'run high neck heater test
            CanList.NamedItem("UPPER_NECK_HEATER_MODE").CanValue = THeaterMode.DiagOutputOn
            CanList.NamedItem("UPPER_NECK_HEATER_POWER_SETPOINT").CanValue = HeaterSetpointWatts
            Call WaitAndDoEvents(HeaterStabilizationWaitSec)
            Dim HighNeckHeaterPower As Double = CanList.NamedItem("UPPER_NECK_HEATER_POWER").CanValue
            CanList.NamedItem("UPPER_NECK_HEATER_POWER_SETPOINT").CanValue = 0
            If Not ProcessHeaterResult(HighNeckHeaterPower, HeaterSetpointWatts, trHighNeckH) Then
                errorCount += 1
            End If

            ' Restores the 60 s heartbeat timeout, the same value SetSafeState writes.
            CanList.NamedItem("TCM_HEARTBEAT_TIMEOUT").CanValue = 60

        Catch ex As TestFailedException
            'set state to false if the test failed
            TestFailed = True
            ' The hardware is put in its safe state before the Finally block rethrows.
            Call SetSafeState()
        Catch ex As ApplicationExitException
            Call SetSafeState()
            ' TestFailed stays False on this path. Finally therefore reports errorCount and
            ' returns normally instead of throwing.
            Exit Sub
        Catch ex As AbortException
            lblChamberElectricalStatus.Text = "Chamber electrical test aborted."
            TestFailed = True
            Call SetSafeState()
            Exit Sub
        Catch ex As CANException
            Call SetSafeState()
            Call MsgBox(ex.Message, MsgBoxStyle.OkOnly, "CAN Error")
            lblChamberElectricalStatus.Text = "CAN error." & vbCrLf &
                "Please verify that the Temperature Control Module is turned on and connected to CAN, then try again"

            'set the testFailed flag to stop flagging errors in the finally
            TestFailed = True

            ' Exit Sub still runs the Finally block. Because TestFailed is True there, the CAN
            ' error is passed up as a TestFailedException.
            Exit Sub
        Finally

            'this part of the code is always executed before an exit statement in the try block
            EnableAllGroups()
            btnAbortChamberElectricalTest.Enabled = False
            btnStartChamberElectricalTest.Enabled = True

            'if abort button was pressed, a different message will be displayed
            If TestFailed = False Then

                If errorCount = 0 Then
                    lblChamberElectricalStatus.Text = "Chamber electrical test successful."
                ElseIf errorCount = 1 Then
                    lblChamberElectricalStatus.Text = "There was 1 failure during the chamber electrical test." & vbCrLf &
                                      "Correct the problem and then test again."
                Else
                    lblChamberElectricalStatus.Text = "There were " & errorCount & " failures during the chamber electrical test." & vbCrLf &
                                            "Correct the problems and then test again."
                End If
            Else
                'throw the exception again to record the failed test
                Throw New TestFailedException
            End If

        End Try

    End Sub


    Public Sub SetSafeState()

        'a test has failed before we were finished, so make the state as safe as possible before
        'returning control to the user
        QdCan.Instance.attempts = 1
        ' Each write has its own Try, so one CAN failure does not skip the remaining shutdown
        ' writes. Only CANException is swallowed; anything else propagates.
        Try
            CanList.NamedItem("CHAMBER_COMMAND").CanValue = TChamberGasSettings.Seal
        Catch ex As CANException

        End Try
        Try
            CanList.NamedItem("CIRCULATION_LOOP_STATE").CanValue = TCirculationLoopSettings.SealCircLoop
        Catch ex As CANException

        End Try
        Try
            CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = 60
        Catch ex As CANException

        End Try
        Try
            CanList.NamedItem("FIRST_STAGE_HEATER_POWER").CanValue = 0
        Catch ex As CANException

        End Try
        Try
            CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = 0
        Catch ex As CANException

        End Try
        Try
            CanList.NamedItem("CRYOPUMP_HEATER_POWER").CanValue = 0
        Catch ex As CANException

        End Try
        Try
            CanList.NamedItem("POT_HEATER_POWER").CanValue = 0
        Catch ex As CANException

        End Try
        Try
            CanList.NamedItem("IMPEDANCE_HEATER_POWER").CanValue = 0
        Catch ex As CANException

        End Try
        Try
            CanList.NamedItem("CIRC_PUMP_SWITCH").CanValue = 0
        Catch ex As CANException

        End Try
        Try
            CanList.NamedItem("BLOCK_HEATER_POWER_SETPOINT").CanValue = 0
        Catch ex As CANException

        End Try
        Try
            CanList.NamedItem("UPPER_NECK_HEATER_POWER_SETPOINT").CanValue = 0
        Catch ex As CANException

        End Try
        Try
            CanList.NamedItem("NECK_HEATER_POWER_SETPOINT").CanValue = 0
        Catch ex As CANException

        End Try
        Try
            CanList.NamedItem("TCM_HEARTBEAT_TIMEOUT").CanValue = 60
        Catch ex As CANException

        End Try

    End Sub

    'wait x seconds during a test
    Public Sub WaitAndDoEvents(ByVal WaitTimeSeconds As Integer)
        Dim i As Integer
        ' The loop makes 10 passes of about 100 ms per requested second, because 1000 / 100 = 10.
        ' For example, 5 s gives 50 passes, plus the time spent handling events.
        For i = 1 To WaitTimeSeconds * 1000 / 100
            Call MyDoEvents()
            Threading.Thread.Sleep(100)
        Next i
    End Sub

    Private Function ProcessThermometerResult(ByVal T As Double, ByRef tr As TestReporter) As Boolean
        tr.Measured = Format(T, "0.00")
        ' Both bounds are exclusive, so exactly 285.0 or 305.0 fails. NaN fails both comparisons
        ' and is reported as a failure.
        If T < MaxTemperature And T > MinTemperature Then
            tr.Success = TriState.True
            Return True
        Else
            tr.Success = TriState.False
            Return False
        End If
    End Function

    'tolerance is a ratio
    Private Function ProcessHeaterResult(ByVal P As Double, ByVal PTarget As Double, ByRef tr As TestReporter) As Boolean
        tr.Measured = Format(P, "0.00")
        ' Pass window is strictly between 80% and 120% of PTarget. A target of 2 passes readings
        ' from 1.6 to 2.4, exclusive of both ends. A zero or negative target and a NaN reading
        ' always fail.
        If P < PTarget * 1.2 And P > PTarget * 0.8 Then
            tr.Success = TriState.True
            Return True
        Else
            tr.Success = TriState.False
            Return False
        End If
    End Function

    'pass in a groupbox, and all test reporter controls will be cleared
    Private Sub ClearResultsInGroup(ByVal grp As GroupBox)
        Dim ctrl As Control
        ' Only direct children of the group are searched. A TestReporter inside a nested container
        ' is not reset.
        For Each ctrl In grp.Controls
            If TypeOf ctrl Is TestReporter Then
                CType(ctrl, TestReporter).Reset()
            End If
        Next
    End Sub

    'pass in a groupbox, and all other groupboxes and the contextMenuStrips will be disabled
    Private Sub DisableAllGroupsExcept(ByVal currentGroup As GroupBox)
        Dim Ctrl As Control
        ' Only group boxes placed directly on the form are disabled. Group boxes nested in other
        ' containers keep their state.
        For Each Ctrl In Me.Controls
            If TypeOf Ctrl Is GroupBox Then
                If Ctrl IsNot currentGroup Then
                    Ctrl.Enabled = False
                End If
            End If
        Next
        ' The flow-test context menu is disabled too, so the flow mode cannot change during a
        ' test. EnableAllGroups turns it back on.
        cmFlowTest.Enabled = False
    End Sub

    'enable all the groupboxes
    Private Sub EnableAllGroups()
        Dim Ctrl As Control
        For Each Ctrl In Me.Controls
            If TypeOf Ctrl Is GroupBox Then
                Ctrl.Enabled = True
            End If
        Next
        cmFlowTest.Enabled = True
    End Sub

    'checks if the 3 dynacool services are running. returns false if any of them is running, true otherwise
    Private Function TestForServicesStopped() As Boolean
        ' A service that cannot be queried, such as one that is not installed, counts as not
        ' running, because every exception is swallowed.
        Dim ServicesRunning As Boolean = False
        Try
            Dim sc As New ServiceProcess.ServiceController("DynacoolTempCtrl")
            If sc.Status = ServiceProcess.ServiceControllerStatus.Running Then
                ServicesRunning = True
            End If
        Catch ex As Exception

        End Try
        Try
            Dim sc As New ServiceProcess.ServiceController("DynacoolMagnetCtrl")
            If sc.Status = ServiceProcess.ServiceControllerStatus.Running Then
                ServicesRunning = True
            End If
        Catch ex As Exception

        End Try
        Try
            Dim sc As New ServiceProcess.ServiceController("DynacoolCryostatCtrl")
            If sc.Status = ServiceProcess.ServiceControllerStatus.Running Then
                ServicesRunning = True
            End If
        Catch ex As Exception

        End Try
        If ServicesRunning Then
            Call MsgBox("One ore more DynaCool services are running." & vbCrLf & vbCrLf &
                        "You must stop all DynaCool services before running these tests.",
                        0 & vbExclamation, "Stop DynaCool Services")
        End If
        Return Not ServicesRunning
    End Function


    ''' <summary>
    ''' Button clicks are only seen while this runs. The abort and exit flags become exceptions
    ''' here, and each flag is cleared before its throw, so one click raises one exception.
    ''' </summary>
    Public Sub MyDoEvents()
        Application.DoEvents()
        If requestExit Then
            requestExit = False
            Throw New ApplicationExitException
        End If
        ' An exit request is checked first. If both flags are set, the exit exception is thrown
        ' and requestAbort stays set, so the next call throws AbortException.
        If requestAbort Then
            requestAbort = False
            Throw New AbortException
        End If
    End Sub

    Private Sub btnAbortElectrical_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAbortElectrical.Click
        ' Only the flag is set here. The abort takes effect when the running test next calls
        ' MyDoEvents.
        requestAbort = True
    End Sub

    Private Sub btnElectricalTest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnElectricalTest.Click
        ' Only the request is recorded here. timerForStartingTests_Tick checks the flag and runs the test
        ' outside this click handler.
        startElectricalTest = True
        StartTimerForStartingTest()
    End Sub

    Private Sub btnRunChamberGasTests_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRunChamberGasTests.Click
        startChamberGasTest = True
        StartTimerForStartingTest()
    End Sub

    Private Sub btnStartCircLoopTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartCircLoopTest.Click
        startCirculationTest = True
        StartTimerForStartingTest()
    End Sub

    Private Sub btnStartChamberElectricalTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartChamberElectricalTest.Click
        startChamberElectricalTest = True
        StartTimerForStartingTest()
    End Sub

    Private Sub btnStartCompressorTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartCompressorTest.Click
        startCompressorTest = True
        StartTimerForStartingTest()
    End Sub

    Private Sub btnRunAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRunAll.Click
        startAllTests = True
        StartTimerForStartingTest()
    End Sub

    Private Sub btnAbortCircLoopTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbortCircLoopTest.Click
        requestAbort = True
    End Sub

    Private Sub btnAbortChamberGasTests_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAbortChamberGasTests.Click
        requestAbort = True
    End Sub

    Private Sub btnAbortChamberElectricalTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbortChamberElectricalTest.Click
        requestAbort = True
    End Sub

    Private Sub timerForStartingTests_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerForStartingTests.Tick
        ' Stop the timer first so this handler runs once per request. The tests pump messages
        ' through MyDoEvents, so a running Windows Forms timer could tick again and re-enter here
        ' mid-test.
        timerForStartingTests.Stop()

        btnRunAll.Enabled = False

        Call GetSerialNumbers()

        'if startElectricalTest is true, then start the electrical test
        Try
            ' Each flag is cleared before its test runs. The flags are checked in this fixed
            ' order, so several requests set before one tick all run in that order. The service
            ' check is repeated for each test.
            If startElectricalTest Then
                startElectricalTest = False
                If TestForServicesStopped() Then
                    RunElectricalTest()
                End If
            End If
            If startCirculationTest Then
                startCirculationTest = False
                If TestForServicesStopped() Then
                    RunCirculationLoopTest()
                End If
            End If
            If startChamberGasTest Then
                startChamberGasTest = False
                If TestForServicesStopped() Then
                    RunChamberGasTest()
                End If
            End If
            If startChamberElectricalTest Then
                startChamberElectricalTest = False
                If TestForServicesStopped() Then
                    RunChamberElectricalTest()
                End If
            End If
            If startCompressorTest Then
                startCompressorTest = False
                If TestForServicesStopped() Then
                    RunCompressorTest()
                End If
            End If
            If startAllTests Then
                startAllTests = False
                If TestForServicesStopped() Then
                    ' Fixed order for run-all. A TestFailedException from any test skips the tests
                    ' after it. A test that only records failed readings lets the sequence
                    ' continue.
                    ' An exit closes the window during a test, which then returns: that ends the run.
                    RunElectricalTest()
                    If Me.IsDisposed Then Exit Try
                    RunChamberElectricalTest()
                    If Me.IsDisposed Then Exit Try
                    RunCompressorTest()
                    If Me.IsDisposed Then Exit Try
                    RunCirculationLoopTest()
                    If Me.IsDisposed Then Exit Try
                    RunChamberGasTest()
                End If
            End If
            If startImpedanceTest Then
                startImpedanceTest = False
                If TestForServicesStopped() Then
                    ImpedanceFlowForm.RunImpedanceFlowTest()
                End If
            End If

        Catch ex As TestFailedException

        End Try
        btnRunAll.Enabled = True
        ' Closed during a test: Mono's DoEvents drops the quit message (.NET posts it again) and
        ' posts none to a closed main form, so the program's message loop is ended here.
        If Me.IsDisposed Then My.Application.ApplicationContext.MainForm = Nothing : Application.ExitThread()
    End Sub

    'this function will get all of the serial numbers and put them into labels on the UI
    Private Sub GetSerialNumbers()

        Dim sn As String = ""

        Dim q As QdCan = QdCan.Instance

        Dim sromIn As QDSROM = QDSROM.Instance
        ' The SROM pumps messages through this while it waits up to 10 s for ready.
        sromIn.MyDoEventsMethod = AddressOf Application.DoEvents

        Try
            'try to get the cabinet SN
            q.AddNode(CRYO_NODE_ID)
            ' Node 5 supplies both the cabinet and cryostat numbers, and node 3 both the chamber
            ' and TCM numbers. The second argument tells them apart.
            sn = "Cabinet SN: " & sromIn.readSROMKey(CRYO_NODE_ID, 1, "Header:Serial_Number")
        Catch ex As SROMException
            sn = "Cabinet SN: not found."
        Catch ex As CANException
            sn = "Cabinet SN: cryostat controller (node " & CRYO_NODE_ID & ") not found."
        Finally
            ' The label is always overwritten, even on failure, so a serial number from an earlier
            ' run never stays on screen.
            lblCabSN.Text = sn
        End Try

        Try
            'try to get the cryostat SN
            q.AddNode(CRYO_NODE_ID)
            sn = "Cryostat SN: " & sromIn.readSROMKey(CRYO_NODE_ID, 2, "Header:Serial_Number")
        Catch ex As SROMException
            sn = "Cryostat SN: not found."
        Catch ex As CANException
            sn = "Cryostat SN: cryostat controller (node " & CRYO_NODE_ID & ") not found."
        Finally
            lblCryostatSN.Text = sn
        End Try

        Try
            'try to get the sample chamber SN
            q.AddNode(TCM_NODE_ID)
            sn = "Sample Chamber SN: " & sromIn.readSROMKey(TCM_NODE_ID, 2, "Header:Serial_Number")
        Catch ex As SROMException
            sn = "Sample Chamber SN: not found."
        Catch ex As CANException
            sn = "Sample Chamber SN: TCM (node " & TCM_NODE_ID & ") not found."
        Finally
            lblChamberSN.Text = sn
        End Try

        Try
            'try to get the TCM SN
            q.AddNode(TCM_NODE_ID)
            sn = "TCM SN: " & sromIn.readSROMKey(TCM_NODE_ID, 1, "Header:Serial_Number")
        Catch ex As SROMException
            sn = "TCM SN: not found."
        Catch ex As CANException
            sn = "TCM SN: TCM (node " & TCM_NODE_ID & ") not found."
        Finally
            lblTcmSN.Text = sn
        End Try

    End Sub

    'the maximum time that the program waits for any one event
    Private Sub timerForWaitingDuringTest_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerForWaitingDuringTest.Tick
        timerForWaitingDuringTest.Stop()
        ' This is the only place in this class that sets timedOut to True. It is read after the
        ' initialize wait.
        timedOut = True
    End Sub


    ' c:\QDLogs\WarmSystemTest\ on Windows; elsewhere QDLogs/WarmSystemTest/ in the home folder, since
    ' a path joined with "\" is one file name there.
    Friend Shared ReadOnly PDF_PATH_BASE As String = If(IO.Path.DirectorySeparatorChar = "\"c, "c:\QDLogs\WarmSystemTest\",
        IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "QDLogs", "WarmSystemTest") & "/")

    Private Sub SaveMainFormAsPdf()
        If Not IO.Directory.Exists(PDF_PATH_BASE) Then
            IO.Directory.CreateDirectory(PDF_PATH_BASE)
        End If
        'Create a unique filename.
        Dim FilePath As String = PDF_PATH_BASE & "WarmSystemTest_" & Now.ToString("yyyyMMdd-HHmm") & ".pdf"

        ' The label is set before the save call, so this text is on the form when
        ' Utils.SaveFormToPdf runs.
        lblPdfSaved.Text = "PDF saved to" & vbCrLf & FilePath

        'And save the form as a PDF file.
        Utils.SaveFormToPdf(Me, True, False, True, FilePath)
    End Sub

    Private Sub btnSavePdf_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSavePdf.Click
        Call SaveMainFormAsPdf()
    End Sub

    Private Sub SwitchToImpedanceFlowTestToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SwitchToImpedanceFlowTestToolStripMenuItem.Click
        ' The menu text names the mode you would switch to, not the current one. Items(0) must be
        ' this menu item.
        If runMainLoopCirculationNotImpedanceFlowTest Then
            cmFlowTest.Items(0).Text = "Switch to Main Loop Circulation"
            runMainLoopCirculationNotImpedanceFlowTest = False
            Call SetMainFlowText()
        Else
            cmFlowTest.Items(0).Text = "Switch to Impedance Flow Test"
            runMainLoopCirculationNotImpedanceFlowTest = True
            Call SetMainFlowText()
        End If
    End Sub

    Private Sub SetMainFlowText()
        ' True selects main loop circulation; False selects the impedance flow test.
        If runMainLoopCirculationNotImpedanceFlowTest Then
            trMainFlow.TestName = "Main Flow (slpm)"
            trMainFlow.Expected = ExpectedTextUsingRange(MainFlowSetSLPM * (1 - MainFlowTolerancePct / 100), MainFlowSetSLPM * (1 + MainFlowTolerancePct / 100), "0.00")
            trMainFlow.ToolTipText = CircLoopTip
            lblFlow.Text = "Main Loop Circulation:"
        Else
            trMainFlow.TestName = "Flow Rate (sccm)"
            trMainFlow.Expected = ExpectedTextUsingRange(TypicalImpedanceFlowSCCM * (1 - ImpedanceFlowTolPct / 100), TypicalImpedanceFlowSCCM * (1 + ImpedanceFlowTolPct / 100), "0.00")
            trMainFlow.ToolTipText = "Simple fix: impedance indium joint."
            lblFlow.Text = "Impedance Flow Rate:"
        End If
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        With New AboutBox
            .AppDetailsButton = True
            .ShowDialog(Me)
        End With
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub ImpedanceFlowTestToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImpedanceFlowTestToolStripMenuItem.Click
        ImpedanceFlowForm.ShowDialog(Me)
    End Sub

    Private Sub SavePdfToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SavePdfToolStripMenuItem.Click
        SaveMainFormAsPdf()
    End Sub

    'convert compressor status int enums into strings for display
    Private Function CompressorStatusString(ByVal status As TCompressorStatus) As String
        Select Case status
            Case TCompressorStatus.NoComm
                Return "Comm Err"
            Case TCompressorStatus.OffNoError
                Return "Off"
            Case TCompressorStatus.OnNoError
                Return "On"
            Case TCompressorStatus.OffError
                Return "Off, Error"
            Case TCompressorStatus.OnError
                Return "On, Error"
            Case Else
                ' Covers any status value outside the five listed.
                Return "Unknown"
        End Select
    End Function

    Private Sub grpCompressor_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles grpCompressor.Enter

    End Sub

    Private Sub Label3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label3.Click

    End Sub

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
End Class
