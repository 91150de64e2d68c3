''' <summary>
''' The wizard's screens before the procedures, driven in this process through Browse...
''' </summary>
Public Class WizardTests

    ''' <summary>
    ''' A simulated TCal with the given thermometer and GUI elements.
    ''' </summary>
    Private Shared Function Ini(ByVal elements As String) As String
        ' Every ini built here sets SimulateAll, a zero MinTextDisplayTime_sec and TCal's
        ' RunProcedure, so its report lists one procedure and enables Next; the given elements
        ' follow these inside CalibrationData.
        Return WriteIni(NewFolder(), "ini.xml", "<SimulateAll>true</SimulateAll><MinTextDisplayTime_sec>0</MinTextDisplayTime_sec><TCal><RunProcedure>true</RunProcedure></TCal>" & elements)
    End Function

    <Fact>
    Public Sub BrowseLoadsTheShippedIniWhoseReportListsItsProcedures()
        ' RepoFile climbs from the test assembly's folder until it finds Program.sln; the shipped
        ' simulated ini selects four procedures and adds **Simulating** to the title.
        Dim r As FormRunner = BrowseTo(RepoFile(Path.Combine("006_ThermCal", "ini", "ThermCalSimulated.xml")))
        Dim f As MainFrm = CType(r.Form, MainFrm)
        r.WaitFor(Function() f.tbState.Text = "IniFileReport" And f.btnNext.Enabled, "the ini report")
        Assert.Equal("Thermometer Calibration Utility **Simulating**", r.Read(Function() f.Text))
        Assert.Contains("ThermCalSimulated.xml, the following procedures will be performed: " & vbNewLine & vbNewLine & "Temperature Calibration" & vbNewLine _
                        & "Temperature Verification" & vbNewLine & "Magneto-resistance Calibration" & vbNewLine & "Magneto-resistance Verification", r.Read(Function() f.tbMain.Text))

        ' Back at the prompt, an ini that selects no procedure keeps Next off
        r.Act(Sub() f.btnBack.PerformClick())
        ' Back returns the wizard to PromptForIniFile, where Browse shows again.
        r.WaitFor(Function() f.btnBrowse.Visible, "the prompt again")
        r.Act(Sub() f.btnBrowse.PerformClick())
        ' This ini enables a thermometer but sets no RunProcedure and no SimulateAll, so the
        ' report says no procedures will run, Next stays disabled and the title has no Simulating
        ' suffix.
        ChooseFile(r, "Open XML Calibration Configuration File", WriteIni(NewFolder(), "none.xml", "<CalTherm1><Enabled>true</Enabled></CalTherm1>"))
        r.WaitFor(Function() f.tbMain.Text.Contains(", no calibration or verification procedures will be performed."), "the empty report")
        Assert.False(r.Read(Function() f.btnNext.Enabled))
        Assert.Equal("Thermometer Calibration Utility", r.Read(Function() f.Text))
        AbortAndClose(r)
    End Sub

    <Fact>
    Public Sub AFileThatIsNotAValidIniSaysSoWithItsLine()
        Dim folder As String = NewFolder()
        ' Line 5 closes an element that is not open
        Dim r As FormRunner = BrowseTo(WriteIni(folder, "broken.xml", "<TCal>" & vbLf & "<RunProcedure>true</RunProcedure>" & vbLf & "</TVer>"))
        Dim f As MainFrm = CType(r.Form, MainFrm)
        ' The error text starts with "Error reading file " followed by the path, so only the file
        ' name at the end of the path is checked below.
        r.WaitFor(Function() f.tbMain.Text.StartsWith("Error reading file "), "the error")
        Assert.Contains("broken.xml" & vbNewLine & vbNewLine & "Invalid XML near line number 5." & vbNewLine & vbNewLine & "Please fix the file or select a different file.", r.Read(Function() f.tbMain.Text))

        ' A number that does not read, on line 3
        r.Act(Sub() f.btnBrowse.PerformClick())
        ' A second bad file replaces the first error, and the wizard stays in PromptForIniFile,
        ' still offering Browse.
        ChooseFile(r, "Open XML Calibration Configuration File", WriteIni(folder, "number.xml", "<SetPointTimeout_sec>3 hours</SetPointTimeout_sec>"))
        r.WaitFor(Function() f.tbMain.Text.Contains("number.xml"), "the second error")
        Assert.Contains("Formatting error near line number 3.", r.Read(Function() f.tbMain.Text))
        Assert.Equal("PromptForIniFile", r.Read(Function() f.tbState.Text))
        AbortAndClose(r)
    End Sub

    <Fact>
    Public Sub CfgPromptsLetNextOnOnceEveryPromptedFileIsChosen()
        Dim folder As String = NewFolder()
        Dim refCfg As String = Path.Combine(folder, "REF1.cfg")
        Dim calCfg As String = Path.Combine(folder, "CAL1.cfg")
        ' The CFG files are empty because only their chosen paths are checked.
        File.WriteAllText(refCfg, "")
        File.WriteAllText(calCfg, "")
        Dim r As FormRunner = BrowseTo(Ini("<RefTherm><CFGFileInfo><PromptUserForFile>true</PromptUserForFile><Prompt>Reference CFG file:</Prompt></CFGFileInfo></RefTherm>" _
            & "<CalTherm1><Enabled>true</Enabled><CFGFileInfo><PromptUserForFile>true</PromptUserForFile><Prompt>Thermometer CFG file:</Prompt><StartingDirectory>" & folder & "</StartingDirectory></CFGFileInfo></CalTherm1>" _
            & "<GUISettings><CFGFileInputInstructions>Choose the CFG files.</CFGFileInputInstructions></GUISettings>"))
        Dim f As MainFrm = CType(r.Form, MainFrm)
        NextOn(r, "IniFileReport")
        ' CalTherm2 is not enabled in this ini, so its Browse button stays hidden, and Next stays
        ' disabled until every prompted file has a name.
        r.WaitFor(Function() f.tbState.Text = "GetCFGFileNames" And f.btnBrowseCalTherm1.Visible, "the CFG prompts")
        Assert.Equal("Reference CFG file:", r.Read(Function() f.lblRefThermFile.Text))
        Assert.Equal("Thermometer CFG file:", r.Read(Function() f.lblCalTherm1File.Text))
        Assert.False(r.Read(Function() f.btnBrowseCalTherm2.Visible Or f.btnNext.Enabled))
        Assert.StartsWith("Choose the CFG files.", r.Read(Function() f.tbMain.Text))

        r.Act(Sub() f.btnBrowseRefTherm.PerformClick())
        ChooseFile(r, "Open Thermometer CFG File", refCfg)
        r.WaitFor(Function() f.tbRefThermFileName.Text = refCfg, "the reference file")
        ' With only the reference file chosen, Next must still be off.
        Assert.False(r.Read(Function() f.btnNext.Enabled))
        r.Act(Sub() f.btnBrowseCalTherm1.PerformClick())
        ChooseFile(r, "Open Thermometer CFG File", calCfg)
        ' NextOn waits for Next to be enabled, so reaching it shows the second file was the last
        ' one needed.
        NextOn(r, "GetCFGFileNames")
        r.WaitFor(Function() f.tbState.Text = "GetSerialNumbers", "the serial numbers")
        AbortAndClose(r)
    End Sub

    <Fact>
    Public Sub SerialNumbersAreTypedInABlankOneIsRefusedAndTheSetupInstructionsFollow()
        Dim r As FormRunner = BrowseTo(Ini("<CalTherm1><Enabled>true</Enabled><SerialNumberInfo><Prompt>Thermometer 1:</Prompt></SerialNumberInfo></CalTherm1>" _
            & "<CalTherm2><Enabled>true</Enabled><SerialNumberInfo><Prompt>Thermometer 2:</Prompt></SerialNumberInfo></CalTherm2>" _
            & "<GUISettings><SerialNumberInputInstructions>Type the serial numbers.</SerialNumberInputInstructions><SetupInstructions>Mount both thermometers.</SetupInstructions></GUISettings>"))
        Dim f As MainFrm = CType(r.Form, MainFrm)
        NextOn(r, "IniFileReport")
        r.WaitFor(Function() f.tbState.Text = "GetSerialNumbers" And f.btnNext.Enabled, "the serial number prompts")
        Assert.Equal("Thermometer 1:|Thermometer 2:", r.Read(Function() f.lblPrompt1.Text & "|" & f.lblPrompt2.Text))
        Assert.StartsWith("Type the serial numbers.", r.Read(Function() f.tbMain.Text))
        ' Only the first serial number is typed, so Next leads to VerifySerialNumbers and the
        ' refusal instead of the setup instructions.
        r.Act(Sub() f.tbInput1.Text = "A1")
        NextOn(r, "GetSerialNumbers")
        r.WaitFor(Function() f.tbState.Text = "VerifySerialNumbers" And f.btnNext.Enabled, "the refusal")
        Assert.StartsWith("Please enter a non-blank value for the serial number(s).", r.Read(Function() f.tbMain.Text))
        r.Act(Sub() f.tbInput2.Text = "B2")
        ' With both numbers typed, Next moves on to SetupInstructions, where the input boxes are
        ' hidden.
        NextOn(r, "VerifySerialNumbers")
        r.WaitFor(Function() f.tbState.Text = "SetupInstructions" And f.btnNext.Enabled, "the setup instructions")
        ' The setup text is the fixed header, the ini's SetupInstructions, a blank line and the
        ' closing prompt.
        Assert.Equal("Now perform the following steps:" & vbNewLine & "Mount both thermometers." & vbNewLine & vbNewLine & "Press Next to continue.", r.Read(Function() f.tbMain.Text))
        Assert.False(r.Read(Function() f.tbInput1.Visible))
        AbortAndClose(r)
    End Sub

    <Fact>
    Public Sub AMultiVuThatIsNotRunningGivesTheErrorScreen()
        ' A VersaLab connection is made afresh, whatever an earlier test connected to.
        Environment.SetEnvironmentVariable("MULTIVU_DOWN", "1")
        ' Try/Finally clears MULTIVU_DOWN again even when an assertion fails, so later tests in
        ' this process connect normally.
        Try
            ' With SerialNumberInfo's Source set to Config, no serial number screen comes, and
            ' Next from the report goes straight to SetupInstructions.
            Dim r As FormRunner = BrowseTo(Ini("<InstrumentType>VersaLab</InstrumentType><CalTherm1><Enabled>true</Enabled><SerialNumberInfo><Source>Config</Source></SerialNumberInfo></CalTherm1>"))
            Dim f As MainFrm = CType(r.Form, MainFrm)
            NextOn(r, "IniFileReport")
            NextOn(r, "SetupInstructions")
            ' The error screen keeps Next enabled, leaves out the restart text, and pressing Next
            ' there ends the program.
            r.WaitFor(Function() f.tbMain.Text.StartsWith("An error was encountered:") And f.btnNext.Enabled, "the error screen")
            Assert.Contains("Failed to connect to MultiVu. Solve this problem using one of the following methods:", r.Read(Function() f.tbMain.Text))
            Assert.DoesNotContain("can be restarted", r.Read(Function() f.tbMain.Text))
            r.Act(Sub() f.btnNext.PerformClick())
            r.WaitClosed()
        Finally
            ' Setting the variable to Nothing removes it from this process's environment.
            Environment.SetEnvironmentVariable("MULTIVU_DOWN", Nothing)
        End Try
    End Sub

End Class
