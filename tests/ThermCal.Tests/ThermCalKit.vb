''' <summary>
''' What the ThermCal tests share: ini files written from a few CalibrationData elements,
''' ThermCal.exe run as a process with a home folder of its own (its new calibrations go to
''' ~/QDLogs/ThermCal), and file dialogs answered in this process.
''' </summary>
Friend Module ThermCalKit

    ''' <summary>
    ''' The test run's folder in the temp folder; those of earlier runs that have ended go.
    ''' </summary>
    Private ReadOnly Root As String = MakeRoot()

    Private Function MakeRoot() As String
        For Each d As String In Directory.GetDirectories(Path.GetTempPath(), "thermcal-tests-*")
            Try
                Process.GetProcessById(CInt(d.Substring(d.LastIndexOf("-"c) + 1)))
            Catch ex As ArgumentException
                Directory.Delete(d, True)
            End Try
        Next
        Return Path.Combine(Path.GetTempPath(), "thermcal-tests-" & Process.GetCurrentProcess().Id)
    End Function

    ''' <summary>
    ''' A new empty folder in the test run's folder.
    ''' </summary>
    Function NewFolder() As String
        Dim d As String = Path.Combine(Root, Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' A file of the repository, found from the test assembly's folder.
    ''' </summary>
    Function RepoFile(ByVal relative As String) As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(d, "Program.sln"))
            d = Path.GetDirectoryName(d.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Path.Combine(d, relative)
    End Function

    ''' <summary>
    ''' Writes an ini holding the given CalibrationData elements; the rest keep their defaults.
    ''' </summary>
    Function WriteIni(ByVal folder As String, ByVal name As String, ByVal elements As String) As String
        Dim f As String = Path.Combine(folder, name)
        File.WriteAllText(f, "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<CalibrationData>" & vbLf & elements & vbLf & "</CalibrationData>" & vbLf)
        Return f
    End Function

    ''' <summary>
    ''' ThermCal.exe started with HOME set to home and the given environment; the GUI script lines
    ''' become a -GUIFile: in home.
    ''' </summary>
    Function StartThermCal(ByVal home As String, ByVal ini As String, ByVal script() As String, Optional ByVal env As Dictionary(Of String, String) = Nothing) As Process
        Dim gui As String = Path.Combine(home, "script.txt")
        File.WriteAllLines(gui, script)
        Dim exe As String = GetType(MainFrm).Assembly.Location
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ ""-IniFile:" & ini & """ ""-GUIFile:" & gui & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables("HOME") = home
        psi.EnvironmentVariables("QDTABLES_DB") = Path.Combine(home, "db")
        If env IsNot Nothing Then
            For Each kv As KeyValuePair(Of String, String) In env
                psi.EnvironmentVariables(kv.Key) = kv.Value
            Next
        End If
        Dim p As Process = Process.Start(psi)
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        Return p
    End Function

    ''' <summary>
    ''' Waits for the process to end by itself; kills it and fails after timeoutSec.
    ''' </summary>
    Function WaitExit(ByVal p As Process, ByVal timeoutSec As Integer) As Integer
        If Not p.WaitForExit(timeoutSec * 1000) Then
            p.Kill()
            Throw New TimeoutException("ThermCal did not exit within " & timeoutSec & " s.")
        End If
        Return p.ExitCode
    End Function

    ''' <summary>
    ''' Waits until cond holds, then kills the process: for runs checked before their end.
    ''' </summary>
    Sub KillWhen(ByVal p As Process, ByVal cond As Func(Of Boolean), ByVal what As String, ByVal timeoutSec As Integer)
        Dim limit As Date = Now.AddSeconds(timeoutSec)
        Try
            Do Until cond()
                If p.HasExited Then Throw New InvalidOperationException("ThermCal exited before " & what & ".")
                If Now > limit Then Throw New TimeoutException("Timed out waiting for " & what & ".")
                Threading.Thread.Sleep(200)
            Loop
        Finally
            If Not p.HasExited Then p.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Kills what is still running of the given runs (a run whose test was not run waits forever).
    ''' </summary>
    Sub KillLeftOvers(ByVal ParamArray processes() As Process)
        For Each p As Process In processes
            If p IsNot Nothing AndAlso Not p.HasExited Then
                p.Kill()
                p.WaitForExit(5000)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The one calibration folder of a run under home (Nothing while there is none).
    ''' </summary>
    Function OutputFolder(ByVal home As String) As String
        Dim base As String = Path.Combine(home, "QDLogs", "ThermCal")
        If Not Directory.Exists(base) Then Return Nothing
        Return Directory.GetDirectories(base).SingleOrDefault()
    End Function

    ''' <summary>
    ''' The text log of a calibration folder: every screen text of the run ("" while there is none).
    ''' </summary>
    Function LogText(ByVal folder As String) As String
        If folder Is Nothing Then Return ""
        Dim logs = Directory.GetFiles(folder, "*.txt")
        If logs.Length = 0 Then Return ""
        Using r As New StreamReader(New FileStream(logs(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return r.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Answers the open file dialog titled title with the file's full path.
    ''' </summary>
    Sub ChooseFile(ByVal r As FormRunner, ByVal title As String, ByVal file As String)
        Dim dialog As Form = Nothing
        r.WaitFor(Function()
                      dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = title)
                      Return dialog IsNot Nothing
                  End Function, "the dialog '" & title & "'")
        ' Mono's dialog opens in the folder it last used, and refuses every name while that folder
        ' is gone; its places bar first goes to the home folder, which is always there.
        r.Act(Sub()
                  Dim places As Control = dialog.Controls.Cast(Of Control).Single(Function(c) c.GetType().Name = "PopupButtonPanel")
                  Dim home As Control = places.Controls.Cast(Of Control).Single(Function(c) c.Text = "Personal")
                  GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(home, {EventArgs.Empty})
                  dialog.Controls.OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                  dialog.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Open").PerformClick()
              End Sub)
        r.WaitFor(Function() Not dialog.Visible, "the dialog '" & title & "' to take " & file)
    End Sub

    ''' <summary>
    ''' Starts MainFrm in this process and loads file through Browse...
    ''' </summary>
    Function BrowseTo(ByVal file As String) As FormRunner
        Dim r As New FormRunner(Function() New MainFrm)
        Dim f As MainFrm = CType(r.Form, MainFrm)
        r.WaitFor(Function() f.btnBrowse.Visible, "the ini prompt")
        r.Act(Sub() f.btnBrowse.PerformClick())
        ChooseFile(r, "Open XML Calibration Configuration File", file)
        Return r
    End Function

    ''' <summary>
    ''' Waits for the state's screen and clicks Next once it is enabled.
    ''' </summary>
    Sub NextOn(ByVal r As FormRunner, ByVal state As String)
        Dim f As MainFrm = CType(r.Form, MainFrm)
        r.WaitFor(Function() f.tbState.Text = state And f.btnNext.Enabled, state)
        r.Act(Sub() f.btnNext.PerformClick())
    End Sub

    ''' <summary>
    ''' Abort, confirmed, and the program's end.
    ''' </summary>
    Sub AbortAndClose(ByVal r As FormRunner)
        r.Act(Sub() CType(r.Form, MainFrm).btnAbort.PerformClick())
        r.ClickDialogButton("Abort?", "OK")
        r.WaitClosed()
    End Sub

End Module
