''' <summary>
''' Real (not simulated) calibrations on the stand-ins, run as ThermCal.exe with the device file
''' stubs/devices/ThermCal.txt, or a copy with some readings changed; all runs go at the same time.
''' </summary>
Public Class RealRuns
    Implements IDisposable

    Public ReadOnly Full As New ScriptedRuns.Run
    Public ReadOnly Files As New ScriptedRuns.Run
    Public ReadOnly NotProcessed As New ScriptedRuns.Run
    Public ReadOnly MRTableOn As New ScriptedRuns.Run
    Public ReadOnly CheckFails As New ScriptedRuns.Run
    Public ReadOnly Drift As New ScriptedRuns.Run
    Public ReadOnly Denied As New ScriptedRuns.Run

    Private ReadOnly device As String = File.ReadAllText(RepoFile(Path.Combine("stubs", "devices", "ThermCal.txt")))

    ''' <summary>
    ''' Short time constants: a 0.5 s stability window, and a 2 s stability timeout.
    ''' </summary>
    Private Const QUICK As String = "<MinTextDisplayTime_sec>0</MinTextDisplayTime_sec><TimeConstantBase_sec>0.5</TimeConstantBase_sec>" _
        & "<TimeConstantSlope_secPerK>0</TimeConstantSlope_secPerK><StabilityTimeoutAfterNumTimeConstants>4</StabilityTimeoutAfterNumTimeConstants>"
    Private Const STEPS As String = "<NumTemperatures>2</NumTemperatures><NumAverages>3</NumAverages><WaitBetweenReadings_sec>0.05</WaitBetweenReadings_sec>"

    ''' <summary>
    ''' Starts a run of the given ini elements with the device file plus extra lines, and the CAN
    ''' and tables logs in its home.
    ''' </summary>
    Private Function Start(ByVal run As ScriptedRuns.Run, ByVal elements As String, ByVal deviceLines As String, Optional ByVal extraEnv As String = Nothing) As Diagnostics.Process
        Dim deviceFile As String = Path.Combine(run.Home, "device.txt")
        File.WriteAllText(deviceFile, device & deviceLines)
        Dim env As New Dictionary(Of String, String) From {{"QDCAN_DEVICE", deviceFile}, {"QDCAN_LOG", Path.Combine(run.Home, "can.log")}, {"QDTABLES_LOG", Path.Combine(run.Home, "tables.log")}}
        If extraEnv IsNot Nothing Then env(extraEnv.Split("="c)(0)) = extraEnv.Split("="c)(1)
        run.Process = StartThermCal(run.Home, WriteIni(run.Home, "ini.xml", elements), {"Next", "Next", "Next", "Next"}, env)
        Return run.Process
    End Function

    Public Sub New()
        ' The shipped real-run ini, with no pause on its texts
        Dim shipped As XDocument = XDocument.Load(RepoFile(Path.Combine("006_ThermCal", "ini", "ThermCalReal.xml")))
        shipped.Root.Element("MinTextDisplayTime_sec").Value = "0"
        Start(Full, String.Concat(shipped.Root.Elements()), "")

        ' A TVer of a table from a CFG file, with an MR table from the database
        Dim cfg As String = Path.Combine(Files.Home, "T9.cfg")
        File.WriteAllText(cfg, "Table 0 2,2,2,#0400,400,1.8,1.8;" & vbCrLf & "Table_ID 0 ""OLD""")
        Directory.CreateDirectory(Path.Combine(Files.Home, "db"))
        File.WriteAllText(Path.Combine(Files.Home, "db", "MR-REF-2D.tab"), String.Join(vbLf, "INFO,TableID:MR-REF", "INFO,Table_Type:2D", "INFO,Temperature_Data_Interpolation:2", _
            "INFO,Field_Data_Interpolation:3", "[Data]", "2, 0, 0", "20, 0, 0", "2, 90000, 0.01", "20, 90000, 0"))
        Start(Files, Ini("TVer", "", "T9", "<CFGFileInfo><FileName>" & cfg & "</FileName></CFGFileInfo><TVerSetup><PerformSetup>true</PerformSetup><GetTableFromCFGFile>true</GetTableFromCFGFile>" _
            & "<SendTableToTCM>true</SendTableToTCM><GetMRTableFromDatabase>true</GetMRTableFromDatabase><DatabaseMRTableID>MR-REF</DatabaseMRTableID><SendMRTableToTCM>true</SendMRTableToTCM>" _
            & "<VerifyMRTableIsOn>true</VerifyMRTableIsOn></TVerSetup><PostTVerOperations><SendTableToDatabase>true</SendTableToDatabase></PostTVerOperations>" _
            & "<TVerDataSource><Source>MultiVuDiagTemperature</Source><ApplyTableInSoftware>true</ApplyTableInSoftware></TVerDataSource>"), "")

        Start(NotProcessed, Ini("TCal", "", "NP1", "<CFGFileInfo><FileName>" & cfg & "</FileName></CFGFileInfo>" _
            & "<TCalSetup><PerformSetup>true</PerformSetup><GetTableFromCFGFile>true</GetTableFromCFGFile><SendTableToTCM>true</SendTableToTCM></TCalSetup>"), "3 6800 9 0" & vbLf)
        Start(MRTableOn, Ini("TCal", "", "MO1", "<TCalSetup><PerformSetup>true</PerformSetup><VerifyMRTableIsOff>true</VerifyMRTableIsOff></TCalSetup>"), "")
        ' The MRCal check runs at 300 K, where the TCM reads 310 K
        Start(CheckFails, Ini("MRCal", "", "CK1", "<MRCalDataSource><Source>TCMTemperature</Source></MRCalDataSource>"), "3 6011 4 310" & vbLf)
        Start(Denied, "<ServiceList><string>QDMultiVuServer</string></ServiceList>" _
            & Ini("TVer", "<StopServicesForPostVerificationOperations>true</StopServicesForPostVerificationOperations>", "SD1", ""), "", "SERVICES_DENIED=1")

        ' The TCM resistance rises by one ohm every 100 ms, rewritten into the device file
        Dim p As Diagnostics.Process = Start(Drift, Ini("TCal", "", "DR1", "<TCalDataSource><Source>TCMResistance</Source></TCalDataSource>"), "")
        Dim deviceFile As String = Path.Combine(Drift.Home, "device.txt")
        Threading.Tasks.Task.Run(Sub()
                                     Dim ohms As Integer = 1500
                                     Do Until p.HasExited
                                         File.WriteAllText(deviceFile & ".new", device & "3 6122 1 " & ohms & vbLf)
                                         File.Replace(deviceFile & ".new", deviceFile, Nothing)
                                         ohms += 1
                                         Threading.Thread.Sleep(100)
                                     Loop
                                 End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        KillLeftOvers(Full.Process, Files.Process, NotProcessed.Process, MRTableOn.Process, CheckFails.Process, Drift.Process, Denied.Process)
    End Sub

    ''' <summary>
    ''' One procedure, quick, of one thermometer with a configured serial number.
    ''' </summary>
    Private Shared Function Ini(ByVal procedure As String, ByVal procedureElements As String, ByVal sn As String, ByVal thermometerElements As String) As String
        Return QUICK & "<" & procedure & "><RunProcedure>true</RunProcedure>" & STEPS & procedureElements & "</" & procedure & "><CalTherm1><Enabled>true</Enabled>" _
            & "<SerialNumberInfo><SerialNumber>" & sn & "</SerialNumber><Source>Config</Source></SerialNumberInfo>" & thermometerElements & "</CalTherm1>"
    End Function
