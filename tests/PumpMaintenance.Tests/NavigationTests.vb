''' <summary>
''' Where Back leads, Abort once the services are stopped, and the error screens.
''' </summary>
Public Class NavigationTests

    <Fact>
    Public Sub BackGoesWhereTheCodeSendsItAndAbortAsksOnceServicesAreStopped()
        Dim p As New PumpRun()
        ' rb2 is chosen on the first screen, yet the choice screen shown next still has rb1
        ' checked when the test comes back to it.
        p.Choose("rb2")
        p.Press("btnNext", "Choose whether or not")
        ' Not controlling MultiVu makes the choice screen lead to the items list once the
        ' connection check ends, which is why the wait allows 15 s.
        p.Choose("rb2")
        p.Press("btnNext", "You will need the following items", 15)
        ' Back skips StartWarming; Control is checked again each time the choice is shown.
        p.Press("btnBack", "Choose whether or not")
        Assert.True(p.Checked("rb1"))
        p.Press("btnNext", "You will need the following items", 15)
        p.Press("btnNext", "If you are installing a new pump")
        ' Back from the new-pump screen also goes to the choice screen, skipping the items list it
        ' came from.
        p.Press("btnBack", "Choose whether or not")
        p.Press("btnNext", "You will need the following items", 15)
        p.Press("btnNext", "If you are installing a new pump")
        p.Press("btnNext", "Remove the lower front and left panels")
        p.Press("btnNext", "Remove the four nuts")
        p.Press("btnNext", "Next the wizard will stop")
        ' Before the services are stopped, Back from the stop warning goes one screen back.
        p.Press("btnBack", "Remove the four nuts")
        p.Press("btnNext", "Next the wizard will stop")
        p.Press("btnNext", "Disconnect the VCO fitting")
        ' Back is disabled on the screen after the stop warning, because the services have been
        ' stopped by then.
        Assert.False(p.Enabled("btnBack"))

        ' Abort now asks first, and Cancel leaves the run going so that Next still works.
        p.Click("btnAbort")
        p.R.ClickDialogButton("Abort?", "Cancel")
        p.Press("btnNext", "Disconnect the pumping line")
        p.Click("btnAbort")
        p.R.ClickDialogButton("Abort?", "OK")
        p.R.WaitClosed()
        ' OK still ends with the same two writes as every other abort here, searched from the
        ' start of the log.
        p.AssertLogged(0, "write 5 6053 4 0.7", "write 5 6040 1 0")
    End Sub

    <Fact>
    Public Sub MultiVuNotRunningShowsTheConnectionAdvice()
        Dim p As New PumpRun()
        ' This is set after the constructor, which clears it, so only this run finds MultiVu down.
        Environment.SetEnvironmentVariable("MULTIVU_DOWN", "1")
        p.Press("btnNext", "Choose whether or not")
        p.Press("btnNext", "An error was encountered.", 15)
        Assert.Contains("Failed to connect to MultiVu. Solve this problem", p.Read("tbMain"))
        ' Next is the only way out of the error screen, and even that path leaves the two
        ' safe-state writes.
        Assert.False(p.Enabled("btnAbort"))
        p.Click("btnNext")
        p.R.WaitClosed()
        p.AssertLogged(0, "write 5 6053 4 0.7", "write 5 6040 1 0")
    End Sub

    <Fact>
    Public Sub CanFailureWhileHoldingTheTankShowsTheCanError()
        Dim p As New PumpRun()
        p.Press("btnNext", "Choose whether or not")
        p.Press("btnNext", "You will need the following items", 15)
        p.Press("btnNext", "If you are installing a new pump")
        p.Press("btnNext", "Remove the lower front and left panels")
        p.Press("btnNext", "Remove the four nuts")
        p.Press("btnNext", "Next the wizard will stop")
        p.Press("btnNext", "Disconnect the VCO fitting")
        ' The appended line takes effect on the device's next call; the tank holding that runs on
        ' this screen makes that call without any click.
        p.SetDevice("absent 5")
        p.WaitText("An error was encountered.")
        Assert.Contains("CAN Error: CAN node 5 does not answer.", p.Read("tbMain"))
        p.Click("btnNext")
        p.R.WaitClosed()
    End Sub

End Class
