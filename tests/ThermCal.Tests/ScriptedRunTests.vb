''' <summary>
''' Simulated calibrations run as ThermCal.exe -IniFile: -GUIFile:, each with a home folder of its
''' own; the three runs go at the same time and the tests read what they wrote.
''' </summary>
Public Class ScriptedRuns
    Implements IDisposable

    ''' <summary>
    ''' The serial number that Main's script types at its input step; the tests build expected file
    ''' names, table IDs and log text from it.
    ''' </summary>
    Public Const SN As String = "SIM7"
    ''' <summary>
    ''' Each Run makes its own home folder when constructed, so the three runs write to separate
    ''' places while they go at the same time.
    ''' </summary>
    Public ReadOnly Main As New Run
    Public ReadOnly TVerFailure As New Run
    Public ReadOnly Serials As New Run

    ''' <summary>
    ''' All four procedures at their fewest points; the TVer points are the TCal points, so the
    ''' verification passes.
    ''' </summary>
    Public Const FULL_INI As String = "<SimulateAll>true</SimulateAll><MinTextDisplayTime_sec>0</MinTextDisplayTime_sec>" _
        & "<TCal><RunProcedure>true</RunProcedure><NumTemperatures>2</NumTemperatures></TCal>" _
        & "<TVer><RunProcedure>true</RunProcedure><NumTemperatures>2</NumTemperatures></TVer>" _
        & "<MRCal><RunProcedure>true</RunProcedure><NumTemperatures>2</NumTemperatures><SetupFieldsByReadingMaxField>false</SetupFieldsByReadingMaxField><NumFields>2</NumFields></MRCal>" _
        & "<MRVer><RunProcedure>true</RunProcedure><NumTemperatures>2</NumTemperatures><MaxTemperature_K>16</MaxTemperature_K><SetupFieldsByReadingMaxField>false</SetupFieldsByReadingMaxField><NumFields>2</NumFields></MRVer>" _
        & "<CalTherm1><Enabled>true</Enabled></CalTherm1>"

    ''' <summary>
    ''' Folder and Log are read from the home on each call, so they show what the process has
    ''' written so far; Folder can be Nothing before the run has made its output folder.
    ''' </summary>
    Public Class Run
        Public ReadOnly Home As String = NewFolder()
        Public Process As Diagnostics.Process
        Public Function Folder() As String
            Return OutputFolder(Home)
        End Function
        Public Function Log() As String
            Return LogText(Folder())
        End Function
        ''' <summary>
        ''' The last state file the run saved in the given state.
        ''' </summary>
        Public Function StateFile(ByVal state As String) As String
            ' Paths are sorted ascending and the last one whose text holds the state tag is
            ' returned; Last throws when no saved file is in that state.
            Return Directory.GetFiles(Folder(), "*.xml").OrderBy(Function(f) f).Last(Function(f) File.ReadAllText(f).Contains("<State>" & state & "</State>"))
        End Function
    End Class

    ''' <summary>
    ''' All three processes start here without waiting for any of them; each test waits only for the
    ''' run it reads.
    ''' </summary>
    Public Sub New()
        ' FULL_INI gives CalTherm1 no serial number, so the second scripted answer supplies SN as
        ' Input1; the other answers are Nexts.
        Main.Process = StartThermCal(Main.Home, WriteIni(Main.Home, "sim.xml", FULL_INI), {"Next", "Input1:" & SN, "Next", "Next", "Next", "Next"})
        ' The TVer point between the two TCal points is off the two-point table.
        TVerFailure.Process = StartThermCal(TVerFailure.Home, WriteIni(TVerFailure.Home, "fail.xml", "<SimulateAll>true</SimulateAll><MinTextDisplayTime_sec>0</MinTextDisplayTime_sec>" _
            & "<TCal><RunProcedure>true</RunProcedure><NumTemperatures>2</NumTemperatures></TCal>" _
            & "<TVer><RunProcedure>true</RunProcedure><NumTemperatures>3</NumTemperatures></TVer>" _
            & "<MRCal><RunProcedure>true</RunProcedure></MRCal>" _
            & "<CalTherm1><Enabled>true</Enabled><SerialNumberInfo><SerialNumber>FAIL1</SerialNumber><Source>Config</Source></SerialNumberInfo></CalTherm1>"), _
            {"Next", "Next", "Next", "Next"})
        ' Not simulated, so that the serial numbers are read from their sources.
        Serials.Process = StartThermCal(Serials.Home, WriteIni(Serials.Home, "serials.xml", "<TCal><RunProcedure>true</RunProcedure></TCal>" _
            & "<CalTherm1><Enabled>true</Enabled><CFGFileInfo><FileName>" & Path.Combine(Serials.Home, "T1-0042.cfg") & "</FileName></CFGFileInfo><SerialNumberInfo><Source>CFGFileName</Source></SerialNumberInfo></CalTherm1>" _
            & "<CalTherm2><Enabled>true</Enabled><SerialNumberInfo><SerialNumber>CFG2</SerialNumber><Source>Config</Source></SerialNumberInfo></CalTherm2>"), _
            {"Next", "Next"})
    End Sub

    ''' <summary>
    ''' Kills any run still going once the class's tests end, such as Serials, which never ends by
    ''' itself unless its own test kills it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        KillLeftOvers(Main.Process, TVerFailure.Process, Serials.Process)
    End Sub
