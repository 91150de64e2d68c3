''' <summary>
''' CryopumpRegen's wizard driven through its screens: the choice of mode and type, the quick, full
''' and simulated regenerations, Abort and the close box, and the error paths. The CAN nodes are the
''' stand-in's, steered by a device file and read back from its log; MultiVu and the services are
''' the stand-ins' too, set back to a sealed chamber and running services before each test.
''' </summary>
Public Class RegenTests
    Implements IDisposable

    Private ReadOnly logFile As String = Path.GetTempFileName()
    Private ReadOnly deviceFile As String = Path.GetTempFileName()
    Private ReadOnly serviceNames() As String = {"DynacoolTempCtrl", "DynacoolMagnetCtrl", "DynacoolCryostatCtrl"}
    Private r As FormRunner
    Private f As MainForm
    ''' <summary>
    ''' Every main text the wizard showed while a test waited, in order.
    ''' </summary>
    Private ReadOnly seen As New List(Of String)

    Public Sub New()
        Environment.SetEnvironmentVariable("QDCAN_DEVICE", Nothing)
        Environment.SetEnvironmentVariable("SERVICES_DENIED", Nothing)
        Environment.SetEnvironmentVariable("QDCAN_LOG", logFile)
        QdCan.Instance(True)
        File.WriteAllText(logFile, "")
        MultiVuApplication.ChamberStatus = QDInstrumentBase.ChamberStatus.Sealed
        MultiVuApplication.Field = 10000.0
        For Each name As String In serviceNames
            Dim s As New ServiceProcess.ServiceController(name)
            s.Start()
        Next
    End Sub

    ''' <summary>
    ''' A wizard a failed test left running is ended through its close box (and the Abort box).
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If r IsNot Nothing AndAlso Not r.Closed.WaitOne(0) Then
            r.Act(Sub() f.Close())
            Try
                r.ClickDialogButton("Abort?", "OK", 5)
                r.WaitClosed()
            Catch ex As Exception
            End Try
        End If
        Environment.SetEnvironmentVariable("QDCAN_DEVICE", Nothing)
        Environment.SetEnvironmentVariable("QDCAN_LOG", Nothing)
        Environment.SetEnvironmentVariable("SERVICES_DENIED", Nothing)
        Environment.SetEnvironmentVariable("MULTIVU_DOWN", Nothing)
        File.Delete(logFile)
        File.Delete(deviceFile)
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Makes the device file of lines the CAN nodes for this test.
    ''' </summary>
    Private Sub UseDevice(ByVal ParamArray lines() As String)
        File.WriteAllLines(deviceFile, lines)
        Environment.SetEnvironmentVariable("QDCAN_DEVICE", deviceFile)
    End Sub

    ''' <summary>
    ''' The writes and NMT commands the wizard sent since the test began.
    ''' </summary>
    Private Function CanLog() As String()
        Return File.ReadAllLines(logFile)
    End Function

    Private Function ServiceStates() As ServiceProcess.ServiceControllerStatus()
        Return serviceNames.Select(Function(n) New ServiceProcess.ServiceController(n).Status).ToArray()
    End Function

    ''' <summary>
    ''' Waits until cond holds, noting each main text shown meanwhile.
    ''' </summary>
    Private Sub WaitNoting(ByVal cond As Func(Of Boolean), ByVal what As String, ByVal timeoutSec As Double)
        r.WaitFor(Function()
                      Dim t As String = f.tbMain.Text
                      If seen.Count = 0 OrElse seen(seen.Count - 1) <> t Then seen.Add(t)
                      Return cond()
                  End Function, what, timeoutSec)
    End Sub

    Private Sub WaitMain(ByVal part As String, Optional ByVal timeoutSec As Double = 30)
        WaitNoting(Function() f.tbMain.Text.Contains(part), "'" & part & "'", timeoutSec)
    End Sub

    ''' <summary>
    ''' Waits until the update line starts with part and returns it.
    ''' </summary>
    Private Function WaitUpdate(ByVal part As String, Optional ByVal timeoutSec As Double = 30) As String
        WaitNoting(Function() f.tbUpdate.Text.StartsWith(part), "'" & part & "'", timeoutSec)
        Return r.Read(Function() f.tbUpdate.Text)
    End Function

    Private Sub Click(ByVal b As Button)
        r.Act(Sub() b.PerformClick())
    End Sub

    ''' <summary>
    ''' Starts the wizard and takes it through Init and ChooseType (the second option where asked)
    ''' to the screen that asks to remove the hardware.
    ''' </summary>
    Private Sub StartToRemoveHardware(ByVal simulate As Boolean, ByVal full As Boolean)
        r = New FormRunner(Function() New MainForm)
        f = CType(r.Form, MainForm)
        WaitMain("This wizard will guide you")
        If simulate Then r.Act(Sub() f.rb2.PerformClick())
        Click(f.btnNext)
        WaitMain("Choose which type of regeneration")
        If full Then r.Act(Sub() f.rb2.PerformClick())
        Click(f.btnNext)
        WaitMain("Remove any samples")
    End Sub

    ''' <summary>
    ''' As StartToRemoveHardware, then on past the sealing of the chamber into the automatic steps.
    ''' </summary>
    Private Sub StartPastSealing(ByVal simulate As Boolean, ByVal full As Boolean)
        StartToRemoveHardware(simulate, full)
        Click(f.btnNext)
        WaitMain("Seal the chamber")
        Assert.True(r.Read(Function() f.pbMain.Visible))
        Click(f.btnNext)
    End Sub

    ''' <summary>
    ''' Aborts from a step that asks first, and confirms.
    ''' </summary>
    Private Sub AbortAndConfirm()
        Click(f.btnAbort)
        r.ClickDialogButton("Abort?", "OK")
        r.WaitClosed()
    End Sub

#End Region

    <Fact>
    Public Sub InitChoosesModeAndTitleAndEachChoiceStartsWithTheFirstOptionChecked()
        r = New FormRunner(Function() New MainForm)
        f = CType(r.Form, MainForm)
        WaitMain("This wizard will guide you")
        Assert.Equal({"Regenerate Cryopump", "Simulate Regeneration of Cryopump"}, r.Read(Function() {f.rb1.Text, f.rb2.Text}))
        Assert.True(r.Read(Function() f.rb1.Checked))
        Assert.False(r.Read(Function() f.btnBack.Enabled))

        ' The simulation: the type screen offers Quick checked, though the second button was left checked
        r.Act(Sub() f.rb2.PerformClick())
        Click(f.btnNext)
        WaitMain("Choose which type of regeneration")
        Assert.Equal("Simulate Regenerate DynaCool Cryopump", r.Read(Function() f.Text))
        Assert.Equal({"Quick Regeneration", "True"}, r.Read(Function() {f.rb1.Text, f.rb1.Checked.ToString()}))

        ' Full, then Back: Init checks the real regeneration again, and Next without a click takes it
        r.Act(Sub() f.rb2.PerformClick())
        Click(f.btnBack)
        WaitMain("This wizard will guide you")
        Assert.True(r.Read(Function() f.rb1.Checked))
        Click(f.btnNext)
        WaitMain("Choose which type of regeneration")
        Assert.Equal("Regenerate DynaCool Cryopump", r.Read(Function() f.Text))

        ' Before the pump-down test the close box ends the wizard at once
        r.Act(Sub() f.Close())
        r.WaitClosed()
    End Sub

    <Fact>
    Public Sub QuickRegenerationZeroesFieldPumpsDownPurgesAndHeatsFor180Seconds()
        Environment.SetEnvironmentVariable("QDCAN_DEVICE", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "devices", "CryopumpRegen.txt"))
        StartPastSealing(simulate:=False, full:=False)

        Assert.Matches("^Time remaining: (03:00|02:5\d)$", WaitUpdate("Time remaining:", 40))
        Assert.Contains("Now performing quick regeneration.", r.Read(Function() f.tbMain.Text))
        Assert.Equal(0.0, MultiVuApplication.Field)
        Assert.Contains(seen, Function(t) t.StartsWith("Verifying that the chamber is"))
        Assert.Contains(seen, Function(t) t.StartsWith("Purging the sample chamber."))
        Assert.Equal(QDInstrumentBase.ChamberStatus.PurgedAndSealed, CType(MultiVuApplication.ChamberStatus, QDInstrumentBase.ChamberStatus))
        ' Pump-down test, then chamber pump, HiVac valve and heater; no service is touched
        Assert.Equal({"write 5 6010 1 3", "write 5 6010 1 3", "write 5 6500 1 1", "write 5 6093 3 47.9"}, CanLog())
        Assert.All(ServiceStates(), Sub(s) Assert.Equal(ServiceProcess.ServiceControllerStatus.Running, s))

        ' The countdown has begun: end it by Abort, which leaves heater and chamber pump off
        AbortAndConfirm()
        Assert.Equal({"write 5 6093 3 0", "write 5 6010 1 0"}, CanLog().Skip(4))
    End Sub

    <Fact>
    Public Sub FullRegenerationStopsServicesSetsHeartbeatAndHeatsFor7200Seconds()
        ' No device file: the chamber reads 0 Torr, and MultiVu has it purged already, so both
        ' the pump-down test and the purge are skipped
        MultiVuApplication.ChamberStatus = QDInstrumentBase.ChamberStatus.PurgedAndSealed
        StartPastSealing(simulate:=False, full:=True)

        Assert.Matches("^Time remaining: (02:00:00|01:59:5\d)$", WaitUpdate("Time remaining:", 40))
        Assert.Contains("Now performing full regeneration.", r.Read(Function() f.tbMain.Text))
        Assert.Contains(seen, Function(t) t.StartsWith("Stopping temperature, magnet, and cryostat services."))
        Assert.DoesNotContain(seen, Function(t) t.StartsWith("Verifying that the chamber is") Or t.StartsWith("Purging"))
        Assert.All(ServiceStates(), Sub(s) Assert.Equal(ServiceProcess.ServiceControllerStatus.Stopped, s))
        Assert.Equal({"write 5 6015 2 -1", "operational 5", "write 5 6010 1 3", "write 5 6500 1 1", "write 5 6093 3 47.9"}, CanLog())

        AbortAndConfirm()
        Assert.Equal({"write 5 6093 3 0", "write 5 6010 1 0"}, CanLog().Skip(5))
    End Sub

    <Fact>
    Public Sub SimulatedFullRegenerationShowsTheStepsWithoutCanOrServicesAndExitsOnNext()
        UseDevice("13 6000 1 760")
        StartPastSealing(simulate:=True, full:=True)

        WaitMain("Stopping temperature, magnet, and cryostat services.", 20)
        Assert.All(ServiceStates(), Sub(s) Assert.Equal(ServiceProcess.ServiceControllerStatus.Running, s))
        Assert.Matches("^Time remaining: 00:00:(10|09)$", WaitUpdate("Time remaining:", 20))
        WaitMain("Starting temperature, magnet, and cryostat services.", 20)
        WaitMain("Cryopump regeneration complete.", 20)
        Assert.Contains("3 hours to cool back down", r.Read(Function() f.tbMain.Text))
        Assert.True(r.Read(Function() f.btnNext.Enabled))
        Click(f.btnNext)
        r.WaitClosed()

        Dim steps() As String = {"Setting the magnetic field", "Remove any samples", "Seal the chamber", "Verifying that the chamber",
                                 "Purging the sample chamber", "Stopping temperature", "Now performing full regeneration",
                                 "Sealing cryopump", "Starting temperature", "Cryopump regeneration complete"}
        Dim shown() As String = seen.SkipWhile(Function(t) Not t.StartsWith(steps(0))).ToArray()
        Assert.Equal(steps.Length, shown.Length)
        For i As Integer = 0 To steps.Length - 1
            Assert.StartsWith(steps(i), shown(i))
        Next
        Assert.Empty(CanLog())
        Assert.Equal(10000.0, MultiVuApplication.Field)
        Assert.Equal(QDInstrumentBase.ChamberStatus.Sealed, CType(MultiVuApplication.ChamberStatus, QDInstrumentBase.ChamberStatus))
        Assert.All(ServiceStates(), Sub(s) Assert.Equal(ServiceProcess.ServiceControllerStatus.Running, s))
    End Sub

    <Fact>
    Public Sub SimulatedQuickRegenerationRunsThroughWithMultiVuDown()
        ' The rehearsal opens no MultiVu connection, so an unreachable MultiVu does not stop it
        Environment.SetEnvironmentVariable("MULTIVU_DOWN", "1")
        StartPastSealing(simulate:=True, full:=False)
        WaitMain("Cryopump regeneration complete.", 40)
        Click(f.btnNext)
        r.WaitClosed()
    End Sub

    <Fact>
    Public Sub AbortBeforeThePumpDownTestEndsAtOnce()
        StartToRemoveHardware(simulate:=False, full:=False)
        Click(f.btnAbort)
        r.WaitClosed(10)
        Assert.Equal({"write 5 6093 3 0", "write 5 6010 1 0"}, CanLog())
    End Sub

    <Fact>
    Public Sub AbortDuringThePumpDownAsksCancelGoesOnOkMakesSafe()
        UseDevice("13 6000 1 760")
        StartPastSealing(simulate:=False, full:=False)
        Assert.Equal("Chamber pressure: 760.0 Torr. Target: 10.0 Torr", WaitUpdate("Chamber pressure:"))

        Click(f.btnAbort)
        r.ClickDialogButton("Abort?", "Cancel")
        r.WaitFor(Function() Not Application.OpenForms.Cast(Of Form).Any(Function(x) x.Text = "Abort?"), "the box to close")
        File.WriteAllLines(deviceFile, {"13 6000 1 20"})
        WaitUpdate("Chamber pressure: 20.0 Torr")
        Assert.False(r.Closed.WaitOne(0))

        r.Act(Sub() f.Close())
        r.ClickDialogButton("Abort?", "OK")
        r.WaitClosed()
        Assert.Equal({"write 5 6010 1 3", "write 5 6093 3 0", "write 5 6010 1 0"}, CanLog())
    End Sub

    <Fact>
    Public Sub ChamberNotPumpedDownWithin60SecondsShowsTheErrorAndStopsThePump()
        UseDevice("13 6000 1 760")
        StartPastSealing(simulate:=False, full:=False)
        WaitUpdate("Chamber pressure: 760.0 Torr")
        Assert.Equal({"60000", "True"}, r.Read(Function() {f.waitTimer.Interval.ToString(), f.waitTimer.Enabled.ToString()}))
        ' Let the 60 s run out now
        r.Act(Sub() f.waitTimer.Interval = 100)

        WaitMain("Failed to pump down chamber. Please check the chamber KF flange")
        Assert.StartsWith("An error was encountered.", r.Read(Function() f.tbMain.Text))
        r.WaitFor(Function() f.btnNext.Enabled, "Next")
        Assert.Equal({"write 5 6010 1 3", "write 5 6010 1 0", "write 5 6093 3 0", "write 5 6010 1 0"}, CanLog())
        Assert.False(r.Read(Function() f.btnAbort.Enabled))
        Click(f.btnNext)
        r.WaitClosed()
    End Sub

    <Fact>
    Public Sub AbsentCanNodeShowsCanErrorAndExitsOnNext()
        UseDevice("13 6000 1 760", "absent 13")
        StartPastSealing(simulate:=False, full:=False)
        WaitMain("CAN Error: CAN node 13 does not answer.")
        r.WaitFor(Function() f.btnNext.Enabled, "Next")
        Click(f.btnNext)
        r.WaitClosed()
        Assert.Equal({"write 5 6093 3 0", "write 5 6010 1 0"}, CanLog())
    End Sub

    <Fact>
    Public Sub ServicesNotToBeStoppedShowTheServiceControlInstructionsAndTheWizardWaits()
        Environment.SetEnvironmentVariable("SERVICES_DENIED", "1")
        StartPastSealing(simulate:=False, full:=True)
        WaitMain("This program does not have permission to stop and start services.")
        Assert.Contains("use that program to stop all services", r.Read(Function() f.tbMain.Text))
        Assert.Contains("ServiceControl.exe", r.Read(Function() f.tbMain.Text))

        ' The 10 s given to the services run out, and the wizard still waits for them
        r.WaitFor(Function() f.waitTimer.Enabled And f.waitTimer.Interval = 10000, "the wait for the services")
        r.Act(Sub() f.waitTimer.Interval = 100)
        r.WaitFor(Function() Not f.waitTimer.Enabled, "the end of the 10 s")
        Threading.Thread.Sleep(1500)
        Assert.Contains("ServiceControl.exe", r.Read(Function() f.tbMain.Text))
        Assert.All(ServiceStates(), Sub(s) Assert.Equal(ServiceProcess.ServiceControllerStatus.Running, s))

        AbortAndConfirm()
        Assert.Equal({"write 5 6093 3 0", "write 5 6010 1 0"}, CanLog())
    End Sub

End Class
