''' <summary>
''' One run of WarmSystemTest as the program runs it: MainFrm's default instance (the one
''' ImpedanceFlowForm reaches as MainFrm) on a UI thread of its own, on a copy of
''' stubs/devices/WarmSystemTest.txt with the test's own lines after it, the CAN log in a file of
''' its own and the three DynaCool services stopped.
''' </summary>
Public Class BenchRun
    Public Shared ReadOnly Services() As String = {"DynacoolTempCtrl", "DynacoolMagnetCtrl", "DynacoolCryostatCtrl"}
    Public ReadOnly Device As String = Path.GetTempFileName()
    Public ReadOnly LogPath As String = Path.GetTempFileName()
    Public ReadOnly R As FormRunner
    Public ReadOnly F As MainFrm

    Public Sub New(ParamArray ByVal extraLines() As String)
        File.WriteAllText(Device, File.ReadAllText(ShippedDevice()) & String.Join(vbLf, extraLines) & vbLf)
        Environment.SetEnvironmentVariable("QDCAN_DEVICE", Device)
        Environment.SetEnvironmentVariable("QDCAN_LOG", LogPath)
        Environment.SetEnvironmentVariable("SERVICES_DENIED", Nothing)
        ThermCal.QdCan.Instance(True)
        File.WriteAllText(LogPath, "")
        For Each s As String In Services
            Call New ServiceController(s).Stop()
        Next
        R = StartWindow()
        F = CType(R.Form, MainFrm)
    End Sub

    ''' <summary>
    ''' Starts a window of the program on a thread of its own, on the same device.
    ''' </summary>
    Public Function StartWindow() As FormRunner
        Dim runner As New FormRunner(Function() Warm_System_Test.My.MyProject.Forms.MainFrm)
        runner.WaitFor(Function() runner.Form.Visible, "the window")
        Return runner
    End Function

    Private Shared Function ShippedDevice() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(dir.FullName, "stubs", "devices", "WarmSystemTest.txt"))
            dir = dir.Parent
        Loop
        Return Path.Combine(dir.FullName, "stubs", "devices", "WarmSystemTest.txt")
    End Function

    ''' <summary>
    ''' Adds lines to the device file; the stand-in reads it again at its next call.
    ''' </summary>
    Public Sub Steer(ParamArray ByVal lines() As String)
        File.AppendAllText(Device, String.Join(vbLf, lines) & vbLf)
    End Sub

    ''' <summary>
    ''' The CAN log so far, one write or NMT command a line.
    ''' </summary>
    Public Function Log() As List(Of String)
        Using reader As New StreamReader(New FileStream(LogPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return New List(Of String)(reader.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        End Using
    End Function

    Public Function Text(ByVal c As Func(Of Control), Optional ByVal runner As FormRunner = Nothing) As String
        Return If(runner, R).Read(Function() c().Text)
    End Function

    ''' <summary>
    ''' Waits until the label's text starts with start.
    ''' </summary>
    Public Sub WaitText(ByVal c As Func(Of Control), ByVal start As String, Optional ByVal timeoutSec As Double = 60, Optional ByVal runner As FormRunner = Nothing)
        runner = If(runner, R)
        runner.WaitFor(Function() c().Text.StartsWith(start), "'" & start & "'", timeoutSec)
    End Sub

    Public Sub Click(ByVal b As Func(Of ToolStripItem))
        R.Act(Sub() b().PerformClick())
    End Sub

    Public Sub Click(ByVal b As Func(Of Button), Optional ByVal runner As FormRunner = Nothing)
        runner = If(runner, R)
        runner.Act(Sub() b().PerformClick())
    End Sub

    ''' <summary>
    ''' A result row as "measured:success", e.g. "1.2:True".
    ''' </summary>
    Public Function Row(ByVal tr As Func(Of TestReporter), Optional ByVal runner As FormRunner = Nothing) As String
        Return If(runner, R).Read(Function() tr().Measured & ":" & tr().Success.ToString())
    End Function

    ''' <summary>
    ''' Waits for the window's open dialog of type T.
    ''' </summary>
    Public Function Dialog(Of T As Form)(Optional ByVal runner As FormRunner = Nothing) As T
        Dim d As T = Nothing
        runner = If(runner, R)
        runner.WaitFor(Function()
                           d = Application.OpenForms.OfType(Of T).FirstOrDefault()
                           Return d IsNot Nothing AndAlso d.Visible
                       End Function, GetType(T).Name)
        Return d
    End Function

    ''' <summary>
    ''' Ends the program through File > Exit.
    ''' </summary>
    Public Sub Quit(Optional ByVal runner As FormRunner = Nothing)
        runner = If(runner, R)
        runner.Act(Sub() CType(runner.Form, MainFrm).ExitToolStripMenuItem.PerformClick())
        runner.WaitClosed()
    End Sub
End Class
