' Stand-in for the Windows service manager (System.ServiceProcess.ServiceController; Mono's throws
' NotImplementedException). Every service starts Running; Stop and Start change its state, shared
' by all controllers of the same name in the process. With SERVICES_DENIED=1, Stop and Start throw
' InvalidOperationException with an inner Win32Exception(5), access denied. With SERVICES_STOPPED=1
' every service starts Stopped, as after the user has stopped them.

Imports System.Collections.Generic

Namespace Global.System.ServiceProcess

    ''' <summary>
    ''' State of a service, with the Windows values.
    ''' </summary>
    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    ''' <summary>
    ''' One service. Status is the state as of creation or the last Refresh, as in .NET.
    ''' </summary>
    Public Class ServiceController

        Private Const ERROR_ACCESS_DENIED As Integer = 5

        Private Shared ReadOnly States As New Dictionary(Of String, ServiceControllerStatus)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly iName As String
        Private iStatus As ServiceControllerStatus

        Public Sub New(ByVal name As String)
            iName = name
            Refresh()
        End Sub

        Public ReadOnly Property ServiceName() As String
            Get
                Return iName
            End Get
        End Property

        Public ReadOnly Property Status() As ServiceControllerStatus
            Get
                Return iStatus
            End Get
        End Property

        ''' <summary>
        ''' Reads the service's current state into Status.
        ''' </summary>
        Public Sub Refresh()
            SyncLock States
                If Not States.TryGetValue(iName, iStatus) Then
                    iStatus = If(Environment.GetEnvironmentVariable("SERVICES_STOPPED") = "1", ServiceControllerStatus.Stopped, ServiceControllerStatus.Running)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Stops the service (Status shows it after Refresh).
        ''' </summary>
        Public Sub [Stop]()
            SetState(ServiceControllerStatus.Stopped)
        End Sub

        ''' <summary>
        ''' Starts the service (Status shows it after Refresh).
        ''' </summary>
        Public Sub Start()
            SetState(ServiceControllerStatus.Running)
        End Sub

        Private Sub SetState(ByVal state As ServiceControllerStatus)
            If Environment.GetEnvironmentVariable("SERVICES_DENIED") = "1" Then
                Throw New InvalidOperationException("Cannot open " & iName & " service on computer '.'.",
                                                    New ComponentModel.Win32Exception(ERROR_ACCESS_DENIED))
            End If
            SyncLock States
                States(iName) = state
            End SyncLock
        End Sub

    End Class

End Namespace
