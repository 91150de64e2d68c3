''' <summary>
''' Runs ReplaceChamber's wizard on the stand-ins and acts on it as the user does. Each test gets
''' its own copy of stubs/devices/ReplaceChamber.txt and its own CAN log, MultiVu at rest at 300 K
''' with a field of 1 T, and the three services running. The wizard's controls are found by name.
''' </summary>
Public MustInherit Class WizardTest
    Implements IDisposable

    Protected Shared ReadOnly DeviceSource As String = FindDeviceFile()
    Protected ReadOnly Device As String = Path.GetTempFileName()
    Protected ReadOnly LogFile As String = Path.GetTempFileName()
    Protected r As FormRunner

    Public Sub New()
        Environment.SetEnvironmentVariable("QDCAN_LOG", Nothing)
        Environment.SetEnvironmentVariable("MULTIVU_DOWN", Nothing)
        Environment.SetEnvironmentVariable("SERVICES_DENIED", Nothing)
        File.Copy(DeviceSource, Device, True)
        Environment.SetEnvironmentVariable("QDCAN_DEVICE", Device)
        QdCan.Instance(True)
        Environment.SetEnvironmentVariable("QDCAN_LOG", LogFile)
        MultiVuApplication.Settles = True
        MultiVuApplication.Temperature = 300.0
        MultiVuApplication.TemperatureStatus = QDInstrumentBase.TemperatureStatus.Stable
        MultiVuApplication.Field = 10000.0
        MultiVuApplication.FieldStatus = QDInstrumentBase.FieldStatus.StableDriven
        For Each name As String In {"DynacoolTempCtrl", "DynacoolMagnetCtrl", "DynacoolCryostatCtrl"}
            Dim service As New ServiceController(name)
            service.Start()
        Next
    End Sub

    Private Shared Function FindDeviceFile() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "stubs", "devices", "ReplaceChamber.txt"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Path.Combine(dir, "stubs", "devices", "ReplaceChamber.txt")
    End Function

    ''' <summary>
    ''' Starts the wizard on its own UI thread and waits for its first screen; or starts the form
    ''' that create makes.
    ''' </summary>
    Protected Sub Start(Optional ByVal create As Func(Of Form) = Nothing)
        r = New FormRunner(If(create, Function() New MainForm))
        If create Is Nothing Then WaitText("This wizard will guide you through the process of replacing")
    End Sub

    Protected Function Ctl(ByVal name As String) As Control
        Return r.Form.Controls.Find(name, True)(0)
    End Function

    ''' <summary>
    ''' The text a control shows now.
    ''' </summary>
    Protected Function Shown(ByVal name As String) As String
        Return r.Read(Function() Ctl(name).Text)
    End Function

    Protected Function IsEnabled(ByVal name As String) As Boolean
        Return r.Read(Function() Ctl(name).Enabled)
    End Function

    Protected Sub Choose(ByVal radio As String)
        r.Act(Sub() CType(Ctl(radio), RadioButton).Checked = True)
    End Sub

    ''' <summary>
    ''' Waits until the control box (the main text by default) shows text.
    ''' </summary>
    Protected Sub WaitText(ByVal text As String, Optional ByVal timeoutSec As Double = 30, Optional ByVal box As String = "tbMain")
        r.WaitFor(Function() Ctl(box).Text.Contains(text), "'" & text & "'", timeoutSec)
    End Sub

    ''' <summary>
    ''' Clicks a button once it is enabled.
    ''' </summary>
    Protected Sub Press(ByVal button As String)
        r.WaitFor(Function() Ctl(button).Enabled, button & " enabled")
        r.Act(Sub() CType(Ctl(button), Button).PerformClick())
    End Sub

    ''' <summary>
    ''' Clicks Next and waits for the screen that shows text.
    ''' </summary>
    Protected Sub NextTo(ByVal text As String, Optional ByVal timeoutSec As Double = 30)
        Press("btnNext")
        WaitText(text, timeoutSec)
    End Sub

    Protected Sub BackTo(ByVal text As String)
        Press("btnBack")
        WaitText(text)
    End Sub

    ''' <summary>
    ''' Goes on from the choice of control through the prompts up to the module-bay screen.
    ''' </summary>
    Protected Sub NextToModuleBay()
        NextTo("Examine the new sample chamber O-ring", 20)
        NextTo("You will need the following items")
        NextTo("Remove the large castle top")
        NextTo("Place a piece of foam")
    End Sub

    ''' <summary>
    ''' The CAN log from line from on.
    ''' </summary>
    Protected Function Log(Optional ByVal from As Integer = 0) As List(Of String)
        Return File.ReadAllLines(LogFile).Skip(from).ToList()
    End Function

    ''' <summary>
    ''' Asserts that lines hold each of expected, in this order.
    ''' </summary>
    Protected Shared Sub AssertInOrder(ByVal lines As List(Of String), ByVal ParamArray expected() As String)
        Dim at As Integer = 0
        For Each line As String In expected
            Dim found As Integer = lines.IndexOf(line, at)
            Assert.True(found >= 0, "'" & line & "' not found in order in:" & vbLf & String.Join(vbLf, lines))
            at = found + 1
        Next
    End Sub

    ''' <summary>
    ''' The safe state that abort and the error screen leave: heater at 0.7, circulation loop sealed.
    ''' </summary>
    Protected Sub AssertSafeState(ByVal from As Integer)
        AssertInOrder(Log(from), "write 5 6053 4 0.7", "write 5 6040 1 0")
    End Sub

    Protected Shared Function ServiceStatus(ByVal name As String) As ServiceControllerStatus
        Return New ServiceController(name).Status
    End Function

    ''' <summary>
    ''' Ends a wizard that a failed test left running, so that it does not act on the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If r IsNot Nothing AndAlso Not r.Closed.WaitOne(0) Then
            Try
                r.Act(Sub() CType(Ctl("btnAbort"), Button).PerformClick())
                r.ClickDialogButton("Abort?", "OK", 3)
            Catch ex As Exception
            End Try
            Try
                r.Act(Sub() CType(Ctl("btnNext"), Button).PerformClick())
                r.WaitClosed(10)
            Catch ex As Exception
            End Try
        End If
        Environment.SetEnvironmentVariable("QDCAN_LOG", Nothing)
        File.Delete(Device)
        File.Delete(LogFile)
    End Sub
End Class
