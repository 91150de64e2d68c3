Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Runs a program's form on a UI thread of its own, with Application.Run as the program does, so
''' that its state machine can block in its own loops while the test acts on it through Invoke.
''' </summary>
Public Class FormRunner
    Public Form As Form
    Public ReadOnly Closed As New ManualResetEvent(False)
    Public Failure As Exception

    Public Sub New(ByVal create As Func(Of Form))
        Dim ready As New ManualResetEvent(False)
        Dim t As New Thread(Sub()
                                Try
                                    Form = create()
                                    AddHandler Form.HandleCreated, Sub() ready.Set()
                                    Application.Run(Form)
                                Catch ex As Exception
                                    Failure = ex
                                Finally
                                    ready.Set()
                                    Closed.Set()
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        If Not ready.WaitOne(30000) Then Throw New TimeoutException("The form did not start.")
    End Sub

    ''' <summary>
    ''' Runs f on the form's thread and returns its result; fails when the thread pumps no messages
    ''' for 60 s.
    ''' </summary>
    Public Function Read(Of T)(ByVal f As Func(Of T)) As T
        Dim pending As IAsyncResult = Form.BeginInvoke(f)
        If Not pending.AsyncWaitHandle.WaitOne(60000) Then Throw New TimeoutException("The form's thread does not answer.")
        Return CType(Form.EndInvoke(pending), T)
    End Function

    ''' <summary>
    ''' Posts a to the form's thread without waiting, since a click may open a modal dialog.
    ''' </summary>
    Public Sub Act(ByVal a As Action)
        Form.BeginInvoke(a)
    End Sub

    ''' <summary>
    ''' Waits until cond, read on the form's thread, is true.
    ''' </summary>
    Public Sub WaitFor(ByVal cond As Func(Of Boolean), ByVal what As String, Optional ByVal timeoutSec As Double = 30)
        Dim limit As Date = Now.AddSeconds(timeoutSec)
        Do
            If Closed.WaitOne(0) Then Throw New InvalidOperationException("The form closed while waiting for " & what & ".", Failure)
            If Read(cond) Then Return
            If Now > limit Then Throw New TimeoutException("Timed out waiting for " & what & ".")
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' Waits for an open dialog titled title and clicks its button labelled buttonText.
    ''' </summary>
    Public Sub ClickDialogButton(ByVal title As String, ByVal buttonText As String, Optional ByVal timeoutSec As Double = 30)
        Dim dialog As Form = Nothing
        WaitFor(Function()
                    dialog = Nothing
                    For Each f As Form In Application.OpenForms
                        If f IsNot Form And f.Text = title Then dialog = f
                    Next
                    Return dialog IsNot Nothing
                End Function, "the dialog '" & title & "'", timeoutSec)
        Act(Sub() FindButton(dialog, buttonText).PerformClick())
    End Sub

    Private Shared Function FindButton(ByVal parent As Control, ByVal text As String) As Button
        For Each c As Control In parent.Controls
            If TypeOf c Is Button AndAlso c.Text.Replace("&", "") = text Then Return CType(c, Button)
            Dim b As Button = FindButton(c, text)
            If b IsNot Nothing Then Return b
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Waits for the program to end its message loop.
    ''' </summary>
    Public Sub WaitClosed(Optional ByVal timeoutSec As Double = 30)
        If Not Closed.WaitOne(CInt(timeoutSec * 1000)) Then Throw New TimeoutException("The form did not close.")
    End Sub
End Class
