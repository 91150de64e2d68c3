''' <summary>
''' One CAN node the monitor reads, and whether it answered the last time it was asked.
''' </summary>
Public Class CANNode

    ''' <summary>
    ''' CANopen device type entry (index 1000, subindex 0), which every node has.
    ''' </summary>
    Private Const DEVICE_TYPE_INDEX As Integer = &H1000

    Private iNodeId As Integer
    Private bOnline As Boolean

    ''' <summary>
    ''' online is the state reported until the first RefreshOnlineStatus.
    ''' </summary>
    Sub New(ByVal nodeId As Integer, ByVal online As Boolean)
        iNodeId = nodeId
        bOnline = online
    End Sub

    Public ReadOnly Property NodeID() As Integer
        Get
            Return (iNodeId)
        End Get
    End Property

    ''' <summary>
    ''' Written by the worker thread through RefreshOnlineStatus and read by the display timer.
    ''' </summary>
    Public ReadOnly Property Online() As Boolean
        Get
            Return (bOnline)
        End Get
    End Property

    ''' <summary>
    ''' Asks the node for its device type. A node that answers is online; a CANException means it
    ''' is not on the bus.
    ''' </summary>
    Public Sub RefreshOnlineStatus()
        Try
            QdCan.Instance().ReadSDO(iNodeId, DEVICE_TYPE_INDEX, 0, TCanType.U32)
            bOnline = True
        Catch ex As CANException
            bOnline = False
        End Try
    End Sub

End Class
