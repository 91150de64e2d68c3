''' <summary>
''' Class which contains Can SDO data
''' along with a value which can be read or written
''' </summary>
Public Class CanVar
    ''' <summary>
    ''' Address of one SDO plus its access rule. No value is stored here: every CanValue access goes
    ''' to QdCan.
    ''' </summary>
    Protected iNodeId As Integer
    Protected iIndex As Integer
    Protected iSubIndex As Byte
    Protected iCanVarType As TCanType
    Protected iCanAttr As TCanAttr

    Sub New(ByVal nodeid As Integer, ByVal index As Integer, ByVal subindex As Byte, ByVal CanVarType As TCanType, Optional ByVal CanAttr As TCanAttr = TCanAttr.WhoCares)
        iNodeId = nodeid
        iIndex = index
        iSubIndex = subindex
        iCanVarType = CanVarType
        iCanAttr = CanAttr
    End Sub


    Function Description() As String
        ' Node is shown in decimal, index and subindex in hex. For example, node 10, index &H2000,
        ' subindex 1 gives "SDO(node=10):2000,1".
        Return (String.Format("SDO(node={0:d}):{1:x},{2:x}", iNodeId, iIndex, iSubIndex))

    End Function

    Property CanValue() As Object
        Get
            ' Only write-only entries refuse reads. RO and WhoCares both read from the bus on
            ' every Get.
            If iCanAttr = TCanAttr.WO Then
                Throw New ApplicationException("Cannot Read a Write-only SDO " & Description())


            End If
            Dim can As QdCan = QdCan.Instance
            Return (can.ReadSDO(iNodeId, iIndex, iSubIndex, iCanVarType))

        End Get
        Set(ByVal value As Object)
            ' Only read-only entries refuse writes, so WhoCares is treated as read/write.
            If iCanAttr = TCanAttr.RO Then
                Throw New ApplicationException("Cannot Write a Read-only SDO " & Description())


            End If
            Dim can As QdCan = QdCan.Instance
            can.WriteSDO(iNodeId, iIndex, iSubIndex, value, iCanVarType)

        End Set

    End Property

    Public ReadOnly Property Attr() As TCanAttr
        Get
            Return (iCanAttr)

        End Get
    End Property

    Public ReadOnly Property NodeID() As Integer
        Get
            Return (iNodeId)

        End Get

    End Property


End Class


''' <summary>
''' Dictionary of SDOname key which yields a canvar
''' </summary>
Public Class CanVarList
    Protected SDOList As Hashtable


    Public Sub New()

        SDOList = New Hashtable

    End Sub

    ''' <summary>
    ''' Add a new SDO
    ''' </summary>
    ''' <param name="SDOName">Unique key</param>
    ''' <param name="nodeid">Node number (usually 10 or 20)</param>
    ''' <param name="index">SDO index (all but last 2 digits)</param>
    ''' <param name="subindex">SDO subindex (last two digits)</param>
    ''' <param name="CanVarType">Type of SDO</param>
    ''' <param name="CanAttr">Is SDO read-only, write only, or read/write</param>
    Public Sub Add(ByVal SDOName As String, ByVal nodeid As Integer, ByVal index As Integer, ByVal subindex As Byte, ByVal CanVarType As TCanType, Optional ByVal CanAttr As TCanAttr = TCanAttr.WhoCares)
        ' A repeated name only shows a message. The first definition stays and the new one is
        ' dropped.
        Try
            SDOList.Add(SDOName, New CanVar(nodeid, index, subindex, CanVarType, CanAttr))
        Catch ex As ArgumentException
            MessageBox.Show("Duplicate SDO Name in CanVarList")
        End Try

    End Sub

    ''' <summary>
    ''' Get a reference for an SDO indexed by its SDOName
    ''' </summary>
    ''' <param name="IName">unique key for SDO</param>
    ''' <returns>Reference to a canvar object</returns>
    Public Function NamedItem(ByVal IName As String) As CanVar

        ' An unknown name yields Nothing, so a following CanValue access fails with a null
        ' reference.
        Return (SDOList.Item(IName))

    End Function


    Function GetSDOHashTable() As Hashtable


        ' Returns the live table, not a copy, so readers built from it see later Add and Clear
        ' calls.
        Return SDOList

    End Function

    Sub Clear()
        SDOList.Clear()

    End Sub

End Class


''' <summary>
''' Class to cache and read CanVarLists
''' </summary>
Public Class CanVarReader
    Protected CanList As CanVarList
    Protected SDODefinitions As Hashtable ' definitions of SDOs with canvar values
    Protected CanCache As Hashtable ' copy of SDO values, returns value for a key


    Sub New(ByVal pCanList As CanVarList)
        CanList = pCanList
        CanCache = New Hashtable

        ' Keys are shared with the list, but the cache is filled only here. SDOs added later
        ' appear in SDOKeys, yet ReadIntoCache returns False for them.
        SDODefinitions = pCanList.GetSDOHashTable

        Dim SDOName As String
        Dim i As IEnumerator = SDODefinitions.Keys.GetEnumerator
        'init CanCache
        While i.MoveNext
            SDOName = i.Current
            ' Every entry holds Nothing until its first successful read.
            CanCache.Add(SDOName, Nothing)
        End While


    End Sub

    ''' <summary>
    ''' go read all variables in the list
    ''' </summary>
    Sub ReadAll()
        ' Write-only entries are skipped by ReadIntoCache. A bus exception stops the loop part way
        ' through.
        For Each SDOName As String In SDOKeys()
            ReadIntoCache(SDOName)

        Next

    End Sub

    ''' <summary>
    ''' Go read a value into the cache
    ''' </summary>
    ''' <param name="SDOName">unique key for SDO</param>
    ''' <param name="NodeIDToMatch">optional value - use to restrict read to SDOs on a specific node</param>
    Function ReadIntoCache(ByVal SDOName As String, Optional ByVal NodeIDToMatch As Integer = 0) As Boolean

        Dim stp As New Stopwatch

        If CanCache.Contains(SDOName) Then
            Dim SDOVar As CanVar = CanList.NamedItem(SDOName)


            ' check is not write-only
            If SDOVar.Attr <> TCanAttr.WO Then
                ' is nodeid not restricted?
                If NodeIDToMatch = 0 Or NodeIDToMatch = SDOVar.NodeID Then
                    ' If the bus read throws, the exception propagates and the previous cached
                    ' value stays.
                    CanCache(SDOName) = SDOVar.CanValue
                    Return True
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Return last value read for key
    ''' </summary>
    ''' <param name="SDOName">unique SDO key</param>
    ''' <returns>value from cache or nothing</returns>
    Function GetLastValue(ByVal SDOName As String) As Object

        ' No bus access here. Nothing means either an unknown name or a value never read.
        If CanCache.Contains(SDOName) Then
            Return CanCache(SDOName)

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Return current value read
    ''' </summary>
    ''' <param name="SDOName">Unique SDO Name</param>
    ''' <returns>Value from cache or nothing</returns>
    ''' <remarks>Execute a read before returning</remarks>
    Function GetCurrentValue(ByVal SDOName As String) As Object

        ' The result is ignored, so write-only or unknown names fall back to the cached value or
        ' Nothing.
        ReadIntoCache(SDOName)
        If CanCache.Contains(SDOName) Then
            Return CanCache(SDOName)

        End If

        Return Nothing

    End Function


    ''' <summary>
    ''' Return list of SDO names
    ''' </summary>
    ''' <returns>collection of keys for CanList which the canvarreader can potentially read</returns>
    Function SDOKeys() As ICollection

        Return SDODefinitions.Keys
    End Function

End Class
