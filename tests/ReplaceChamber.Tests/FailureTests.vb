''' <summary>
''' The checks that fail and the errors that end the wizard. The checks that come after the long
''' waits are reached by starting the wizard at their own state, as the states before leave it.
''' </summary>
Public Class FailureTests
    Inherits WizardTest

    ''' <summary>
    ''' The wizard, started at a later state.
    ''' </summary>
    Private Class WizardFrom
        Inherits MainForm
        ''' <summary>
        ''' This holds the name of a StateIndexes member, kept until InitializeVariables parses it.
        ''' </summary>
        Private ReadOnly firstState As String

        Public Sub New(ByVal firstState As String)
            Me.firstState = firstState
        End Sub

        Protected Overrides Sub InitializeVariables()
            MyBase.InitializeVariables()
            ' The state is set after the base initialisation so that it is not overwritten;
            ' Enum.Parse throws for a name that is not a StateIndexes member.
            state = [Enum].Parse(GetType(StateIndexes), firstState)
        End Sub
    End Class

    <Fact>
    Public Sub BenchTestReportsAThermometerOutOfRange()
        ' The rule makes node 3's 6122 2 read 285 only after 5FFF 1 is written 1234, which the
        ' Test Chamber sequence writes first.
        File.AppendAllText(Device, "when 3 5FFF 1 = 1234 then 3 6122 2 = 285" & vbLf)
        Start(Function() New WizardFrom("VerifyChamberThermsAtRoomT"))
        WaitText("Press 'Test Chamber' to run the test.")
        Press("btnUtility")
        WaitText("One or more thermometers is not reading as expected.", 40)
        Dim text As String = Shown("tbMain")
        Assert.Contains("Block thermometer:" & vbNewLine & "285.0 K is NOT in the expected range 290 - 310 K.", text)
        Assert.Contains("Upper neck thermometer:" & vbNewLine & "297.0 K is in the expected range 290 - 310 K.", text)
        Assert.Contains("press 'Test Chamber' to test the chamber again.", text)
        ' After a failed test, both Test Chamber and Next stay enabled, so the test can be run
        ' again or skipped.
        Assert.True(IsEnabled("btnUtility") And IsEnabled("btnNext"))
        Press("btnAbort")
        r.WaitClosed()
    End Sub

    <Fact>
    Public Sub ChamberNotNearInTimeEndsOnTheErrorScreen()
        MultiVuApplication.TemperatureStatus = QDInstrumentBase.TemperatureStatus.Chasing
        Start(Function() New WizardFrom("WaitForNear"))
        WaitText("Temperature status: Chasing", 10, "tbUpdate")
        ' The 300 s limit, cut short.
        Dim timer As Timer = GetType(CryopumpRegen.WizardForm).GetProperty("waitTimer", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(r.Form)
        ' 300000 ms is the 300 s limit; cutting it to 200 ms through r.Act makes the timeout fire
        ' almost at once.
        Assert.Equal(300000, r.Read(Function() timer.Interval))
        r.Act(Sub() timer.Interval = 200)
        WaitText("Failed to achieve 'Near' temperature status.", 10)
        ' As on the other error screens, Abort is disabled and Next closes the form in the safe
        ' state.
        Assert.False(IsEnabled("btnAbort"))
        Press("btnNext")
        r.WaitClosed()
        AssertSafeState(0)
    End Sub

    <Fact>
    Public Sub FinalTemperaturesOutOfRangeWarnNotToChangeTheSetPoint()
        ' Without the TCM reset the thermometers still read the warm chamber.
        Start(Function() New WizardFrom("VerifyChamberTemperatures"))
        WaitText("DO NOT change the temperature set point")
        Dim text As String = Shown("tbMain")
        ' The first two readings exceed the 210 - 310 K range, while the third stays within its
        ' own 250 - 310 K range.
        Assert.Contains("320.0 K is NOT in the expected range 210 - 310 K.", text)
        Assert.Contains("318.0 K is NOT in the expected range 210 - 310 K.", text)
        Assert.Contains("305.0 K is in the expected range 250 - 310 K.", text)
        Assert.EndsWith("Press Next to exit.", text)
        Press("btnNext")
        r.WaitClosed()
    End Sub

    <Fact>
    Public Sub MultiVuDownAndCanFailuresEndOnTheErrorScreen()
        Environment.SetEnvironmentVariable("MULTIVU_DOWN", "1")
        Start()
        NextTo("Choose whether")
        NextTo("Failed to connect to MultiVu.")
        Assert.False(IsEnabled("btnAbort"))
        Press("btnNext")
        r.WaitClosed()
        AssertSafeState(0)

        ' A second run in the same test clears the MultiVu flag and silences node 3, so this
        ' failure comes from CAN instead.
        Environment.SetEnvironmentVariable("MULTIVU_DOWN", Nothing)
        File.AppendAllText(Device, "absent 3" & vbLf)
        Start()
        NextTo("Choose whether")
        NextToModuleBay()
        NextTo("CAN Error: CAN node 3 does not answer.")
        Press("btnNext")
        r.WaitClosed()
    End Sub

End Class
