''' <summary>
''' The wizard's three ways through: controlling MultiVu on the real system, not controlling it,
''' and simulated.
''' </summary>
Public Class PathTests

    <Fact>
    Public Sub ControlWarmsStopsServicesHoldsTheTankExhaustsAndRestarts()
        Dim p As New PumpRun()
        Assert.Equal("Pump Maintenance", p.Read("rb1"))
        Assert.True(p.Checked("rb1"))
        p.Press("btnNext", "Choose whether or not")
        Assert.Equal("DynaCool Pump Maintenance", p.R.Read(Function() p.R.Form.Text))
        Assert.Equal("Control", p.Read("rb1"))
        Assert.True(p.Checked("rb1"))
        ' With control, the choice screen's Next sets MultiVu to 320 K and zero field before the
        ' items list appears, replacing the constructor's 10 K and 10000.
        p.Press("btnNext", "You will need the following items", 15)
        Assert.Equal(320.0, MultiVuApplication.Temperature)
        Assert.Equal(0.0, MultiVuApplication.Field)

        ' The chamber is still warming: the wait shows MultiVu's statuses until both are stable.
        MultiVuApplication.TemperatureStatus = 6
        ' These statuses are set before the warm-up screen appears, so its wait cannot end;
        ' tbUpdate shows them by name.
        MultiVuApplication.FieldStatus = 7
        p.Press("btnNext", "If you are installing a new pump")
        p.Press("btnNext", "Remove the lower front and left panels")
        p.Press("btnNext", "Remove the four nuts")
        p.Press("btnNext", "Warming up sample chamber and discharging magnet.")
        p.R.WaitFor(Function() p.C("tbUpdate").Text = "Temperature status: Chasing" & vbCrLf & "Field status: Discharging", "the statuses")
        ' Next stays disabled for as long as the warm-up wait runs.
        Assert.False(p.Enabled("btnNext"))
        ' Restoring the constructor's statuses lets the wait end without a click and move on to
        ' the stop warning; the services are still up at that point.
        MultiVuApplication.TemperatureStatus = 1
        MultiVuApplication.FieldStatus = 4
        p.WaitText("Next the wizard will stop")
        Assert.True(PumpRun.Running("DynacoolCryostatCtrl"))

        ' This Next stops all three services, so the Or of the three Running checks must be False.
        p.Press("btnNext", "Disconnect the VCO fitting")
        Assert.False(PumpRun.Running("DynacoolTempCtrl") Or PumpRun.Running("DynacoolMagnetCtrl") Or PumpRun.Running("DynacoolCryostatCtrl"))
        Assert.False(p.Enabled("btnBack"))
        ' Fill valve open until the device reaches 950 Torr, then 1 W and the valve closed.
        p.AssertLogged(0, "write 5 6015 2 -1", "operational 5", "write 5 6040 1 0", "write 5 6020 5 5000",
                       "write 5 6053 4 2", "write 5 6200 4 1", "write 5 6053 4 1", "write 5 6200 4 0")

        ' Holding: 2 W below 950 Torr, 1 W above 1000, the fill valve shut again if opened.
        p.SetDevice("5 6300 3 940")
        ' Node5 reads the heater value straight from the device, so WaitFor polls until the
        ' holding loop has reacted to the new tank pressure.
        p.R.WaitFor(Function() PumpRun.Node5(&H6053, 4) = 2, "2 W")
        p.SetDevice("5 6300 3 1010")
        p.R.WaitFor(Function() PumpRun.Node5(&H6053, 4) = 1, "1 W")
        ' This opens the fill valve from outside the wizard; the holding loop must notice it and
        ' write the valve shut.
        QdCan.Instance.WriteSDO(5, &H6200, 4, 1, TCanType.U8)
        p.R.WaitFor(Function() CInt(QdCan.Instance.ReadSDO(5, &H6200, 4, TCanType.U8)) = 0, "the fill valve closed")

        ' These seven manual screens each take a plain Next, with the tank holding still running
        ' behind them.
        For Each screen As String In {"Disconnect the pumping line", "Disconnect the power cord", "If you are replacing the tip seals",
                                      "Perform pump maintenance", "Verify that the O-ring", "Connect the power cord", "Connect the pumping line"}
            p.Press("btnNext", screen)
        Next
        ' mark is the log length before evacuation, so the later AssertLogged skips the holding
        ' writes made so far.
        Dim mark As Integer = p.Logged().Length
        p.Press("btnNext", "Evacuating the pumping line")
        ' started times the evacuation, because the tank message must not appear for more than 110
        ' s; the 180 s timeout leaves room for that.
        Dim started As Date = Now
        ' This tank stays above 1000 Torr after the loop circulates, until the test lowers it.
        p.SetDevice("when 5 6040 1 = 4 then 5 6300 3 = 1020")
        p.WaitText("Waiting for the tank pressure to go below 1000 Torr.", 180)
        Assert.True((Now - started).TotalSeconds > 110)
        p.AssertLogged(mark, "write 5 6200 4 0", "write 5 6053 4 0", "write 5 6200 5 1", "write 5 6200 3 0", "write 5 6400 1 1",
                       "write 5 6020 5 5000", "write 5 6040 1 4", "write 5 6020 5 200", "write 5 6070 6 0", "write 5 6074 4 0.04")
        ' While the wizard waits for the tank pressure, neither Next nor Back can be pressed.
        Assert.False(p.Enabled("btnNext") Or p.Enabled("btnBack"))
        ' 1000 Torr already ends the wait, which then reaches the last screen within 20 s.
        p.SetDevice("5 6300 3 1000")

        p.WaitText("Reinstall the four nuts", 20)
        Assert.Contains("The pump maintenance operation is now complete.", p.Read("tbMain"))
        ' On the last screen all three services are running again, so And is used here instead of
        ' Or.
        Assert.True(PumpRun.Running("DynacoolTempCtrl") And PumpRun.Running("DynacoolMagnetCtrl") And PumpRun.Running("DynacoolCryostatCtrl"))
        Assert.False(p.Enabled("btnBack"))
        ' The final Next closes the form without adding any line to the CAN log, which the equal
        ' lengths show.
        mark = p.Logged().Length
        p.Click("btnNext")
        p.R.WaitClosed()
        Assert.Equal(mark, p.Logged().Length)
    End Sub

    <Fact>
    Public Sub DoNotControlOnlyChecksMultiVuAndSkipsTheWarmUp()
        Dim p As New PumpRun()
        p.Press("btnNext", "Choose whether or not")
        p.Choose("rb2")
        ' Still cold: a warm-up wait would not end.
        MultiVuApplication.TemperatureStatus = 6
        p.Press("btnNext", "Verifying connection to MultiVu.")
        p.WaitText("You will need the following items", 15)
        ' These are the constructor's values: without control, the wizard only checks the
        ' connection and sets neither value.
        Assert.Equal(10.0, MultiVuApplication.Temperature)
        Assert.Equal(10000.0, MultiVuApplication.Field)
        p.Press("btnNext", "If you are installing a new pump")
        p.Press("btnNext", "Remove the lower front and left panels")
        p.Press("btnNext", "Remove the four nuts")
        ' Before the stop warning, Back simply steps back one screen.
        p.Press("btnBack", "Remove the lower front and left panels")
        p.Press("btnNext", "Remove the four nuts")
        p.Press("btnNext", "Next the wizard will stop")

        ' Abort before the services are stopped ends at once, in the safe state.
        p.Click("btnAbort")
        ' Abort closes within 10 s without the Abort? dialog, because the services are not yet
        ' stopped.
        p.R.WaitClosed(10)
        p.AssertLogged(0, "write 5 6053 4 0.7", "write 5 6040 1 0")
        ' The services were never touched, so DynacoolTempCtrl still runs.
        Assert.True(PumpRun.Running("DynacoolTempCtrl"))
    End Sub

    <Fact>
    Public Sub SimulatedShowsEveryScreenWithoutMultiVuCanOrServices()
        ' Nothing answers: any MultiVu, CAN or service action would stop the run.
        Dim p As New PumpRun("absent 3" & vbLf & "absent 5" & vbLf & "absent 13" & vbLf)
        ' Both variables are set after the constructor, which clears them, so they apply to this
        ' run only.
        Environment.SetEnvironmentVariable("MULTIVU_DOWN", "1")
        Environment.SetEnvironmentVariable("SERVICES_DENIED", "1")
        Assert.Equal("Simulate Pump Maintenance", p.Read("rb2"))
        p.Choose("rb2")
        p.Press("btnNext", "Choose whether or not")
        Assert.Equal("Simulate DynaCool Pump Maintenance", p.R.Read(Function() p.R.Form.Text))
        ' In simulation, the choice screen's Next shows the 320 K step instead of any MultiVu
        ' call, and that step passes on its own.
        p.Press("btnNext", "Setting the chamber to 320 K")

        ' Each screen and whether it shows its picture; the others pass on their own.
        Dim screens() As Object = {"You will need the following items", True, "If you are installing a new pump", True,
                                   "Remove the lower front and left panels", True, "Remove the four nuts", True,
                                   "Next the wizard will stop", False, "Disconnect the VCO fitting", True,
                                   "Disconnect the pumping line", True, "Disconnect the power cord", False,
                                   "If you are replacing the tip seals", False, "Perform pump maintenance", False,
                                   "Verify that the O-ring", True, "Connect the power cord", True,
                                   "Connect the pumping line", True, "Reinstall the four nuts", False}
        ' The array holds pairs of screen text and picture flag, hence Step 2; the first screen
        ' needs no click because the 320 K step advances by itself.
        For i As Integer = 0 To screens.Length - 1 Step 2
            If i > 0 Then p.Click("btnNext")
            p.WaitText(CStr(screens(i)))
            ' A screen counts as pictured when pbMain is visible with an image 225 pixels wide;
            ' AndAlso keeps Image from being read while the box is hidden.
            Assert.Equal(CBool(screens(i + 1)), p.R.Read(Function() p.C("pbMain").Visible AndAlso CType(p.C("pbMain"), PictureBox).Image.Width = 225))
        Next
        p.Click("btnNext")
        p.R.WaitClosed()
        ' An empty log shows that the simulated run sent nothing on CAN.
        Assert.Empty(p.Logged())
    End Sub

End Class
