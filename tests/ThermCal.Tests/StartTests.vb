''' <summary>
''' ThermCal's first screen, its menus and Abort.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' Start builds MainFrm on the runner's own thread and returns only once Browse is visible, so
    ''' each test begins on the ini prompt after Load has finished.
    ''' </summary>
    Private Shared Function Start() As FormRunner
        Dim r As New FormRunner(Function() New MainFrm)
        r.WaitFor(Function() CType(r.Form, MainFrm).btnBrowse.Visible, "the ini prompt")
        Return r
    End Function

    <Fact>
    Public Sub ShowsTheIniPromptWithBrowse()
        Dim r As FormRunner = Start()
        Dim f As MainFrm = CType(r.Form, MainFrm)
        Assert.Contains("ThermCal xml initialization file", r.Read(Function() f.tbMain.Text))
        ' The prompt names CalibrationData.OUTPUT_PATH_BASE, and a line break comes just before
        ' it, so the expected text is built from the constant with vbNewLine.
        Assert.Contains("select an xml file in " & vbNewLine & CalibrationData.OUTPUT_PATH_BASE & ".", r.Read(Function() f.tbMain.Text))
        Assert.Equal("PromptForIniFile", r.Read(Function() f.tbState.Text))
        r.Act(Sub() f.btnAbort.PerformClick())
        ' Abort asks first in a dialog titled "Abort?", and OK there ends the program, which
        ' WaitClosed waits for.
        r.ClickDialogButton("Abort?", "OK")
        r.WaitClosed()
    End Sub

    ''' <summary>
    ''' An ini given with -IniFile: that does not read keeps its error on the screen, with Browse.
    ''' </summary>
    <Fact>
    Public Sub AnIniFromTheCommandLineThatDoesNotReadKeepsItsError()
        Dim ini As String = WriteIni(NewFolder(), "number.xml", "<SetPointTimeout_sec>3 hours</SetPointTimeout_sec>")
        Dim r As New FormRunner(Function()
                                    Dim m As New MainFrm
                                    ' What Load takes from the command line's -IniFile:
                                    GetType(MainFrm).GetField("IniFileFromCommandLine", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(m, ini)
                                    Return m
                                End Function)
        Dim f As MainFrm = CType(r.Form, MainFrm)
        r.WaitFor(Function() f.btnBrowse.Visible, "Browse")
        Assert.Contains("number.xml" & vbNewLine & vbNewLine & "Formatting error near line number 3.", r.Read(Function() f.tbMain.Text))
        Assert.Equal("PromptForIniFile", r.Read(Function() f.tbState.Text))
        AbortAndClose(r)
    End Sub

    <Fact>
    Public Sub AbortCancelledGoesOnAndTheCloseBoxAsksAgain()
        Dim r As FormRunner = Start()
        Dim f As MainFrm = CType(r.Form, MainFrm)
        r.Act(Sub() f.btnAbort.PerformClick())
        r.ClickDialogButton("Abort?", "Cancel")
        r.WaitFor(Function() f.btnBrowse.Visible, "the prompt again")
        ' Cancel goes back to the prompt, and WaitOne(500) returning False shows the form has
        ' stayed open for half a second.
        Assert.False(r.Closed.WaitOne(500))
        r.Act(Sub() f.Close())
        ' Closing the form directly brings up the same Abort? confirmation.
        r.ClickDialogButton("Abort?", "OK")
        r.WaitClosed()
    End Sub

    <Fact>
    Public Sub HelpAndAboutOpenTheirWindows()
        Dim r As FormRunner = Start()
        Dim f As MainFrm = CType(r.Form, MainFrm)
        r.Act(Sub() f.ThermCalHelpToolStripMenuItem1.PerformClick())
        ' The help window is matched by its title and visibility, and the About box by its title
        ' alone before its OK dismisses it.
        r.WaitFor(Function() Application.OpenForms.Cast(Of Form).Any(Function(x) x.Text = "ThermCal Help" And x.Visible), "the help window")
        r.Act(Sub() f.AboutToolStripMenuItem.PerformClick())
        r.WaitFor(Function() Application.OpenForms.Cast(Of Form).Any(Function(x) x.Text = "About ThermCal"), "the About box")
        r.ClickDialogButton("About ThermCal", "OK")
        r.Act(Sub() f.btnAbort.PerformClick())
        r.ClickDialogButton("Abort?", "OK")
        r.WaitClosed()
    End Sub

End Class
