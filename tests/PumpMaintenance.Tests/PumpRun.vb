Imports System.IO
Imports System.ServiceProcess

''' <summary>
''' One run of PumpMaintenance's MainForm as the program runs it (its own UI thread, its buttons and
''' timers), on a copy of stubs/devices/PumpMaintenance.txt or a device of the test's own, with the
''' CAN log in a file of its own, MultiVu at 10 K and 1 T, the services running and every stand-in
''' variable cleared.
''' </summary>
Public Class PumpRun
    Public ReadOnly R As FormRunner
    Public ReadOnly Device As String = Path.GetTempFileName()
    Public ReadOnly LogPath As String = Path.GetTempFileName()

    Public Sub New(Optional ByVal deviceText As String = Nothing)
        If deviceText Is Nothing Then deviceText = File.ReadAllText(ShippedDevice())
        File.WriteAllText(Device, deviceText)
        Environment.SetEnvironmentVariable("QDCAN_DEVICE", Device)
        Environment.SetEnvironmentVariable("QDCAN_LOG", LogPath)
        Environment.SetEnvironmentVariable("MULTIVU_DOWN", Nothing)
        Environment.SetEnvironmentVariable("SERVICES_DENIED", Nothing)
        QdCan.Instance(True)
        For Each service As String In {"DynacoolTempCtrl", "DynacoolMagnetCtrl", "DynacoolCryostatCtrl"}
            Call New ServiceController(service).Start()
        Next
        File.WriteAllText(LogPath, "")
        MultiVuApplication.Settles = True
        MultiVuApplication.Temperature = 10
        MultiVuApplication.TemperatureStatus = 1
        MultiVuApplication.Field = 10000
        MultiVuApplication.FieldStatus = 4
        R = New FormRunner(Function() New MainForm)
        WaitText("This wizard will guide you")
    End Sub

    Private Shared Function ShippedDevice() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(dir.FullName, "stubs", "devices", "PumpMaintenance.txt"))
            dir = dir.Parent
        Loop
        Return Path.Combine(dir.FullName, "stubs", "devices", "PumpMaintenance.txt")
    End Function

    ''' <summary>
    ''' The wizard's control of that name (the controls are 002's WizardForm's).
    ''' </summary>
    Public Function C(ByVal name As String) As Control
        Return R.Form.Controls.Find(name, True)(0)
    End Function

    Public Function Read(ByVal name As String) As String
        Return R.Read(Function() C(name).Text)
    End Function

    Public Function Enabled(ByVal name As String) As Boolean
        Return R.Read(Function() C(name).Enabled)
    End Function

    Public Function Checked(ByVal name As String) As Boolean
        Return R.Read(Function() CType(C(name), RadioButton).Checked)
    End Function

    Public Sub Choose(ByVal name As String)
        R.Act(Sub() CType(C(name), RadioButton).Checked = True)
    End Sub

    ''' <summary>
    ''' Waits for the screen whose main text starts with start.
    ''' </summary>
    Public Sub WaitText(ByVal start As String, Optional ByVal timeoutSec As Double = 30)
        R.WaitFor(Function() C("tbMain").Text.StartsWith(start), "the screen '" & start & "'", timeoutSec)
    End Sub

    ''' <summary>
    ''' Clicks the button once it is enabled.
    ''' </summary>
    Public Sub Click(ByVal name As String)
        R.WaitFor(Function() C(name).Enabled, name & " enabled")
        R.Act(Sub() CType(C(name), Button).PerformClick())
    End Sub

    ''' <summary>
    ''' Clicks the button and waits for the screen whose main text starts with start.
    ''' </summary>
    Public Sub Press(ByVal name As String, ByVal start As String, Optional ByVal timeoutSec As Double = 30)
        Click(name)
        WaitText(start, timeoutSec)
    End Sub

    ''' <summary>
    ''' Appends a line to the device file; the stand-in applies it on its next call.
    ''' </summary>
    Public Sub SetDevice(ByVal line As String)
        File.AppendAllText(Device, line & vbLf)
    End Sub

    ''' <summary>
    ''' A float of the cryostat node 5 as the device holds it.
    ''' </summary>
    Public Shared Function Node5(ByVal index As Integer, ByVal subindex As Integer) As Double
        Return CDbl(QdCan.Instance.ReadSDO(5, index, subindex, TCanType.F32))
    End Function

    Public Function Logged() As String()
        Return File.ReadAllLines(LogPath)
    End Function

    ''' <summary>
    ''' Asserts that the CAN log from line from on holds these lines in this order (others between).
    ''' </summary>
    Public Sub AssertLogged(ByVal from As Integer, ByVal ParamArray lines() As String)
        Dim log() As String = Logged()
        Dim i As Integer = from
        For Each line As String In lines
            Do While i < log.Length AndAlso log(i) <> line
                i += 1
            Loop
            Assert.True(i < log.Length, "'" & line & "' not logged in order after line " & from & ":" & vbLf & String.Join(vbLf, log, from, log.Length - from))
            i += 1
        Next
    End Sub

    Public Shared Function Running(ByVal service As String) As Boolean
        Return New ServiceController(service).Status = ServiceControllerStatus.Running
    End Function
End Class
