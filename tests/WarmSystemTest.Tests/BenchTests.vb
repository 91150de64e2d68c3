''' <summary>
''' The bench's jobs on the device file. The groups' fixed waits are long (13 s electrical, 11 s
''' chamber electrical, 92 s circulation, 247 s chamber gas without the gauge calibration and 270 s
''' more with it, 480 s the impedance flow test), so each fixed-wait path runs once, and tests that
''' check an earlier step end the run with Abort once it has happened. The gauge calibration's and
''' the impedance flow's full runs are left to a run by hand (see the README).
''' </summary>
Public Class BenchTests

    Private Const Idle As String = "Press 'Start Test'"

    <Fact>
    Public Sub SerialNumbersAreReadBeforeEveryTestAndARunningServiceStopsIt()
        Dim b As New BenchRun
        Dim f As MainFrm = b.F
        Call New ServiceController("DynacoolMagnetCtrl").Start()
        b.Click(Function() f.btnElectricalTest)
        b.R.ClickDialogButton("Stop DynaCool Services", "OK")
        b.R.WaitFor(Function() f.btnRunAll.Enabled, "the end of the start")
        Assert.Equal("Cabinet SN: CAB-0001", b.Text(Function() f.lblCabSN))
        Assert.Equal("Cryostat SN: CRY-0002", b.Text(Function() f.lblCryostatSN))
        Assert.Equal("Sample Chamber SN: SC-0004", b.Text(Function() f.lblChamberSN))
        Assert.Equal("TCM SN: TCM-0003", b.Text(Function() f.lblTcmSN))
        Assert.StartsWith(Idle, b.Text(Function() f.lblElectricalStatus))
        Assert.DoesNotContain("operational 5", b.Log())
        b.Quit()
    End Sub

    <Fact>
    Public Sub CompressorPassesOffAt243AndAFailureKeepsItsMessage()
        Dim b As New BenchRun
        Dim f As MainFrm = b.F
        b.Click(Function() f.btnStartCompressorTest)
        b.WaitText(Function() f.lblCompressorStatus, "Compressor test successful.")
        Assert.Equal("Off:True", b.Row(Function() f.trCompressor))
        Assert.Equal("243:True", b.Row(Function() f.trCompressorCharge))
        Assert.Equal("239 to 247", b.R.Read(Function() f.trCompressorCharge.Expected))

        b.Steer("5 6700 5 247")
        b.Click(Function() f.btnStartCompressorTest)
        b.WaitText(Function() f.lblCompressorStatus, "Compressor charge pressure incorrect.")
        Assert.Equal("247:False", b.Row(Function() f.trCompressorCharge))
        Assert.Equal("Off:True", b.Row(Function() f.trCompressor))

        b.Steer("5 6700 5 240", "5 6600 2 2")
        b.Click(Function() f.btnStartCompressorTest)
        b.WaitText(Function() f.lblCompressorStatus, "Compressor in wrong state.")
        Assert.Equal("Off, Error:False", b.Row(Function() f.trCompressor))
        Assert.Equal("240:True", b.Row(Function() f.trCompressorCharge))
        b.Quit()
    End Sub

    ''' <summary>
    ''' Run All: electrical with two readings out of range counts them and goes on, chamber
    ''' electrical and compressor pass, circulation evacuates and fills, and its Abort stops the
    ''' run before the chamber gas test.
    ''' </summary>
    <Fact>
    Public Sub RunAllRunsTheGroupsInOrderUntilOneFails()
        Dim b As New BenchRun("5 6114 2 305", "14 6000 7 5.3")
        Dim f As MainFrm = b.F
        b.Click(Function() f.btnRunAll)
        b.WaitText(Function() f.lblCircStatus, "Circulating main loop...", 90)
        Assert.StartsWith("There were 2 failures during the cryostat electrical test.", b.Text(Function() f.lblElectricalStatus))
        Assert.Equal("305.00:False", b.Row(Function() f.trMagnetT))
        Assert.Equal("5.30:False", b.Row(Function() f.trLevelSensor))
        Assert.Equal("295.10:True", b.Row(Function() f.trT1))
        Assert.Equal("20.00:True", b.Row(Function() f.trPotHtr))
        Assert.Equal("Chamber electrical test successful.", b.Text(Function() f.lblChamberElectricalStatus))
        Assert.Equal("2.00:True", b.Row(Function() f.trHighNeckH))
        Assert.Equal("Compressor test successful.", b.Text(Function() f.lblCompressorStatus))
        Assert.Equal("1.2:True", b.Row(Function() f.trAnnulusEvac))
        Assert.Equal("0.9:True", b.Row(Function() f.trTankEvac))
        Assert.Equal("1100.0:True", b.Row(Function() f.trTankFill))

        b.Click(Function() f.btnAbortCircLoopTest)
        b.WaitText(Function() f.lblCircStatus, "Circulation loop test aborted.")
        b.R.WaitFor(Function() f.btnRunAll.Enabled, "Run All to end")
        Assert.Equal("----:UseDefault", b.Row(Function() f.trMainFlow))
        Assert.StartsWith(Idle, b.Text(Function() f.lblChamberGasStatus))
        Dim log As List(Of String) = b.Log()
        Dim levelSensor As Integer = log.IndexOf("write 14 6000 1 1")
        Dim tcm As Integer = log.IndexOf("preoperational 3")
        Dim pump As Integer = log.IndexOf("write 5 6040 1 3")
        Assert.True(0 < levelSensor AndAlso levelSensor < tcm AndAlso tcm < pump, String.Join(" | ", log))
        Assert.Equal("write 5 6040 1 0", log.FindLast(Function(l) l.StartsWith("write 5 6040 1 ")))
        Assert.Contains("write 5 6400 1 0", log)
        Assert.DoesNotContain("write 5 6010 1 3", log)
        b.Quit()
    End Sub

    ''' <summary>
    ''' Circulation: evacuated at once, filled at once, the main flow read back after its fixed
    ''' 90 s, the loop sealed.
    ''' </summary>
    <Fact>
    Public Sub CirculationPasses()
        Dim b As New BenchRun
        Dim f As MainFrm = b.F
        b.Click(Function() f.btnStartCircLoopTest)
        b.WaitText(Function() f.lblCircStatus, "Circulation gas test successful.", 150)
        Assert.Equal("1.2:True", b.Row(Function() f.trAnnulusEvac))
        Assert.Equal("1100.0:True", b.Row(Function() f.trTankFill))
        Assert.Equal("1.00:True", b.Row(Function() f.trMainFlow))
        Dim log As List(Of String) = b.Log()
        Assert.Equal("write 5 6040 1 0", log.FindLast(Function(l) l.StartsWith("write 5 6040 1 ")))
        Assert.Equal("write 5 6015 2 60", log(log.Count - 2))
        b.Quit()
    End Sub

    ''' <summary>
    ''' Chamber gas, every step passing after its fixed waits (about 250 s). The gauge firmware here
    ''' predates the atmosphere calibration, which leaves its row neutral.
    ''' </summary>
    <Fact>
    Public Sub ChamberGasPasses()
        Dim b As New BenchRun("13 100A 0 02.01.05")
        Dim g As MainFrm = b.F
        b.Click(Function() g.btnRunChamberGasTests)
        b.WaitText(Function() g.lblChamberGasStatus, "Chamber gas test successful.", 330)
        Assert.Equal("----:UseDefault", b.Row(Function() g.trGaugeAtmCal))
        Assert.Equal("95.0:True", b.Row(Function() g.trEvacCase))
        Assert.Equal("1.1:True", b.Row(Function() g.trEvacChamber1))
        Assert.Equal("95.0:True", b.Row(Function() g.trCaseValveOperation))
        Assert.Equal("780.0:True", b.Row(Function() g.trVentChamber))
        Assert.Equal("1.1:True", b.Row(Function() g.trEvacChamber2))
        Assert.Equal("150.0:True", b.Row(Function() g.trHighVacValve))
        Assert.DoesNotContain("write 13 6000 11 1", b.Log())
        Assert.Equal("write 5 6015 2 60", b.Log().Last())
        b.Quit()
    End Sub

    ''' <summary>
    ''' Each group's Abort ends its test at the next step, through the safe state; the gauge
    ''' calibration starts on firmware 02.01.06.
    ''' </summary>
    <Fact>
    Public Sub EachAbortEndsItsTestInTheSafeState()
        Dim b As New BenchRun
        Dim f As MainFrm = b.F
        b.Click(Function() f.btnElectricalTest)
        b.WaitText(Function() f.lblElectricalStatus, "Testing heaters...")
        b.Click(Function() f.btnAbortElectrical)
        b.WaitText(Function() f.lblElectricalStatus, "Cryostat electrical test aborted.")
        Assert.Equal("----:UseDefault", b.Row(Function() f.trLevelSensor))
        Assert.Contains("write 5 6010 1 0", b.Log())

        File.WriteAllText(b.LogPath, "")
        b.Click(Function() f.btnStartChamberElectricalTest)
        b.WaitText(Function() f.lblChamberElectricalStatus, "Turning on the bridges...")
        b.Click(Function() f.btnAbortChamberElectricalTest)
        b.WaitText(Function() f.lblChamberElectricalStatus, "Chamber electrical test aborted.")
        Assert.Equal("----:UseDefault", b.Row(Function() f.trBlockT))
        Assert.Equal("write 3 6004 2 60", b.Log().Last())

        File.WriteAllText(b.LogPath, "")
        b.Click(Function() f.btnRunChamberGasTests)
        b.WaitText(Function() f.lblChamberGasStatus, "Establishing He Atmosphere in chamber for gauge atmospheric cal...")
        b.Click(Function() f.btnAbortChamberGasTests)
        b.WaitText(Function() f.lblChamberGasStatus, "Chamber gas test aborted.")
        Assert.Equal("----:UseDefault", b.Row(Function() f.trGaugeAtmCal))
        Dim log As List(Of String) = b.Log()
        Assert.True(log.IndexOf("write 13 6000 11 1") < log.IndexOf("write 5 6040 1 0"), String.Join(" | ", log))
        b.Quit()
    End Sub

    ''' <summary>
    ''' File > Exit during a test of Run All closes the window, ends the test through the safe state
    ''' and the run with it. (The program's own message loop then ends through My.Application,
    ''' which this runner doesn't use.)
    ''' </summary>
    <Fact>
    Public Sub ExitDuringRunAllEndsTheTestInTheSafeStateAndTheRun()
        Dim b As New BenchRun
        b.Click(Function() b.F.btnRunAll)
        b.WaitText(Function() b.F.lblChamberElectricalStatus, "Turning on the bridges...", 60)
        b.Click(Function() b.F.ExitToolStripMenuItem)
        Dim limit As Date = Now.AddSeconds(30)
        Do Until b.F.IsDisposed AndAlso b.Log().LastOrDefault() = "write 3 6004 2 60"
            Assert.True(Now < limit, "the window to close in the safe state")
            Threading.Thread.Sleep(100)
        Loop
        Threading.Thread.Sleep(3000)
        Dim log As List(Of String) = b.Log()
        Assert.Equal("write 3 6004 2 60", log.Last())
        Assert.Contains("write 5 6040 1 0", log)
        Assert.DoesNotContain("write 3 6012 1 3", log)
    End Sub

    ''' <summary>
    ''' A TCM that never reads back its initialisation fails the chamber electrical test after 10 s.
    ''' </summary>
    <Fact>
    Public Sub ATcmThatNeverInitialisesFailsTheChamberElectricalTest()
        Dim b As New BenchRun("when 3 6050 1 = 1 then 3 6050 1 = 0")
        b.Click(Function() b.F.btnStartChamberElectricalTest)
        b.WaitText(Function() b.F.lblChamberElectricalStatus, "Failed to initialize Temperature Control Module.", 30)
        b.R.WaitFor(Function() b.F.btnStartChamberElectricalTest.Enabled, "the test to end")
        Assert.DoesNotContain("operational 3", b.Log())
        b.Quit()
    End Sub

    ''' <summary>
    ''' An SROM that never reports ready: each read gives up after 10 s and its number is not found.
    ''' </summary>
    <Fact>
    Public Sub AnSromThatIsNeverReadyGivesNoSerialNumbers()
        Dim b As New BenchRun("5 2050 3 1")
        Dim f As MainFrm = b.F
        b.Click(Function() f.btnStartCompressorTest)
        b.WaitText(Function() f.lblCompressorStatus, "Compressor test successful.", 60)
        Assert.Equal("Cabinet SN: not found.", b.Text(Function() f.lblCabSN))
        Assert.Equal("Cryostat SN: not found.", b.Text(Function() f.lblCryostatSN))
        Assert.Equal("TCM SN: TCM-0003", b.Text(Function() f.lblTcmSN))
        b.Quit()
    End Sub

    ''' <summary>
    ''' A case already below target is vented with air for 30 s; the vent is closed again before
    ''' the case is pumped down.
    ''' </summary>
    <Fact>
    Public Sub ACaseAlreadyBelowTargetHasItsAirVentClosedForThePumpDown()
        Dim b As New BenchRun("13 100A 0 02.01.05", "when 5 6200 11 = 1 then 13 6000 1 = 50")
        b.Click(Function() b.F.btnRunChamberGasTests)
        b.WaitText(Function() b.F.lblChamberGasStatus, "Evacuating case.", 150)
        Dim log As List(Of String) = b.Log()
        Dim opened As Integer = log.IndexOf("write 5 6200 6 1")
        Assert.True(0 < opened AndAlso opened < log.LastIndexOf("write 5 6200 6 0"), String.Join(" | ", log))
        b.Click(Function() b.F.btnAbortChamberGasTests)
        b.WaitText(Function() b.F.lblChamberGasStatus, "Chamber gas test aborted.")
        b.Quit()
    End Sub

    ''' <summary>
    ''' An SROM as Instance gives it, with no message pump, that never reports ready: the read
    ''' still gives up after its 10 s.
    ''' </summary>
    <Fact>
    Public Sub AnSromThatIsNeverReadyGivesUpWithoutAMessagePump()
        Dim b As New BenchRun("5 2050 3 1")
        Dim failure As Exception = Nothing
        Dim reader As New Threading.Thread(Sub()
                                               Try
                                                   QDSROM.Instance.MyDoEventsMethod = Nothing
                                                   QDSROM.Instance.readSROMKey(5, 1, "Header:Serial_Number")
                                               Catch ex As Exception
                                                   failure = ex
                                               End Try
                                           End Sub) With {.IsBackground = True}
        reader.Start()
        Assert.True(reader.Join(30000), "the read to give up")
        Assert.IsType(Of SROMException)(failure)
        b.Quit()
    End Sub

    ''' <summary>
    ''' The cryostat controller stops answering during the impedance flow test's pump-down, with
    ''' the heartbeat off and the loop circulating: the test shows the CAN error and ends through
    ''' the safe state.
    ''' </summary>
    <Fact>
    Public Sub ACanErrorDuringTheImpedanceFlowTestEndsItInTheSafeState()
        Dim b As New BenchRun
        b.Click(Function() b.F.ImpedanceFlowTestToolStripMenuItem)
        Dim d As ImpedanceFlowForm = b.Dialog(Of ImpedanceFlowForm)()
        b.Click(Function() d.btnStart)
        b.R.WaitFor(Function() b.Log().Contains("write 5 6020 5 5000"), "the pump-down")
        b.Steer("absent 5")
        b.R.ClickDialogButton("CAN Error", "OK", 90)
        b.WaitText(Function() d.lblStatus, "CAN error.")
        Assert.Equal("write 3 6004 2 60", b.Log().Last())
        b.Click(Function() d.btnClose)
        b.R.WaitFor(Function() Not d.Visible AndAlso Not d.Modal, "the dialog to close")
        b.Quit()
    End Sub

    ''' <summary>
    ''' The impedance flow dialog starts its test (pump-down first), aborts it through the safe
    ''' state, saves itself as PDF and closes.
    ''' </summary>
    <Fact>
    Public Sub ImpedanceFlowDialogStartsAbortsSavesAndCloses()
        Dim b As New BenchRun
        b.Click(Function() b.F.ImpedanceFlowTestToolStripMenuItem)
        Dim d As ImpedanceFlowForm = b.Dialog(Of ImpedanceFlowForm)()
        Assert.Equal("Flow Rate (sccm)", b.R.Read(Function() d.trImpedanceFlow.TestName))
        b.Click(Function() d.btnStart)
        b.WaitText(Function() d.lblStatus, "Evacuating the annulus and CFE. This may take up to 3 minutes.")
        Assert.False(b.R.Read(Function() d.btnClose.Enabled))
        b.Click(Function() d.btnAbort)
        b.WaitText(Function() d.lblStatus, "Impedance flow test aborted.")
        Dim log As List(Of String) = b.Log()
        Assert.True(log.IndexOf("write 5 6020 5 5000") < log.LastIndexOf("write 5 6040 1 0"), String.Join(" | ", log))

        b.Click(Function() d.btnSavePdf)
        CheckPdf(b, Function() d.lblPdfSaved, "ImpedanceTest_")
        b.Click(Function() d.btnClose)
        b.R.WaitFor(Function() Not d.Visible AndAlso Not d.Modal, "the dialog to close")
        b.Quit()
    End Sub

    <Fact>
    Public Sub SavePdfWritesTheWindowAndAboutOpens()
        Dim b As New BenchRun
        b.Click(Function() b.F.btnSavePdf)
        b.WaitText(Function() b.F.lblPdfSaved, "PDF saved to" & vbCrLf & MainFrm.PDF_PATH_BASE)
        CheckPdf(b, Function() b.F.lblPdfSaved, "WarmSystemTest_")
        b.Click(Function() b.F.SavePdfToolStripMenuItem)
        CheckPdf(b, Function() b.F.lblPdfSaved, "WarmSystemTest_")

        b.Click(Function() b.F.AboutToolStripMenuItem)
        Dim about As ThermCal.AboutBox = b.Dialog(Of ThermCal.AboutBox)()
        Assert.True(b.R.Read(Function() about.AppDetailsButton))
        b.R.ClickDialogButton(b.R.Read(Function() about.Text), "OK")
        b.R.WaitFor(Function() Not about.Visible AndAlso Not about.Modal, "the About box to close")
        b.Quit()
    End Sub

    ''' <summary>
    ''' A cryostat controller that does not answer: the serial numbers say so, the electrical test
    ''' shows the CAN error, and Run All stops there.
    ''' </summary>
    <Fact>
    Public Sub CanFailureShowsItsErrorAndStopsRunAll()
        Dim b As New BenchRun("absent 5")
        Dim f As MainFrm = b.F
        b.Click(Function() f.btnRunAll)
        b.R.ClickDialogButton("CAN Error", "OK")
        b.R.WaitFor(Function() f.btnRunAll.Enabled, "Run All to end")
        Assert.Equal("Cabinet SN: cryostat controller (node 5) not found.", b.Text(Function() f.lblCabSN))
        Assert.Equal("TCM SN: TCM-0003", b.Text(Function() f.lblTcmSN))
        Assert.StartsWith("CAN error." & vbNewLine & "Please verify", b.Text(Function() f.lblElectricalStatus))
        Assert.StartsWith(Idle, b.Text(Function() f.lblChamberElectricalStatus))
        Assert.DoesNotContain("preoperational 3", b.Log())
        b.Quit()
    End Sub

    ''' <summary>
    ''' The label comes to say "PDF saved to" and a file that appears, a PDF with the window's
    ''' image; it is deleted after the check.
    ''' </summary>
    Private Shared Sub CheckPdf(ByVal b As BenchRun, ByVal label As Func(Of Control), ByVal prefix As String)
        Dim pdf As String = ""
        b.R.WaitFor(Function()
                        Dim lines() As String = label().Text.Split({vbCrLf}, StringSplitOptions.None)
                        pdf = lines.Last()
                        Return lines(0) = "PDF saved to" AndAlso File.Exists(pdf)
                    End Function, "the PDF")
        Assert.StartsWith(MainFrm.PDF_PATH_BASE & prefix, pdf)
        Threading.Thread.Sleep(500)
        Dim bytes() As Byte = File.ReadAllBytes(pdf)
        Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(bytes, 0, 4))
        Assert.True(bytes.Length > 10000, "a page with the window's image")
        File.Delete(pdf)
    End Sub

End Class