End Class

''' <summary>
''' The simulated calibration flow: ini, script, procedures, their files, Done and restarts.
''' </summary>
Public Class ScriptedRunTests
    Implements IClassFixture(Of ScriptedRuns)

    ''' <summary>
    ''' xUnit builds this fixture once for the class and hands the same instance to every test, so
    ''' all tests read the same three runs.
    ''' </summary>
    Private ReadOnly runs As ScriptedRuns
    Private ReadOnly SN As String = ScriptedRuns.SN

    Public Sub New(ByVal runs As ScriptedRuns)
        Me.runs = runs
    End Sub

    ''' <summary>
    ''' Waits up to 150 s for Main to exit before its folder is read; the exit code is checked only
    ''' where a test asserts it.
    ''' </summary>
    Private Function MainFolder() As String
        WaitExit(runs.Main.Process, 150)
        Return runs.Main.Folder()
    End Function

    <Fact>
    Public Sub TheScriptTakesTheIniThroughEveryProcedureToDone()
        Dim folder As String = MainFolder()
        Assert.Equal(0, runs.Main.Process.ExitCode)
        Dim log As String = runs.Main.Log()
        Assert.Contains("Temperature calibration: from 400.00 to 1.80 K in 2 steps.", log)
        Assert.Contains("Magneto-resistance calibration: from 16.00 to 1.80 K in 2 steps and from 0 to 90000 Oe in 2 steps.", log)
        Assert.Contains("Thermometer " & SN & " passed MR Verification.", log)
        Assert.Contains("The calibration process is complete." & vbNewLine & vbNewLine _
                        & "Thermometer " & SN & " passed Temperature Verification. The largest error is ", log)
        ' The log must end with the exit prompt and a rule of 80 dashes, followed by nothing but
        ' whitespace.
        Assert.Matches("Press Next to exit\.\s+-{80}\s*$", log)
        ' Exactly one .txt file is allowed in the folder, and it must share the folder's name.
        Assert.Equal(Path.GetFileName(folder) & ".txt", Path.GetFileName(Directory.GetFiles(folder, "*.txt").Single()))
        Assert.Contains("xsl:stylesheet", File.ReadAllText(Path.Combine(folder, "Style", "ThermCal.xsl")))
        Dim done As String = runs.Main.StateFile("Done")
        Assert.Contains("<?xml-stylesheet type=""text/xsl"" href=""Style/ThermCal.xsl""?>", File.ReadAllText(done))
        ' The Done state file must also be the greatest name among all the run's .xml files.
        Assert.Equal(done, Directory.GetFiles(folder, "*.xml").Max())
    End Sub

    <Fact>
    Public Sub TCalWritesItsDataAndTablesThatReadBack()
        Dim folder As String = MainFolder()
        Dim data() As String = File.ReadAllLines(Directory.GetFiles(folder, "*.dat").Single())
        Assert.Contains("TITLE, " & SN, data)
        Assert.Contains(data, Function(l) l.StartsWith("Starting temperature calibration,"))
        ' Reference T, field, then Therm 1 R, the simulated resistance at that temperature
        Dim r400 As Double = Math.Exp(9.8 - 0.98 * Math.Log(400) + 15 * (Math.Log(400) + 1.8) ^ -3)
        ' Only data rows have ten columns; column 2 is the reference temperature and column 6 is
        ' Therm 1 R, compared to six places.
        Dim row() As String = data.Select(Function(l) l.Split(","c)).First(Function(c) c.Length = 10 AndAlso c(2) = "400")
        Assert.Equal(r400, CDbl(row(6)), 6)

        Assert.Contains("INFO,TableID:" & SN, File.ReadAllLines(Path.Combine(folder, SN & ".tab")))
        Dim cfg As String = Path.Combine(folder, SN & ".cfg")
        Assert.EndsWith(vbCrLf & "Table_ID 0 """ & SN & """", File.ReadAllText(cfg))
        Dim table As New QDTablesDLL.Table(cfg)
        ' The table from the written CFG maps the single-precision resistances back: about 52.5
        ' ohms gives 400 K, and about 30.5 kilohms (ln R ≈ 10.325 at 1.8 K) gives 1.8 K.
        Assert.Equal(400.0, table.Temperature(CSng(r400)), 2)
        Assert.Equal(1.8, table.Temperature(CSng(Math.Exp(9.8 - 0.98 * Math.Log(1.8) + 15 * (Math.Log(1.8) + 1.8) ^ -3))), 3)
    End Sub

    <Fact>
    Public Sub MRCalWritesItsTwoDimensionalTableAndMRVerItsReport()
        Dim folder As String = MainFolder()
        Assert.Contains("INFO,Table_Type:2D", File.ReadAllLines(Path.Combine(folder, SN & "-2D.tab")))
        Dim cfg() As String = File.ReadAllLines(Path.Combine(folder, SN & "-2D.cfg"))
        ' The 2D CFG holds the table on its first line and its ID on the second.
        Assert.StartsWith("Table2D 0 ", cfg(0))
        Assert.Equal("Table2D_ID 0 """ & SN & """", cfg(1))
        Dim log As String = runs.Main.Log()
        Assert.Contains("Magneto-resistance verification" & vbNewLine & vbNewLine & "Reading thermometer data at 16.00 K and 90000.0 Oe.", log)
        Assert.Contains("Verification results: " & vbNewLine & vbNewLine & "Thermometer " & SN & " passed MR Verification. The largest error is ", log)
    End Sub

    <Fact>
    Public Sub AFailedTemperatureVerificationStopsWithItsReport()
        ' The run still exits with code 0 after the failed verification.
        Assert.Equal(0, WaitExit(runs.TVerFailure.Process, 120))
        Dim log As String = runs.TVerFailure.Log()
        ' The error may be negative and has two decimals; the criterion shown is 0.50 %.
        Assert.Matches("Temperature verification failure\. Calibration will not continue\.\s+Verification results: \s+" _
                       & "Thermometer FAIL1 failed Temperature Verification\. The largest error is -?\d+\.\d\d % and the pass criterion is 0\.50 %\.", log)
        Assert.Contains("After fixing the problem, the calibration can be restarted using one of the *.xml files located at " & runs.TVerFailure.Folder(), log)
        ' MRCal is enabled in this ini, yet its setup must never begin after the failure.
        Assert.DoesNotContain("Setting up thermometers for magneto-resistance calibration", log)
    End Sub

    <Fact>
    Public Sub SerialNumbersComeFromTheConfigAndTheCfgFileName()
        ' The run is not simulated, so it is killed as soon as its folder exists; the folder name
        ' alone carries both serial numbers.
        KillWhen(runs.Serials.Process, Function() runs.Serials.Folder() IsNot Nothing, "the calibration folder", 60)
        ' T1-0042 comes from the CFG file's name and CFG2 from the config, joined by underscores
        ' in thermometer order.
        Assert.StartsWith("T1-0042_CFG2_", Path.GetFileName(runs.Serials.Folder()))
    End Sub

    <Fact>
    Public Sub ARestartResumesAtItsStateWithTheTablesRebuilt()
        ' The state saved before the last MRVer point, with its output moved to a folder of its own
        Dim folder As String = NewFolder() & Path.DirectorySeparatorChar
        ' Main must have finished, so that all of its state files are on disk.
        MainFolder()
        Dim state As XDocument = XDocument.Load(runs.Main.StateFile("MRVerSaveStateAndSetAndWait"))
        ' MRVer has 2 temperatures × 2 fields = 4 points; the state saved before the last point
        ' holds 3 of them, and the resumed run reaches 4.
        Assert.Equal(3, state.Root.Element("CalTherm1").Element("MRVerData").Elements().Count())
        ' Sending the output to a fresh folder keeps Main's folder unchanged for the other tests
        ' that read it at the same time.
        state.Root.Element("OutputPath").Value = folder
        state.Save(folder & "restart.xml")

        Dim home As String = NewFolder()
        Assert.Equal(0, WaitExit(StartThermCal(home, folder & "restart.xml", {"Next", "Next", "Next", "Next", "Next"}), 60))
        ' Nothing may appear under the new home; all output must go to the OutputPath from the
        ' state file.
        Assert.Null(OutputFolder(home))
        Dim log As String = LogText(folder)
        Assert.Contains("restart.xml the program will attempt to resume a previously started calibration.", log)
        Assert.Contains("The program will resume the calibration for the following item(s):" & vbNewLine & SN, log)
        Assert.Contains("The program will now resume the calibration.", log)
        Assert.Contains("Thermometer " & SN & " passed MR Verification.", log)
        Assert.Contains("The calibration process is complete.", log)
        ' Only the state file was copied, so these tables exist only if the resume rebuilt them.
        For Each f As String In {SN & ".tab", SN & ".cfg", SN & "-2D.tab", SN & "-2D.cfg"}
            Assert.True(File.Exists(folder & f), f)
        Next
        Assert.Equal(4, XDocument.Load(Directory.GetFiles(folder, SN & "_*.xml").Max()).Root.Element("CalTherm1").Element("MRVerData").Elements().Count())
    End Sub

    <Fact>
    Public Sub ABrowsedRestartRedoesItsSetupsAndAnAbortLeavesTheSafeState()
        ' A saved MRVer state whose reference thermometer setup had started MultiVu's user
        ' temperature control
        MainFolder()
        Dim folder As String = NewFolder() & Path.DirectorySeparatorChar
        Dim state As XDocument = XDocument.Load(runs.Main.StateFile("MRVerSaveStateAndSetAndWait"))
        state.Root.Element("OutputPath").Value = folder
        ' With these flags set, resuming redoes the reference thermometer's MRVer setup, which
        ' starts user temperature control.
        For Each flag As String In {"PerformSetup", "SetupHasBeenPerformed", "StartUserTemp"}
            state.Root.Element("RefTherm").Element("MRVerSetup").Element(flag).Value = "true"
        Next
        state.Save(folder & "restart.xml")
        ' Clearing the flag first lets the later assertion prove that the resumed setup turned it
        ' on.
        MultiVuApplication.UserTempRunning = False

        Dim r As FormRunner = BrowseTo(folder & "restart.xml")
        Dim f As MainFrm = CType(r.Form, MainFrm)
        ' The resume goes through these four screens in this order before the state machine runs
        ' again.
        For Each screen As String In {"IniFileReport", "GetSerialNumbers", "SetupInstructions", "RestartReport"}
            NextOn(r, screen)
        Next
        ' tbState shows the current state's name, so this waits until the resumed MRVer point is
        ' reached.
        r.WaitFor(Function() f.tbState.Text = "MRVerSaveStateAndSetAndWait", "the resumed MRVer point")
        Assert.True(MultiVuApplication.UserTempRunning)
        Assert.True(File.Exists(folder & SN & "-2D.cfg"))
        AbortAndClose(r)
        ' Aborting must stop the user temperature control that the redone setup started.
        Assert.False(MultiVuApplication.UserTempRunning)
    End Sub

End Class