End Class

''' <summary>
''' The real calibration path: readings, stability, setups, post-verification operations and
''' services, on the device file and the tables stand-in.
''' </summary>
Public Class RealRunTests
    Implements IClassFixture(Of RealRuns)

    Private ReadOnly runs As RealRuns

    Public Sub New(ByVal runs As RealRuns)
        Me.runs = runs
    End Sub

    ''' <summary>
    ''' The run's end, its exit code checked, and its log.
    ''' </summary>
    Private Shared Function Ended(ByVal run As ScriptedRuns.Run, ByVal timeoutSec As Integer) As String
        Assert.Equal(0, WaitExit(run.Process, timeoutSec))
        Return run.Log()
    End Function

    Private Shared Function Lines(ByVal run As ScriptedRuns.Run, ByVal name As String) As String()
        Return File.ReadAllLines(Path.Combine(run.Home, name))
    End Function

    <Fact>
    Public Sub TheProceduresWaitForStableReadingsAndAverageThemIntoDataTablesAndReports()
        Dim log As String = Ended(runs.Full, 240)
        Assert.Contains("Ref stability ratio=0.000", log)
        Assert.DoesNotContain("Timed out", log)
        Assert.Contains("Magneto-resistance calibration" & vbNewLine & vbNewLine & "Checking for valid thermometer readings.", log)
        Assert.Contains("The calibration process is complete." & vbNewLine & vbNewLine _
                        & "Thermometer X12345 passed Temperature Verification. The largest error is 0.00 %", log)
        Assert.Contains("Thermometer X12345 passed MR Verification. The largest error is 0.00 %", log)

        ' Comment, time, reference T, field, Therm1 T, Therm2 T, Therm 1 R, Therm 2 R, errors
        Dim folder As String = runs.Full.Folder()
        Dim rows = File.ReadAllLines(Directory.GetFiles(folder, "*.dat").Single()).Select(Function(l) l.Split(","c)).Where(Function(c) c.Length = 10 And c(0) = "").ToList()
        ' TCal: the resistance is the diagnostic thermometer's reading; TVer: through the table
        Assert.Equal({"400", "400"}, {rows(0)(2), rows(0)(6)})
        Assert.Equal({"1.8", "0"}, {rows(2)(2), rows(2)(3)})
        Assert.Equal(1.8, CDbl(rows(2)(4)), 5)
        ' MRCal, 16 K and 90000 Oe: the TCM's temperature
        Assert.Equal({"16", "90000", CDbl(CSng(300.4)).ToString("R")}, rows(5).Skip(2).Take(3))
        Assert.Equal(12, rows.Count)
        For Each f As String In {"X12345.tab", "X12345.cfg", "X12345-2D.tab", "X12345-2D.cfg"}
            Assert.True(File.Exists(Path.Combine(folder, f)), f)
        Next
    End Sub

    <Fact>
    Public Sub AReadingThatKeepsDriftingTimesOutAndIsTakenAnyway()
        KillWhen(runs.Drift.Process, Function() runs.Drift.Log().Contains("Taking data anyway."), "the stability timeout", 90)
        Assert.Matches("DR1 stability ratio=\d+\.\d+, tau=", runs.Drift.Log())
        Assert.Contains("Timed out waiting for stable readings at 400.00 K. Taking data anyway.", runs.Drift.Log())
    End Sub

    <Fact>
    Public Sub MRCalStopsWhenACalibrationThermometerDisagreesWithTheReference()
        Dim log As String = Ended(runs.CheckFails, 90)
        Assert.Contains("Thermometer CK1 reading is out of tolerance." & vbNewLine & "Reference thermometer: 300.00000 K." & vbNewLine & "CK1 thermometer: 310.00000 K.", log)
        Assert.DoesNotContain("Going to", log)
    End Sub

    <Fact>
    Public Sub SetupsAndPostVerificationOperationsReachTheModulesAndTheDatabase()
        Ended(runs.Full, 240)
        Dim can() As String = Lines(runs.Full, "can.log")
        ' TCal: TCM bridge and its PDO, the field PDO, the TTO bridges
        For Each w As String In {"write 3 6102 3 10000", "write 3 6102 2 4", "write 3 1801 1 643", "write 3 1400 1 390", "write 3 1400 2 254", "write 23 6001 8 10", "write 23 6000 1 2"}
            Assert.Contains(w, can)
        Next
        ' Only the MRVer setup asks whether the MR table is on
        Assert.Equal(1, can.Count(Function(l) l = "write 3 6802 1 1"))
        ' SROM writes: the module goes pre-operational, then the commit with the module's token
        Assert.Equal(2, can.Count(Function(l) l = "preoperational 3"))
        Assert.Equal(2, can.Count(Function(l) l = "write 3 2051 8 5309"))
        ' RAM for TVer, SROM after TVer, RAM again for MRCal (from the database), MR RAM, MR SROM
        Assert.Equal({"WriteCalTableToModuleRAM node=3 table=1 id=X12345 points=4", "WriteCalTableToModuleSROM node=3 srom=2 section=Both id=X12345 points=4",
                      "WriteCalTableToModuleRAM node=3 table=1 id=X12345 points=4", "WriteMRCalTableToModuleRAM node=3 table=1 id=X12345 points=8",
                      "WriteMRCalTableToModuleSROM node=3 srom=2 section=Both id=X12345 points=8"}, Lines(runs.Full, "tables.log"))
        Assert.Equal({"X12345-2D.tab", "X12345.tab"}, Directory.GetFiles(Path.Combine(runs.Full.Home, "db")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))

        ' A table from a CFG file and an MR table from the database, sent to the TCM
        Assert.Contains("Thermometer T9 passed Temperature Verification.", Ended(runs.Files, 120))
        Assert.Equal({"WriteCalTableToModuleRAM node=3 table=1 id=T9 points=2", "WriteMRCalTableToModuleRAM node=3 table=1 id=MR-REF points=4"}, Lines(runs.Files, "tables.log"))
        Assert.Contains("write 3 6802 1 1", Lines(runs.Files, "can.log"))
        Assert.True(File.Exists(Path.Combine(runs.Files.Home, "db", "T9.tab")))
    End Sub

    <Fact>
    Public Sub SetupsStopOnATableNeverProcessedAndOnAnMRTableThatMustBeOff()
        Assert.Contains("TCM on node 3 failed to process table within 10 seconds.", Ended(runs.NotProcessed, 90))
        Assert.Contains("The MR table of thermometer MO1 is on, but it must be off.", Ended(runs.MRTableOn, 90))
    End Sub

    <Fact>
    Public Sub TheSerialNumberIsTheTableIDTheTcmReports()
        Ended(runs.Full, 240)
        Assert.StartsWith("X12345_", Path.GetFileName(runs.Full.Folder()))
        Assert.Equal("write 3 6800 1 1", Lines(runs.Full, "can.log").First(Function(l) l.StartsWith("write")))
    End Sub

    <Fact>
    Public Sub ServicesStopForThePostVerificationOperationsAndAccessDeniedSaysSo()
        Dim log As String = Ended(runs.Full, 240)
        Assert.Matches("Stopping services and then performing post-verification operations\.[\s\S]*Starting services\.[\s\S]*" _
                       & "Waiting for near or stable temperature status to indicate that temperature service is running\.[\s\S]*Magneto-resistance calibration", log)
        Assert.Contains("ThermCal needs adminstrator access to stop services. Turn off UAC or run both MultiVu and ThermCal as administrator.", Ended(runs.Denied, 90))
    End Sub

End Class

''' <summary>
''' The classes the real run keeps its data, tables and SROM with, called in this process.
''' </summary>
Public Class RealRunPartsTests

    ''' <summary>
    ''' Numbers written and read under a culture whose decimal separator is a comma keep their
    ''' point: the data file's rows, a table's .tab file and config string, and a CFG file's points.
    ''' </summary>
    <Fact>
    Public Sub FilesAndTablesKeepTheirNumbersUnderACommaCulture()
        Dim folder As String = NewFolder()
        Dim was As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim dat As New MultiVuDataFile
            dat.AddColumn("T (K)")
            dat.CreateFileAndWriteHeader(Path.Combine(folder, "d.dat"), "t")
            dat.SetValue("T (K)", 1.5)
            dat.WriteData()
            Dim lines() As String = File.ReadAllLines(Path.Combine(folder, "d.dat"))
            Assert.Equal(4, lines.Single(Function(l) l.StartsWith("FILEOPENTIME")).Split(","c).Length)
            Assert.Matches("^,\d+(\.\d+)?,1\.5$", lines.Last())

            ' A table whose y column comes first
            Dim dt As New DataTable
            dt.Columns.Add("y", GetType(Double))
            dt.Columns.Add("x", GetType(Double))
            dt.Rows.Add(20.5, 2.5)
            dt.Rows.Add(10.5, 1.5)
            Using t As New QDTable(QDTable.TTableFunc.Linear, QDTable.TTableFunc.Linear, dt, "T1")
                Assert.Equal("Table 20 0 0 #0 1.5,10.5,2.5,20.5", t.ToConfigString())
                t.SaveTabFile(Path.Combine(folder, "t.tab"))
            End Using
            Using t As New QDTable(Path.Combine(folder, "t.tab"))
                Assert.Equal({1.5, 10.5, 2.5, 20.5}, t.TableData.Rows.Cast(Of DataRow).SelectMany(Function(r) {CDbl(r("x")), CDbl(r("y"))}))
            End Using

            File.WriteAllText(Path.Combine(folder, "t.cfg"), "Table 0 0,0,0,#01.5,2.5,3.5,4.5;")
            Assert.Equal(3.0!, New QDTablesDLL.Table(Path.Combine(folder, "t.cfg")).Temperature(2.0!))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = was
        End Try
    End Sub

    <Fact>
    Public Sub AnSromFileKeepsAValueWithColonsAndEqualsSigns()
        Dim srom As New QDSROM.SROMFile(New Collection, "P1")
        srom.ReadSROMFromBuffer({"SROM#1", "[Header]", "Note=STR:a:b=c"})
        Assert.Contains("Note=STR:a:b=c" & vbCrLf, srom.ToSROMFileString())
    End Sub

    ''' <summary>
    ''' With no DoEvents delegate and off the UI thread, a status stuck at busy ends the wait after
    ''' its 10 s.
    ''' </summary>
    <Fact>
    Public Sub AnSromStuckBusyFailsAfterItsTimeoutWithoutDoEvents()
        Dim device As String = Path.Combine(NewFolder(), "device.txt")
        File.WriteAllText(device, "3 2050 3 1" & vbLf)
        Dim srom As QDSROM.SROMComm = QDSROM.SROMComm.Instance()
        Dim doEvents = srom.MyDoEventsMethod
        Dim wasDevice As String = Environment.GetEnvironmentVariable("QDCAN_DEVICE")
        Environment.SetEnvironmentVariable("QDCAN_DEVICE", device)
        srom.MyDoEventsMethod = Nothing
        Try
            Dim commit As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub() srom.commitCurrentlySelectedSROM(3))
            Dim ex As AggregateException = Assert.Throws(Of AggregateException)(Function() commit.Wait(30000))
            Assert.Equal("Failed to get ready status from SROM.", Assert.IsType(Of QDSROM.SROMException)(ex.InnerException).Message)
        Finally
            srom.MyDoEventsMethod = doEvents
            Environment.SetEnvironmentVariable("QDCAN_DEVICE", wasDevice)
        End Try
    End Sub

End Class
