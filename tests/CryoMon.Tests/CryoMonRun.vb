''' <summary>
''' CryoMon as the program starts it: the default instance Mainfrm (the dialogs reach it by that
''' name) on a UI thread of its own, on the device of stubs/devices/CryoMon.txt plus extra lines,
''' writing to a fresh QDCAN_LOG. The pictures it picks are told apart by their resource names.
''' </summary>
Public Class CryoMonRun
    Implements IDisposable

    Public ReadOnly R As FormRunner
    Public ReadOnly F As Mainfrm
    Private Shared ReadOnly TempFiles As New List(Of String)
    Private ReadOnly LogPath As String = TempFile()
    Private LinesSeen As Integer

    Public Sub New(ByVal ParamArray deviceLines() As String)
        UseDevice(deviceLines)
        Environment.SetEnvironmentVariable("QDCAN_LOG", LogPath)
        QdCan.Instance(True)
        TagPictures()
        ' Mono's WindowsFormsSynchronizationContext posts to the first UI thread of the process
        ' only, so the worker's completion, which closing waits for, would never reach a later
        ' test's thread. Without it Application.Run gives each thread a plain context.
        WindowsFormsSynchronizationContext.AutoInstall = False
        R = New FormRunner(Function() Global.CryoMon.My.MyProject.Forms.Mainfrm)
        F = CType(R.Form, Mainfrm)
        R.WaitFor(Function() F.DoneWithFirstReadOfSDOs, "the first pass over the nodes")
        Refresh()
    End Sub

    ''' <summary>
    ''' Points QDCAN_DEVICE at a new file: the shipped device plus lines. Another file is a fresh
    ''' device, read by the worker on its next pass.
    ''' </summary>
    Public Shared Sub UseDevice(ByVal ParamArray lines() As String)
        Dim dir As String = Path.GetDirectoryName(GetType(CryoMonRun).Assembly.Location)
        Do Until File.Exists(Path.Combine(dir, "stubs", "devices", "CryoMon.txt"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Dim device As String = TempFile()
        File.WriteAllLines(device, File.ReadAllLines(Path.Combine(dir, "stubs", "devices", "CryoMon.txt")).Concat(lines))
        Environment.SetEnvironmentVariable("QDCAN_DEVICE", device)
    End Sub

    Private Shared Function TempFile() As String
        TempFiles.Add(Path.GetTempFileName())
        Return TempFiles.Last()
    End Function

    ''' <summary>
    ''' Draws the cache now, as the display timer does.
    ''' </summary>
    Public Sub Refresh()
        R.Read(Function()
                   F.RefreshDisplay()
                   Return True
               End Function)
    End Sub

    Public Function Text(ByVal c As Control) As String
        Return R.Read(Function() c.Text)
    End Function

    ''' <summary>
    ''' Types into a dialog's field.
    ''' </summary>
    Public Sub SetText(ByVal c As Control, ByVal value As String)
        R.Read(Function()
                   c.Text = value
                   Return True
               End Function)
    End Sub

    ''' <summary>
    ''' The resource name of the picture a PictureBox shows.
    ''' </summary>
    Public Function Picture(ByVal p As PictureBox) As String
        Return R.Read(Function() CStr(p.Image.Tag))
    End Function

    ''' <summary>
    ''' Waits until the worker's passes and the display timer have put text into the label.
    ''' </summary>
    Public Sub WaitText(ByVal c As Control, ByVal expected As String)
        R.WaitFor(Function() c.Text = expected, c.Name & " = " & expected)
    End Sub

    ''' <summary>
    ''' Double-clicks a picture of the diagram (posted, since the handler may show a message).
    ''' </summary>
    Public Sub DoubleClick(ByVal c As Control)
        Dim onDoubleClick As MethodInfo = GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance)
        R.Act(Sub() onDoubleClick.Invoke(c, New Object() {EventArgs.Empty}))
    End Sub

    ''' <summary>
    ''' Clicks a menu item, button or link (posted, since it may open a modal dialog).
    ''' </summary>
    Public Sub Click(ByVal item As Object)
        R.Act(Sub()
                  If TypeOf item Is ToolStripItem Then
                      CType(item, ToolStripItem).PerformClick()
                  ElseIf TypeOf item Is Button Then
                      CType(item, Button).PerformClick()
                  Else
                      Dim link As LinkLabel = CType(item, LinkLabel)
                      GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(link, New Object() {New LinkLabelLinkClickedEventArgs(link.Links(0))})
                  End If
              End Sub)
    End Sub

    ''' <summary>
    ''' Waits for a message box titled title, checks its text and clicks its button.
    ''' </summary>
    Public Sub Answer(ByVal title As String, ByVal message As String, ByVal button As String)
        Dim box As Form = WaitForm(Function(x) x.Text = title, "the message '" & message & "'")
        Assert.Equal(message, R.Read(Function() CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))))
        ClickButton(box, button)
        WaitIdle()
    End Sub

    ''' <summary>
    ''' Waits until the UI thread is back in its main message loop, out of every modal dialog: only
    ''' then has the handler that showed the dialog finished (Mono runs posted clicks in the modal
    ''' loop of a closing dialog, and ignores Close while that loop disables the main window).
    ''' </summary>
    Public Sub WaitIdle()
        R.WaitFor(Function() Not New Diagnostics.StackTrace().GetFrames().Any(Function(x) x.GetMethod().Name = "ShowDialog"), "the dialog's caller to go on")
    End Sub

    ''' <summary>
    ''' Types into the password prompt and clicks OK.
    ''' </summary>
    Public Sub EnterPassword(ByVal password As String)
        Dim prompt As Form = WaitForm(Function(x) Controls(x).OfType(Of TextBox).Any(), "the password prompt")
        R.Read(Function()
                   Controls(prompt).OfType(Of TextBox).First().Text = password
                   Return True
               End Function)
        ClickButton(prompt, "OK")
        R.WaitFor(Function() Not prompt.Visible, "the prompt to close")
    End Sub

    ''' <summary>
    ''' Clicks a dialog's button. (Closed message boxes of earlier tests may linger in
    ''' Application.OpenForms under the same title.)
    ''' </summary>
    Public Sub ClickButton(ByVal dialog As Form, ByVal text As String)
        R.Act(Sub() Controls(dialog).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = text).PerformClick())
    End Sub

    ''' <summary>
    ''' Gives the password the code asks for.
    ''' </summary>
    Public Sub AllowControl()
        Click(F.AllowControlToolStripMenuItem)
        EnterPassword("PASSWORD_PLACEHOLDER")
        R.WaitFor(Function() F.SetPointsAllowed, "control allowed")
    End Sub

    ''' <summary>
    ''' Waits for a shown form other than the main one that matches.
    ''' </summary>
    Public Function WaitForm(ByVal match As Func(Of Form, Boolean), ByVal what As String) As Form
        Dim found As Form = Nothing
        R.WaitFor(Function()
                      found = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x IsNot F AndAlso Not x.InvokeRequired AndAlso x.Visible AndAlso match(x))
                      Return found IsNot Nothing
                  End Function, what)
        Return found
    End Function

    Private Shared Function Controls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    ''' <summary>
    ''' The writes and NMT commands logged since the last call.
    ''' </summary>
    Public Function Writes() As String()
        Dim lines() As String = Logged()
        Dim fresh() As String = lines.Skip(LinesSeen).ToArray()
        LinesSeen = lines.Length
        Return fresh
    End Function

    ''' <summary>
    ''' Waits until as many writes as expected are logged (a handler may go on after a message),
    ''' then checks them.
    ''' </summary>
    Public Sub AssertWrites(ByVal ParamArray expected() As String)
        Dim limit As Date = Now.AddSeconds(10)
        Do While Logged().Length - LinesSeen < expected.Length AndAlso Now < limit
            Threading.Thread.Sleep(50)
        Loop
        Assert.Equal(expected, Writes())
    End Sub

    ''' <summary>
    ''' The complete lines of the log but "reset". The log is read sharing write access: Mono
    ''' checks share modes within the process, and the stand-in drops a line it can't append.
    ''' </summary>
    Private Function Logged() As String()
        Dim text As String
        Using reader As New StreamReader(New FileStream(LogPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            text = reader.ReadToEnd()
        End Using
        Return text.Substring(0, text.LastIndexOf(vbLf) + 1).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l <> "reset").ToArray()
    End Function

    ''' <summary>
    ''' Exits through File > Exit and waits for the program to end.
    ''' </summary>
    Public Sub ExitProgram()
        Click(F.ExitToolStripMenuItem)
        R.WaitClosed()
    End Sub

    ''' <summary>
    ''' Closes what a failed test left open (its modal dialogs, then the program), so that no
    ''' window outlives its test, and deletes the device and log files.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For i As Integer = 1 To 10
            If R.Closed.WaitOne(0) Then Exit For
            Try
                R.Act(Sub()
                          For Each x As Form In Application.OpenForms.Cast(Of Form).Where(Function(o) o.Modal AndAlso Not o.InvokeRequired).ToArray()
                              x.Close()
                          Next
                          F.Close()
                      End Sub)
            Catch ex As InvalidOperationException
                Exit For ' closed meanwhile
            End Try
            R.Closed.WaitOne(3000)
        Next
        For Each name As String In TempFiles
            File.Delete(name)
        Next
        TempFiles.Clear()
    End Sub

    ''' <summary>
    ''' Makes My.Resources tag each picture with its name, so a test can tell which one is shown.
    ''' </summary>
    Private Shared Sub TagPictures()
        Dim resources As Type = GetType(Mainfrm).Assembly.GetType("CryoMon.My.Resources.Resources")
        resources.GetField("resourceMan", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, New TaggingResources)
    End Sub

    Private Class TaggingResources
        Inherits ResourceManager

        Public Sub New()
            MyBase.New("CryoMon.Resources", GetType(Mainfrm).Assembly)
        End Sub

        Public Overrides Function GetObject(ByVal name As String, ByVal culture As CultureInfo) As Object
            Dim o As Object = MyBase.GetObject(name, culture)
            If TypeOf o Is Image Then CType(o, Image).Tag = name
            Return o
        End Function
    End Class
End Class
