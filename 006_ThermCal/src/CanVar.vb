' Wraps single CAN SDO entries, each identified by node, index and subindex, together with a value
' type and an access attribute. Reads and writes of CanValue go through the shared QdCan instance,
' after the attribute check has rejected reading a write-only entry or writing a read-only one.
' CanVarList keeps these objects under names.
Imports QDInstrumentBase
''' <summary>
''' basic stuff. A simple CAN SDO variable
''' </summary>
Class CanVar

    Protected iNodeId As Integer
    Protected iIndex As Integer
    Protected iSubIndex As Byte
    Protected iCanVarType As TCanType
    Protected iCanAttr As TCanAttr

    Public Sub New(ByVal nodeid As Integer, ByVal index As Integer, ByVal subindex As Byte, ByVal CanVarType As TCanType, Optional ByVal CanAttr As TCanAttr = TCanAttr.WhoCares)
        iNodeId = nodeid
        iIndex = index
        iSubIndex = subindex
        iCanVarType = CanVarType
        iCanAttr = CanAttr
    End Sub

    Public Function Description() As String
        ' Index and subindex are printed in lowercase hex without a prefix; for example, node 5,
        ' index 0x2000 and subindex 1 give SDO(node=5):2000,1.
        Return String.Format("SDO(node={0:d}):{1:x},{2:x}", iNodeId, iIndex, iSubIndex)
    End Function

    ''' <summary>
    ''' Generic Boxed reader and writer
    ''' </summary>
    Public Property CanValue() As Object
        Get
            ' The default attribute, WhoCares, passes both checks.
            If (iCanAttr = TCanAttr.WO) Then Throw New ApplicationException("Cannot Read a Write-only SDO " & Description())
            Dim qdc As QdCan = QdCan.Instance(False)
            Return qdc.ReadSDO(iNodeId, iIndex, iSubIndex, iCanVarType, 0)
        End Get
        Set(ByVal value As Object)
            If (iCanAttr = TCanAttr.RO) Then Throw New ApplicationException("Cannot Write a Read-only SDO " & Description())
            Dim qdc As QdCan = QdCan.Instance(False)
            qdc.WriteSDO(iNodeId, iIndex, iSubIndex, value, iCanVarType)
        End Set
    End Property

    Public ReadOnly Property Attr() As TCanAttr
        Get
            Attr = iCanAttr
        End Get
    End Property

    Public ReadOnly Property NodeID() As Integer
        Get
            NodeID = iNodeId
        End Get
    End Property
End Class

''' <summary>
''' A named list of CanVars. AddAndReturnCanVar hands back the new CanVar, so callers can keep it
''' in a field.
''' </summary>
Class CanVarList
    Protected SDOList As New Hashtable

    Public Function AddAndReturnCanVar(ByVal SDOName As String, ByVal nodeid As Integer, ByVal index As Integer, ByVal subindex As Byte, ByVal CanVarType As TCanType, Optional ByVal CanAttr As TCanAttr = TCanAttr.WhoCares) As CanVar
        Dim cv As New CanVar(nodeid, index, subindex, CanVarType, CanAttr)
        ' Hashtable.Add throws ArgumentException when the name is already present, so each name
        ' can be added only once.
        SDOList.Add(SDOName, cv)
        Return cv
    End Function

    Sub Clear()
        SDOList.Clear()
    End Sub
End Class
