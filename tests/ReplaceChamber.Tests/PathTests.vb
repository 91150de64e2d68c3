''' <summary>
''' The wizard's paths: the controlled replacement, the rehearsal without control, the connection
''' check without control, Back, and Abort.
''' </summary>
Public Class PathTests
    Inherits WizardTest

    <Fact>
    Public Sub ControlPathReplacesTheChamber()
        Start()
        Assert.Equal("Replace Sample Chamber", Shown("rb1"))
        NextTo("Choose whether")
        Assert.Equal("Replace DynaCool Sample Chamber", r.Read(Function() r.Form.Text))
        ' With control chosen, this Next sets MultiVu to 320 K and zero field before the O-ring
        ' screen, which the next two asserts read.
        NextTo("Examine the new sample chamber O-ring", 20)
        Assert.Equal(320.0, MultiVuApplication.Temperature)
        Assert.Equal(0.0, MultiVuApplication.Field)
        NextTo("You will need the following items")
        NextTo("Remove the large castle top")
        NextTo("Place a piece of foam")
        NextTo("Next the wizard will stop the temperature")
        ' By this screen all three services have been stopped, which the loop below checks.
        NextTo("Remove the two D-shell cables", 20)
        For Each name As String In {"DynacoolTempCtrl", "DynacoolMagnetCtrl", "DynacoolCryostatCtrl"}
            Assert.Equal(ServiceControllerStatus.Stopped, ServiceStatus(name))
        Next
        ' The tank (800 Torr, no flow yet) is held by the heater with the fill valve closed.
        r.WaitFor(Function() Log().Contains("write 5 6053 4 2") And Log().Contains("write 5 6200 4 0"), "the tank held")

        NextTo("Press 'Test Chamber' to run the test.")
        ' MultiVu is Chasing once the services are back, until the test makes it Near.
        MultiVuApplication.TemperatureStatus = QDInstrumentBase.TemperatureStatus.Chasing
        ' mark is taken after Chasing is set, so Log(mark) holds only what the Test Chamber button
        ' writes.
        Dim mark As Integer = Log().Count
        Press("btnUtility")
        WaitText("New sample chamber thermometers are reading as expected.", 40)
        Dim text As String = Shown("tbMain")
        Assert.Contains("Block thermometer:" & vbNewLine & "296.0 K is in the expected range 290 - 310 K.", text)
        Assert.Contains("Neck thermometer:" & vbNewLine & "298.0 K is in the expected range 290 - 310 K.", text)
        Assert.Contains("Upper neck thermometer:" & vbNewLine & "297.0 K is in the expected range 290 - 310 K.", text)
        ' Node 3 is woken first, then each of the three channels 6102, 6101 and 6103 gets the same
        ' three writes in the same order.
        AssertInOrder(Log(mark), "write 3 5FFF 1 1234", "operational 3",
                      "write 3 6102 3 10000", "write 3 6102 1 0", "write 3 6102 2 4",
                      "write 3 6101 3 10000", "write 3 6101 1 0", "write 3 6101 2 4",
                      "write 3 6103 3 10000", "write 3 6103 1 0", "write 3 6103 2 4")

        ' mark is taken again here, so the following check covers only the tank filling and
        ' venting done on the way to the baffle screen.
        NextTo("Disconnect the TCM cable from the new chamber")
        mark = Log().Count
        NextTo("Remove the baffle set from the chamber.", 30)
        ' Tank pressurised with the fill valve open, then the chamber vented and sealed again.
        AssertInOrder(Log(mark), "operational 5", "write 5 6040 1 0", "write 5 6020 5 5000",
                      "write 5 6053 4 2", "write 5 6200 4 1", "write 5 6053 4 1", "write 5 6200 4 0",
                      "write 5 6010 1 4", "write 5 6010 1 0")
        mark = Log().Count
        NextTo("loosen the seven 6-32 screws")
        NextTo("Verify that the two O-rings")
        NextTo("Verify that there are no O-rings")
        ' Flow 5000 is above 1500 and the tank at 1010 Torr: the heater is off, the fill valve shut.
        Dim held As List(Of String) = Log(mark)
        Assert.Contains("write 5 6053 4 0", held)
        Assert.Contains("write 5 6200 4 0", held)
        Assert.DoesNotContain("write 5 6200 4 1", held)
        Assert.DoesNotContain("write 5 6053 4 1", held)

        mark = Log().Count
        ' The evacuation sequence runs before this screen and needs up to 90 s.
        NextTo("When you are finished tightening the screws", 90)
        AssertInOrder(Log(mark), "write 5 6200 5 1", "write 5 6400 1 1", "write 5 6020 5 5000",
                      "write 5 6040 1 4", "write 5 6020 5 200", "write 5 6070 6 0", "write 5 6074 4 0.04")
        NextTo("Remove the plastic cover from the KF flange")
        ' Once evacuation has begun, Back stays disabled on every later screen.
        Assert.False(IsEnabled("btnBack"))
        NextTo("Reconnect the two cables")
        Assert.False(IsEnabled("btnBack"))
        mark = Log().Count
        ' The single CAN write between this Next and the Chasing status is the 5FFF wake-up of
        ' node 3; the services are restarted in between.
        Press("btnNext")
        WaitText("Temperature status: Chasing", 60, "tbUpdate")
        Assert.Equal("write 3 5FFF 1 1234", Log(mark).Single())
        For Each name As String In {"DynacoolTempCtrl", "DynacoolMagnetCtrl", "DynacoolCryostatCtrl"}
            Assert.Equal(ServiceControllerStatus.Running, ServiceStatus(name))
        Next
        ' The wizard waits for Near before its final check, so setting it here lets the check
        ' finish.
        MultiVuApplication.TemperatureStatus = QDInstrumentBase.TemperatureStatus.Near
        WaitText("Sample chamber replacement complete.")
        text = Shown("tbMain")
        ' The final check uses wider ranges than the bench test: 210 - 310 K for two thermometers
        ' and 250 - 310 K for the third.
        Assert.Contains("296.0 K is in the expected range 210 - 310 K.", text)
        Assert.Contains("298.0 K is in the expected range 210 - 310 K.", text)
        Assert.Contains("297.0 K is in the expected range 250 - 310 K.", text)
        Press("btnNext")
        r.WaitClosed()
    End Sub

    <Fact>
    Public Sub SimulationWithoutControlRehearsesTheScreens()
        ' Neither CAN, MultiVu nor the services may be used.
        File.WriteAllText(Device, "absent 3" & vbLf & "absent 5" & vbLf & "absent 13" & vbLf)
        Environment.SetEnvironmentVariable("MULTIVU_DOWN", "1")
        Environment.SetEnvironmentVariable("SERVICES_DENIED", "1")
        Start()
        Assert.Equal("Simulate Replacing Sample Chamber", Shown("rb2"))
        Choose("rb2")
        NextTo("Choose whether")
        Assert.Equal("Simulate Replacing DynaCool Sample Chamber", r.Read(Function() r.Form.Text))
        ' Control is preselected although the second button was the one chosen on the first screen.
        Assert.True(r.Read(Function() CType(Ctl("rb1"), RadioButton).Checked))
        ' Choosing rb2 again is what selects the path without control.
        Choose("rb2")
        NextTo("Examine the new sample chamber O-ring", 20)
        NextTo("You will need the following items")
        NextTo("Remove the large castle top")
        NextTo("Place a piece of foam")
        NextTo("Next the wizard will stop the temperature")
        NextTo("Remove the two D-shell cables", 20)
        NextTo("Press 'Test Chamber' to run the test.")
        Press("btnUtility")
        WaitText("New sample chamber thermometers are reading as expected.", 20)
        ' The simulated bench test reports 295 K, in range.
        Assert.Contains("295.0 K is in the expected range 290 - 310 K.", Shown("tbMain"))
        NextTo("Disconnect the TCM cable from the new chamber")
        NextTo("Remove the baffle set from the chamber.", 30)
        NextTo("loosen the seven 6-32 screws")
        NextTo("Verify that the two O-rings")
        NextTo("Verify that there are no O-rings")
        NextTo("When you are finished tightening the screws", 20)
        NextTo("Remove the plastic cover from the KF flange")
        NextTo("Reconnect the two cables")
        NextTo("Chamber thermometer test results", 30)
        Dim text As String = Shown("tbMain")
        ' The simulated final results use a 2 - 310 K range for all three thermometers.
        Assert.Contains("225.0 K is in the expected range 2 - 310 K.", text)
        Assert.Contains("265.0 K is in the expected range 2 - 310 K.", text)
        Assert.Contains("295.0 K is in the expected range 2 - 310 K.", text)
        Assert.Contains("Sample chamber replacement complete.", text)
        Press("btnNext")
        r.WaitClosed()
    End Sub

    <Fact>
    Public Sub WithoutControlOnlyTheConnectionIsChecked()
        ' A chamber still chasing and a cold neck would hold the warm-up waits.
        MultiVuApplication.TemperatureStatus = QDInstrumentBase.TemperatureStatus.Chasing
        ' This cold neck reading and the Chasing status would each hold a warm-up wait, so
        ' reaching the stop warning shows both waits were skipped.
        File.AppendAllText(Device, "3 6121 2 200" & vbLf)
        Start()
        NextTo("Choose whether")
        Choose("rb2")
        NextTo("Verifying connection to MultiVu.")
        WaitText("Examine the new sample chamber O-ring", 20)
        ' Without control, MultiVu keeps the values it started with instead of 320 K and zero
        ' field.
        Assert.Equal(300.0, MultiVuApplication.Temperature)
        Assert.Equal(10000.0, MultiVuApplication.Field)
        NextTo("You will need the following items")
        NextTo("Remove the large castle top")
        NextTo("Place a piece of foam")
        NextTo("Next the wizard will stop the temperature")
        Press("btnAbort")
        r.WaitClosed()
    End Sub

    <Fact>
    Public Sub BackReturnsWhereTheCodeSendsIt()
        ' With Settles off, the warm-up wait keeps showing Chasing and Charging until the test
        ' sets the statuses itself.
        MultiVuApplication.Settles = False
        File.AppendAllText(Device, "3 6121 2 300" & vbLf)
        Start()
        NextTo("Choose whether")
        NextTo("Examine the new sample chamber O-ring", 20)
        ' Back from the O-ring screen returns to the choice screen.
        BackTo("Choose whether")
        NextToModuleBay()
        NextTo("Warming up sample chamber and discharging magnet.")
        WaitText("Temperature status: Chasing" & vbNewLine & "Field status: Charging", 10, "tbUpdate")
        ' Back from the warm-up wait goes to the foam screen, not to another wait screen.
        BackTo("Place a piece of foam")
        MultiVuApplication.TemperatureStatus = QDInstrumentBase.TemperatureStatus.Stable
        MultiVuApplication.FieldStatus = QDInstrumentBase.FieldStatus.StableDriven
        NextTo("Waiting for the neck and upper neck to warm up.")
        ' The neck reads 300 K against a 315 K target, so this wait holds until Back is pressed.
        WaitText("Neck: 300.00 K. Target: 315.00 K." & vbNewLine & "Upper Neck: 305.00 K. Target: 295.00 K.", 10, "tbUpdate")
        BackTo("Place a piece of foam")
        ' Copying DeviceSource over the device drops the 300 K neck line, so the neck wait passes
        ' on the next Next.
        File.Copy(DeviceSource, Device, True)
        NextTo("Next the wizard will stop the temperature")
        ' Back from the stop warning also lands on the foam screen, and Abort there ends the run
        ' without asking.
        BackTo("Place a piece of foam")
        Press("btnAbort")
        r.WaitClosed()
    End Sub

    <Fact>
    Public Sub AbortEndsAtOnceBeforeTheServicesStopAndAsksAfterwards()
        Start()
        ' On the first screen, Abort closes the form at once and leaves the safe state from the
        ' start of the log.
        Press("btnAbort")
        r.WaitClosed()
        AssertSafeState(0)

        Start()
        NextTo("Choose whether")
        NextToModuleBay()
        NextTo("Next the wizard will stop the temperature")
        NextTo("Remove the two D-shell cables", 20)
        Press("btnAbort")
        ' After the services are stopped, Abort asks first; Cancel lets the wizard continue to the
        ' test screen.
        r.ClickDialogButton("Abort?", "Cancel")
        NextTo("Press 'Test Chamber' to run the test.")
        Dim mark As Integer = Log().Count
        Press("btnAbort")
        r.ClickDialogButton("Abort?", "OK")
        r.WaitClosed()
        ' The safe state is checked only from mark, the point where this abort began.
        AssertSafeState(mark)
    End Sub

End Class
