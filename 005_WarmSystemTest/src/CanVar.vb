''' <summary>
''' Describes one CAN SDO (node, index, subindex, data type and access attribute) and routes every
''' read or write of its value through QdCan.Instance, refusing reads of write-only and writes of
''' read-only entries with an ApplicationException. CanVarList keeps these objects in a Hashtable
''' keyed by name. CanVarReader takes that same Hashtable object, not a copy, and seeds a cache with
''' one empty entry for each name present at construction. It then fills the cache from live reads.
''' Names added to the list after the reader is built appear in SDOKeys but are not cached, so
''' ReadIntoCache returns False for them.
''' </summary>
Public Class CanVar
    Protected iNodeId As Integer
    Protected iIndex As Integer
    Protected iSubIndex As Byte
    Protected iCanVarType As TCanType
    Protected iCanAttr As TCanAttr


    Public Sub New(nodeid As Integer, _
                     index As Integer, _
                     subindex As Byte, _
                     CanVarType As TCanType, _
                     Optional CanAttr As TCanAttr = TCanAttr.WhoCares)


        iNodeId = nodeid
        iIndex = index
        iSubIndex = subindex
        iCanVarType = CanVarType
        iCanAttr = CanAttr

    End Sub
    Public Function Description() As String
        ' The node is printed in decimal and the index and subindex in hex, so node 5, index
        ' &H2000, subindex 3 gives "SDO(node=5):2000,3".
        Return String.Format("SDO(node={0:d}):{1:x},{2:x}", iNodeId, iIndex, iSubIndex)
    End Function
    Public Property CanValue() As Object
        Get

            ' Every Get is a live device read; nothing is cached at this level.
            If iCanAttr = TCanAttr.WO Then
                Throw New System.ApplicationException("Cannot Read a Write-only SDO " + Description())

            End If


            Return QdCan.Instance.ReadSDO(iNodeId, iIndex, iSubIndex, iCanVarType)

        End Get
        Set(value As Object)

            If iCanAttr = TCanAttr.RO Then
                Throw New System.ApplicationException("Cannot Write a Read-only SDO " + Description())


            End If

            QdCan.Instance.WriteSDO(iNodeId, iIndex, iSubIndex, value, iCanVarType)

        End Set
    End Property
    Public ReadOnly Property Attr() As TCanAttr
        Get
            Return iCanAttr
        End Get
    End Property

    Public ReadOnly Property NodeID() As Integer
        Get
            Return iNodeId
        End Get
    End Property
End Class

Public Class CanVarList
    ''' <summary>
    ''' Names are keys under the default Hashtable comparer, so lookups are case-sensitive.
    ''' </summary>
    Protected SDOList As New Hashtable
    Public Sub New()

    End Sub

    Public Sub Add(SDOName As String, _
                    nodeid As Integer, _
                    index As Integer, _
                    subindex As Byte, _
                    CanVarType As TCanType, _
                    Optional CanAttr As TCanAttr = TCanAttr.WhoCares)
        Try

            ' Hashtable.Add throws ArgumentException on a repeated name; the first definition
            ' stays and the user only sees a message box.
            SDOList.Add(SDOName, New CanVar(nodeid, index, subindex, CanVarType, CanAttr))

        Catch ex As ArgumentException
            MessageBox.Show("Duplicate SDO Name in CanVarList")

        End Try


    End Sub
    Public Function NamedItem(ByVal IName As String) As CanVar
        ' An unknown name gives Nothing, so a chained .CanValue on the result throws
        ' NullReferenceException.
        Return SDOList(IName)
    End Function
    Public Function GetSDOHashTable() As Hashtable
        Return SDOList
    End Function
    Public Sub Clear()
        SDOList.Clear()
    End Sub
End Class

Public Class CanVarReader
    Protected CanList As CanVarList
    Protected SDODefinitions As Hashtable

    Protected CanCache As Hashtable

    Public Sub New(pCanList As CanVarList)
        CanList = pCanList
        CanCache = New Hashtable
        ' This shares the list's own table, so later additions to the list show up in SDOKeys.
        SDODefinitions = pCanList.GetSDOHashTable()
        For Each SDOName As String In SDODefinitions.Keys
            CanCache.Add(SDOName, Nothing)

        Next

    End Sub
    Public Function SDOKeys() As ICollection
        Return SDODefinitions.Keys
    End Function

    'Read every SDO and store it in the cache
    Public Sub ReadAll()
        For Each SDOName As String In SDOKeys()
            ReadIntoCache(SDOName)
        Next
    End Sub


    ' look up the SDO value by name
    ' read CAN value from device and put into cache
    ' return success or failure
    Public Function ReadIntoCache(ByVal SDOName As String, Optional NodeIDToMatch As Integer = 0) As Boolean

        If CanCache.Contains(SDOName) Then
            Dim TheSDO As CanVar = CanList.NamedItem(SDOName)
            ' A NodeIDToMatch of 0 means any node. For example, 5 skips an SDO on node 3 and
            ' returns False.
            If TheSDO.Attr <> TCanAttr.WO AndAlso (NodeIDToMatch = 0 Or NodeIDToMatch = TheSDO.NodeID) Then

                ' If the read throws, the exception propagates and the cached value is left as it
                ' was.
                CanCache.Item(SDOName) = TheSDO.CanValue
                Return True
            End If


        End If



        ' This is reached for a name absent from the cache, a write-only SDO, or a node mismatch.
        Return False
    End Function


    ' Look up the SDO value in the cache and return the value.
    ' This is fast but it may not be fresh
    Public Function GetLastValue(ByVal SDOName As String) As Object

        If CanCache.Contains(SDOName) Then
            ' This stays Nothing until a successful ReadIntoCache for the name.
            Return CanCache.Item(SDOName)
        End If

        Return Nothing

    End Function

    'Get the current value of the RAM register designated by SDOName
    Public Function GetCurrentValue(ByVal SDOName As String) As Object
        ' The Boolean result is ignored, so a failed or skipped read returns the older cached
        ' value, which may be Nothing.
        ReadIntoCache(SDOName)
        If CanCache.Contains(SDOName) Then
            Return CanCache.Item(SDOName)
        End If

        Return Nothing

    End Function

End Class
