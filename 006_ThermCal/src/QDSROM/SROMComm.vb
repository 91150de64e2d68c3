' Reads, writes, deletes and clears keyed values in the numbered SROMs of a CAN node, and stores
' point tables as sets of keys, all through SDO reads and writes on objects 8272, 8273 and 8274.
' Each public method stores the node in the shared nodeID field, selects the SROM, places a
' "Section:Key" name on the node, and then reads or writes the key's type and value. Before every
' access, pollUntilReady waits until bit 0 of status object 8272 sub 3 clears, or a 10 s timer
' trips. Changes take effect only after commitSROMChanges sends a freshly read authorization token
' and the node reports "Success" or an empty status.
Option Explicit On

Imports System.Threading
Imports QdCan.CAN
Imports QdCan

Namespace QDSROM
    ''' <summary>
    ''' Lazily created single instance; every method shares the nodeID and timer state below, so
    ''' calls for different nodes must not overlap.
    ''' </summary>
    Class SROMComm
        ''' <summary>
        ''' Created on the first Instance call and returned by every later call.
        ''' </summary>
        Private Shared ThisInstance As SROMComm
        ''' <summary>
        ''' Node targeted by all private helpers; each public entry point sets it before its first
        ''' SDO access.
        ''' </summary>
        Private nodeID As Int64

        ' Handle to DoEvents in used application to allow the code here to be re-entered as needed.
        Public MyDoEventsMethod As QdCan.MyDoEventsDelegate

        ''' <summary>
        ''' Timeout for pollUntilReady; its Elapsed handler sets loopTimerDone.
        ''' </summary>
        Private WithEvents loopTimer As System.Timers.Timer
        ''' <summary>
        ''' Set by the Elapsed handler and cleared at the start of each poll; the poll loop treats
        ''' it as the timeout signal.
        ''' </summary>
        Private loopTimerDone As Boolean

        ''' <summary>
        ''' Builds the instance with no DoEvents delegate and an idle timer; callers may assign
        ''' MyDoEventsMethod afterwards.
        ''' </summary>
        Public Shared Function Instance() As SROMComm

            If ThisInstance Is Nothing Then
                ThisInstance = New SROMComm
                ThisInstance.MyDoEventsMethod = Nothing
                ThisInstance.loopTimer = New System.Timers.Timer
                ThisInstance.loopTimerDone = False
            End If

            Return ThisInstance

        End Function

        ''' <summary>
        ''' Sends the key name and waits for the node to be ready, then reads the key type from 8273
        ''' sub 3 and the value from the 8274 subindex for that type.
        ''' </summary>
        Public Function readSROMKey(ByVal node As Int64, ByVal SROMNumber As Int32, ByVal keyNameToFind As String) As Object
            Dim qdc As QdCan

            qdc = QdCan.Instance(False)

            nodeID = node

            selectSROM(SROMNumber)
            writeKeyName(keyNameToFind)

            pollUntilReady()
            Try
                ' When the type read back compares equal to Nothing, the key is reported as absent
                ' and Nothing is returned instead of a value.
                If qdc.ReadSDO(node, 8273, 3, TCanType.U8, 0) <> Nothing Then
                    Dim keyType As TKeyType = readKeyType()
                    Dim keyValue As Object = readKeyValue(keyType)

                    Return keyValue
                Else
                    Return Nothing ' Not found in SROM
                End If
            Catch ex As CANException
                Throw New SROMException("Failed to read key type.")
            End Try

        End Function

        ''' <summary>
        ''' Deletes the key if it exists, then commits whether or not anything was deleted.
        ''' </summary>
        Public Sub deleteSROMKey(ByVal node As Int64, ByVal SROMNumber As Int32, ByVal keyNameToDelete As String)

            Dim qdc As QdCan
            nodeID = node
            qdc = QdCan.Instance(False)

            selectSROM(SROMNumber)

            quickDeleteSROMKey(keyNameToDelete)

            ' A token is read again for the commit, separate from the one quickDeleteSROMKey used
            ' for the delete.
            commitSROMChanges(getAuthToken())
        End Sub

        ''' <summary>
        ''' Returns True when the key existed and a delete was requested, False when the node
        ''' reports -1 for the named key.
        ''' </summary>
        Private Function quickDeleteSROMKey(ByVal keyName As String) As Boolean
            Dim qdc As QdCan

            qdc = QdCan.Instance(False)

            writeKeyName(keyName)
            pollUntilReady()

            Try
                ' After a key name is written, sub 1 reads -1 when no such key exists; any other
                ' value means the key is present.
                If qdc.ReadSDO(nodeID, 8273, 1, TCanType.S16, 0) <> -1 Then
                    deleteCurrentKey(getAuthToken())
                    Return True
                Else
                    Return False
                End If
            Catch ex As CANException
                Throw New SROMException("Failed to delete SROM key.")
            End Try

        End Function

        ''' <summary>
        ''' Creates or overwrites one key without committing; callers batch several writes and
        ''' commit once.
        ''' </summary>
        Private Sub quickWriteSROMKey(ByVal keyNameToWrite As String, ByVal keyType As TKeyType, ByVal keyData As Object)
            Dim qdc As QdCan

            qdc = QdCan.Instance(False)


            writeKeyName(keyNameToWrite)
            pollUntilReady()

            Try
                ' An existing key may only be rewritten with its current type; a new key (sub 1 =
                ' -1) accepts any type.
                If qdc.ReadSDO(nodeID, 8273, 1, TCanType.S16, 0) <> -1 Then
                    If qdc.ReadSDO(nodeID, 8273, 3, TCanType.U8, 0) <> keyType Then
                        Throw New SROMException("Error: SROM object trying to change type of key " & keyNameToWrite & ".")
                    End If
                End If
            Catch ex As CANException
                Throw New SROMException("Error reading SROM key type.")
            End Try

            ' The type is written before the value so the node uses the right 8274 subindex for
            ' the data that follows.
            writeKeyType(keyType)

            ' HEX data goes through the domain path, which sends a length first; every other type
            ' goes through writeKeyValue, which rejects HEX.
            If keyType = TKeyType.HEX Then
                writeDomainKeyValue(CType(keyData, Byte()))
            Else
                writeKeyValue(keyData, keyType)
            End If
        End Sub

        ''' <summary>
        ''' Passing commitChanges = False leaves the write pending so several keys can be committed
        ''' together with commitCurrentlySelectedSROM.
        ''' </summary>
        Public Sub writeSROMKey(ByVal node As Int64, ByVal SROMNumber As Int32, ByVal keyNameToWrite As String, ByVal keyType As TKeyType, ByVal keyData As Object, Optional ByVal commitChanges As Boolean = True)
            Dim qdc As QdCan

            nodeID = node

            qdc = QdCan.Instance(False)

            selectSROM(SROMNumber)
            quickWriteSROMKey(keyNameToWrite, keyType, keyData)
            If commitChanges Then
                commitSROMChanges(getAuthToken())
            End If
        End Sub

        ''' <summary>
        ''' SROMNumber 0 means every SROM on the node; any other number clears just that one.
        ''' </summary>
        Public Sub ClearSROM(ByVal node As Int64, ByVal SROMNumber As Int32)
            Dim numSROMs As Int32
            Dim qdc As QdCan
            Dim i As Int32

            nodeID = node

            qdc = QdCan.Instance(False)

            If SROMNumber = 0 Then
                Try
                    numSROMs = CInt(qdc.ReadSDO(nodeID, 8272, 1, TCanType.U8, 0))
                Catch ex As CANException
                    Throw New SROMException("Error reading number of SROMs.")
                End Try

                ' Each SROM is cleared and committed on its own; for example, with 8272 sub 1
                ' reading 3, SROMs 1, 2 and 3 are each cleared and then committed in turn.
                For i = 1 To numSROMs
                    quickClearSROM(i)
                    commitSROMChanges(getAuthToken())
                Next
            Else
                quickClearSROM(SROMNumber)
                commitSROMChanges(getAuthToken())
            End If
        End Sub

        ''' <summary>
        ''' Commits whatever pending writes the node holds for the SROM already selected, without
        ''' selecting one.
        ''' </summary>
        Public Sub commitCurrentlySelectedSROM(ByVal node As Int16)
            nodeID = node
            commitSROMChanges(getAuthToken())
        End Sub

        ''' <summary>
        ''' Writes an authorization token to 8273 sub 7; the clear only becomes permanent after the
        ''' caller commits.
        ''' </summary>
        Private Sub quickClearSROM(ByVal SROMNumber As Int32)
            Dim qdc As QdCan
            qdc = QdCan.Instance(False)
            selectSROM(SROMNumber)
            pollUntilReady()
            Try
                qdc.WriteSDO(CInt(nodeID), 8273, 7, getAuthToken(), TCanType.U32)
            Catch ex As CANException
                Throw New SROMException("Error clearing SROM.")
            End Try
        End Sub

        ''' <summary>
        ''' Stores a table as header keys, then data chunks T1, T2, ... of up to 8 points (64 bytes)
        ''' each, then an end marker, and commits once at the end.
        ''' </summary>
        Public Sub writeQDTable(ByVal node As Int64, ByVal SROMNumber As Int32, ByVal tableSectionName As String, ByRef tableToWrite As QDTable)
            ' Write the table to the given section of the SROM.

            Dim numberOfPtsInTable As Int32
            Dim ptIndex As Int32
            Dim byteIndex As Int32
            Dim qtbIndex As Int32

            Dim domainKeyData(63) As Byte
            Dim qdc As QdCan
            qdc = QdCan.Instance(False)
            nodeID = node

            numberOfPtsInTable = tableToWrite.TableData.Rows.Count

            selectSROM(SROMNumber)

            ' Header keys sit in the same section as the chunks, so readSROMTableFromKeyList can
            ' find them all with one section read.
            quickWriteSROMKey(tableSectionName & ":TableID", TKeyType.STR, tableToWrite.TableId)
            quickWriteSROMKey(tableSectionName & ":QTBKey", TKeyType.STR, "Data")
            quickWriteSROMKey(tableSectionName & ":QTBasc", TKeyType.STR, tableToWrite.StrPrefix)
            quickWriteSROMKey(tableSectionName & ":PreFun", TKeyType.U8, tableToWrite.PreFunc)
            quickWriteSROMKey(tableSectionName & ":PostFun", TKeyType.U8, tableToWrite.PostFunc)
            ' The point count stored here lets the reader work out how many T chunks to fetch and
            ' where the last one stops.
            quickWriteSROMKey(tableSectionName & ":Num", TKeyType.U16, numberOfPtsInTable)

            byteIndex = 0
            ptIndex = 1
            qtbIndex = 1
            Dim finalSend As Boolean = False
            ' Short tables get a buffer sized to their points; for example, 3 points give
            ' ReDim(23), which is 24 bytes, and 0 points give an empty array with no T keys
            ' written.
            If (numberOfPtsInTable < 8) Then
                ReDim domainKeyData(numberOfPtsInTable * 8 - 1)
            End If
            For Each pt As DataRow In tableToWrite.TableData.Rows
                ' Each coordinate is a Single whose bytes are reversed from host order, 4 bytes
                ' for x then 4 for y, so each point takes 8 bytes; the reader reverses them back.
                Array.Copy(BitConverter.GetBytes(CSng(pt.Item("x"))).Reverse.ToArray, 0, domainKeyData, byteIndex, 4)
                byteIndex += 4
                Array.Copy(BitConverter.GetBytes(CSng(pt.Item("y"))).Reverse.ToArray, 0, domainKeyData, byteIndex, 4)
                byteIndex += 4
                finalSend = True
                ' A full 64-byte buffer (8 points) is written at once as the next T key.
                If byteIndex > 63 Then
                    quickWriteSROMKey(tableSectionName & ":T" & qtbIndex.ToString, TKeyType.HEX, domainKeyData)
                    byteIndex = 0
                    qtbIndex += 1
                    finalSend = False
                    ' The buffer is shrunk to fit the points left; for example, with 10 points,
                    ' after point 8 it becomes (10 - 8) * 8 = 16 bytes, and points 9 and 10 fill
                    ' it.
                    If numberOfPtsInTable - ptIndex < 8 Then
                        ReDim domainKeyData((numberOfPtsInTable - ptIndex) * 8 - 1)
                    End If
                End If
                ptIndex += 1
            Next
            ' Flushes a partly filled last chunk; for the 10-point case this writes T2 with 16
            ' bytes, while for exactly 16 points nothing is left and no T3 is written.
            If finalSend Then
                quickWriteSROMKey(tableSectionName & ":T" & qtbIndex.ToString, TKeyType.HEX, domainKeyData)

            End If
            ' End marker key with value 1, written after all chunks.
            quickWriteSROMKey(tableSectionName & ":QTBend", TKeyType.U8, 1)


            commitSROMChanges(getAuthToken())
        End Sub

        ''' <summary>
        ''' Throws when no key in the SROM belongs to the section; otherwise reads that section's
        ''' keys and rebuilds the table.
        ''' </summary>
        Public Function readSROMTable(ByVal node As Int64, ByVal SROMNumber As Int32, ByVal tableSectionName As String) As QDTable
            ' Reads the QDTable stored in the given section of the SROM.

            nodeID = node

            If Not GoToSection(SROMNumber, tableSectionName) Then
                Throw New SROMException("Table " & tableSectionName & " not found.")
            End If

            Return readSROMTableFromKeyList(ReadAllKeysInCurrentSection())
        End Function

        ''' <summary>
        ''' Any ArgumentException raised while reading the keys or building the table makes this
        ''' return Nothing instead of throwing.
        ''' </summary>
        Public Function readSROMTableFromKeyList(ByRef tblKeys As SROMKeyList) As QDTable
            ' Builds a QDTable from the keys of one SROM section.

            Dim qdRow As DataRow
            Dim qdTable As QDTable

            ' Temp holder for data being read from SROM.
            Dim byteValue(255) As Byte

            Dim byteIndex As Int32
            Dim qtbIndex As Int32

            Dim numberOfPtsInTable As Int32
            Dim numPTBsInTable As Int32
            Dim preFun As Int32
            Dim postFun As Int32

            Dim tblSect As String
            Dim structTableId As String
            Try

                ' The section name comes from item 1 of the list, so the list is expected to hold
                ' keys of a single section.
                Dim k As SROMKey = CType(tblKeys.keyList(1), SROMKey)
                tblSect = k.Section

                structTableId = CStr(tblKeys.NamedItem(tblSect, "TableID").Data)

                preFun = CInt(tblKeys.NamedItem(tblSect, "PreFun").Data)
                postFun = CInt(tblKeys.NamedItem(tblSect, "PostFun").Data)
                numberOfPtsInTable = CInt(tblKeys.NamedItem(tblSect, "Num").Data)

                Dim structTableData As DataTable = QDTable.EmptyDataTableWithQDTableColumns

                ' Chunk count is the point count divided by 8, rounded up; for example, Num = 10
                ' gives 10 \ 8 = 1, and since 8 < 10 it becomes 2.
                numPTBsInTable = numberOfPtsInTable \ 8

                If (8 * numPTBsInTable) < numberOfPtsInTable Then
                    numPTBsInTable += 1
                End If

                ' Each chunk holds up to 8 points of 8 bytes; point n of a chunk starts at byte (n
                ' - 1) * 8, with y 4 bytes after x.
                For qtbIndex = 1 To (numPTBsInTable)
                    byteValue = CType(tblKeys.NamedItem(tblSect, "T" & qtbIndex.ToString).Data, Byte())
                    byteIndex = 1
                    Do
                        qdRow = structTableData.NewRow
                        qdRow("x") = BitConverter.ToSingle(byteValue.Skip((byteIndex - 1) * 8).Take(4).Reverse.ToArray, 0)
                        qdRow("y") = BitConverter.ToSingle(byteValue.Skip((byteIndex - 1) * 8 + 4).Take(4).Reverse.ToArray, 0)
                        structTableData.Rows.Add(qdRow)
                        ' Stops inside the last chunk once Num rows exist, so a shorter last chunk
                        ' is never read past its points.
                        If structTableData.Rows.Count >= numberOfPtsInTable Then
                            Exit Do
                        End If
                        byteIndex += 1
                    Loop While byteIndex <= 8

                Next
                qdTable = New QDTable(CType(preFun, QDTable.TTableFunc), CType(postFun, QDTable.TTableFunc), structTableData, structTableId, "Table 20")

            Catch ex As ArgumentException
                qdTable = Nothing
            End Try

            Return qdTable

        End Function

        ''' <summary>
        ''' Reads the current selection from 8272 sub 2 first and writes only when it differs.
        ''' </summary>
        Private Sub selectSROM(ByVal SROMNumber As Int32)
            Dim qdc As QdCan
            qdc = QdCan.Instance(False)
            pollUntilReady()
            If qdc.ReadSDO(nodeID, 8272, 2, TCanType.U8, 0) = SROMNumber Then
                Exit Sub
            End If
            Try
                qdc.WriteSDO(CInt(nodeID), 8272, 2, SROMNumber, TCanType.U8)
            Catch ex As CANException
                Throw New SROMException("Error selecting SROM.")
            End Try
        End Sub

        ''' <summary>
        ''' Every key name sent to the node must pass the two checks below; readSROMKey,
        ''' quickWriteSROMKey and quickDeleteSROMKey all reach the node through here.
        ''' </summary>
        Private Sub writeKeyName(ByVal sKeyName As String)
            Dim qdc As QdCan

            ' Check whether sKeyName contains a ":" character.  If not, throw an exception.
            If sKeyName.Split(":"c).Count <> 2 Then
                Throw New SROMException("Illegal key name """ & sKeyName & """. SROM keys are requied to contain exactly one "":"" character.")
            End If

            ' Check the length of section name and key name
            If sKeyName.Split(":"c)(0).Length > 20 Or sKeyName.Split(":"c)(1).Length > 20 Then
                Throw New SROMException("Section or key too long in key """ & sKeyName & """. Max length is 20 characters")
            End If

            qdc = QdCan.Instance(False)

            pollUntilReady()
            Try
                qdc.WriteSDO(CInt(nodeID), 8273, 2, sKeyName, TCanType.STR)
            Catch ex As CANException
                Throw New SROMException("Error writing SROM key name.")
            End Try
        End Sub

        ''' <summary>
        ''' Returns the full "Section:Key" name at the current iteration position.
        ''' </summary>
        Private Function readKeyName() As String
            Dim qdc As QdCan

            qdc = QdCan.Instance(False)

            pollUntilReady()
            Try
                Return CStr(qdc.ReadSDO(nodeID, 8273, 2, TCanType.STR, 0))
            Catch ex As CANException
                Throw New SROMException("Error reading SROM key name.")
            End Try
        End Function

        ''' <summary>
        ''' The raw byte from 8273 sub 3 is cast straight to TKeyType with no range check.
        ''' </summary>
        Private Function readKeyType() As TKeyType
            Dim qdc As QdCan

            qdc = QdCan.Instance(False)
            pollUntilReady()
            Try
                Return CType(qdc.ReadSDO(nodeID, 8273, 3, TCanType.U8, 0), TKeyType)
            Catch ex As CANException
                Throw New SROMException("Error reading SROM key type.")
            End Try
        End Function

        Private Sub writeKeyType(ByVal keyType As TKeyType)
            Dim qdc As QdCan

            qdc = QdCan.Instance(False)
            pollUntilReady()
            Try
                qdc.WriteSDO(CInt(nodeID), 8273, 3, keyType, TCanType.U8)
            Catch ex As CANException
                Throw New SROMException("Error writing SROM key type.")
            End Try
        End Sub

        ''' <summary>
        ''' Each key type has its own subindex of 8274, from 1 for S8 up to 10 for HEX, read with
        ''' the matching CAN type.
        ''' </summary>
        Private Function readKeyValue(ByVal keyType As TKeyType) As Object
            Dim qdc As QdCan
            Dim keyValue As Object

            qdc = QdCan.Instance(False)
            pollUntilReady()
            Try
                Select Case keyType
                    ' An unknown type gives back this text rather than throwing, and any type
                    ' outside the listed cases gives Nothing.
                    Case TKeyType.UNK 'UnknownKeyType
                        keyValue = "Error. Invalid key type."
                    Case TKeyType.S8
                        keyValue = qdc.ReadSDO(nodeID, 8274, 1, TCanType.S8, 0)
                    Case TKeyType.S16
                        keyValue = qdc.ReadSDO(nodeID, 8274, 2, TCanType.S16, 0)
                    Case TKeyType.S32
                        keyValue = qdc.ReadSDO(nodeID, 8274, 3, TCanType.S32, 0)
                    Case TKeyType.U8
                        keyValue = qdc.ReadSDO(nodeID, 8274, 4, TCanType.U8, 0)
                    Case TKeyType.U16
                        keyValue = qdc.ReadSDO(nodeID, 8274, 5, TCanType.U16, 0)
                    Case TKeyType.U32
                        keyValue = qdc.ReadSDO(nodeID, 8274, 6, TCanType.U32, 0)
                    Case TKeyType.FLT
                        keyValue = qdc.ReadSDO(nodeID, 8274, 7, TCanType.F32, 0)
                    Case TKeyType.DBL
                        keyValue = qdc.ReadSDO(nodeID, 8274, 8, TCanType.F64, 0)
                    Case TKeyType.STR
                        keyValue = qdc.ReadSDO(nodeID, 8274, 9, TCanType.STR, 0)
                    Case TKeyType.HEX
                        keyValue = qdc.ReadSDO(nodeID, 8274, 10, TCanType.Bin, 0)
                    Case Else
                        keyValue = Nothing
                End Select
            Catch ex As CANException
                Throw New SROMException("Error reading SROM key value.")
            End Try

            Return keyValue
        End Function

        ''' <summary>
        ''' Uses the same 8274 subindex mapping as readKeyValue; UNK and unlisted types send
        ''' nothing.
        ''' </summary>
        Private Sub writeKeyValue(ByVal keyValue As Object, ByVal keyType As TKeyType)
            Dim qdc As QdCan
            qdc = QdCan.Instance(False)
            pollUntilReady()
            Try
                Select Case keyType
                    Case TKeyType.UNK 'UnknownKeyType
                    Case TKeyType.S8
                        qdc.WriteSDO(CInt(nodeID), 8274, 1, keyValue, TCanType.S8)
                    Case TKeyType.S16
                        qdc.WriteSDO(CInt(nodeID), 8274, 2, keyValue, TCanType.S16)
                    Case TKeyType.S32
                        qdc.WriteSDO(CInt(nodeID), 8274, 3, keyValue, TCanType.S32)
                    Case TKeyType.U8
                        qdc.WriteSDO(CInt(nodeID), 8274, 4, keyValue, TCanType.U8)
                    Case TKeyType.U16
                        qdc.WriteSDO(CInt(nodeID), 8274, 5, keyValue, TCanType.U16)
                    Case TKeyType.U32
                        qdc.WriteSDO(CInt(nodeID), 8274, 6, keyValue, TCanType.U32)
                    Case TKeyType.FLT
                        qdc.WriteSDO(CInt(nodeID), 8274, 7, keyValue, TCanType.F32)
                    Case TKeyType.DBL
                        qdc.WriteSDO(CInt(nodeID), 8274, 8, keyValue, TCanType.F64)
                    Case TKeyType.STR
                        qdc.WriteSDO(CInt(nodeID), 8274, 9, keyValue, TCanType.STR)
                    ' Binary data needs its length sent first, which only writeDomainKeyValue
                    ' does.
                    Case TKeyType.HEX
                        Throw New SROMException("Error! Use writeDomainKeyValue instead of writeKeyValue for domain data")
                    Case Else
                End Select
            Catch ex As CANException
                Throw New SROMException("Error writing SROM key value.")
            End Try
        End Sub

        ''' <summary>
        ''' Sends the byte count to 8273 sub 4, waits for the node to be ready, then sends the bytes
        ''' to 8274 sub 10.
        ''' </summary>
        Private Sub writeDomainKeyValue(ByRef keyValue As Byte())
            Dim qdc As QdCan
            qdc = QdCan.Instance(False)
            Try
                ' The length is the array's element count; for example, a full 64-byte chunk gives
                ' 63 - 0 + 1 = 64.
                qdc.WriteSDO(CInt(nodeID), 8273, 4, UBound(keyValue) - LBound(keyValue) + 1, TCanType.U32)
            Catch ex As CANException
                Throw New SROMException("Error writing SROM domain key size.")
            End Try
            pollUntilReady()
            Try
                qdc.WriteSDO(CInt(nodeID), 8274, 10, keyValue, TCanType.Bin)
            Catch ex As CANException
                Throw New SROMException("Error writing SROM domain key value.")
            End Try
        End Sub

        ''' <summary>
        ''' Each call restarts the 10 s window, so the timeout applies to one wait, not to a whole
        ''' sequence of calls.
        ''' </summary>
        Private Sub pollUntilReady()
            Dim isReady As Byte = CByte(1)
            Dim qdc As QdCan
            qdc = QdCan.Instance(False)
            loopTimerDone = False
            ' The timer raises Elapsed on a thread of its own, so the 10 s timeout trips whether or
            ' not MyDoEventsMethod pumps the message loop.
            loopTimer.Interval = 10000
            loopTimer.Start()
            Try
                isReady = CByte(qdc.ReadSDO(nodeID, 8272, 3, TCanType.U8, 0))
            Catch ex As CANException
                ' suspect we can safely ignore this if there is occaisional timeout
                isReady = 1
            End Try

            ' A failed status read sets isReady to 1, so it counts as still busy and is retried
            ' until the timer trips.
            Dim failed As Boolean = False
            Do
                If loopTimerDone Then
                    failed = True
                    Exit Do
                Else
                    ' Only bit 0 is checked; for example, a status of 3 masks to 1 (keep polling)
                    ' while 2 masks to 0 (ready).
                    isReady = CByte(isReady And CByte(1))
                    If isReady = 0 Then
                        Exit Do
                    End If
                    If MyDoEventsMethod IsNot Nothing Then
                        MyDoEventsMethod()
                    End If
                    ' Polls roughly every 30 ms, with the caller's DoEvents run before each pause.
                    Thread.Sleep(30)
                    Try
                        isReady = CByte(qdc.ReadSDO(nodeID, 8272, 3, TCanType.U8, 0))
                    Catch ex As CANException
                        ' suspect we can safely ignore this if there is occaisional timeout
                        isReady = 1
                    End Try
                End If
            Loop
            ' The timer is stopped on both exits so a late Elapsed cannot set loopTimerDone during
            ' the next poll.
            loopTimer.Stop()
            If failed Then
                Throw New SROMException("Failed to get ready status from SROM.")
            End If
        End Sub

        ''' <summary>
        ''' Stops the timer so it fires once per poll, then sets the flag the poll loop checks.
        ''' </summary>
        Private Sub loopTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles loopTimer.Elapsed
            loopTimer.Stop()
            loopTimerDone = True
        End Sub

        ''' <summary>
        ''' Sends the token to 8273 sub 8, waits for the node to be ready, then reads the status
        ''' text from 8272 sub 4 and throws any text other than "Success" or empty as the exception
        ''' message.
        ''' </summary>
        Private Sub commitSROMChanges(ByVal authToken As Int64)
            Dim errString As String
            Dim qdc As QdCan

            qdc = QdCan.Instance(False)

            pollUntilReady()
            Try
                qdc.WriteSDO(CInt(nodeID), 8273, 8, authToken, TCanType.S32)
            Catch ex As CANException
                Throw New SROMException("Error committing changes to SROM.")
            End Try
            pollUntilReady()
            Try
                errString = CStr(qdc.ReadSDO(nodeID, 8272, 4, TCanType.STR, 0))
            Catch ex As CANException
                Throw New SROMException("Failed to read SROM error status.")
            End Try

            ' Both "Success" and an empty status count as a successful commit.
            If (errString <> "Success" And errString <> "") Then
                Throw New SROMException(errString)
            End If
        End Sub

#Region "Super SROM Functions"

        ''' <summary>
        ''' Read from 8273 sub 5 just before each clear, delete or commit; callers never cache it.
        ''' </summary>
        Private Function getAuthToken() As Int64
            Dim qdc As QdCan

            qdc = QdCan.Instance(False)
            pollUntilReady()
            Try
                Return CType(qdc.ReadSDO(nodeID, 8273, 5, TCanType.S32, 0), Int64)
            Catch ex As CANException
                Throw New SROMException("Error reading authorization token from SROM.")
            End Try
        End Function

        ''' <summary>
        ''' Deletes the key named most recently, once the node accepts the token written to 8273 sub
        ''' 6.
        ''' </summary>
        Private Sub deleteCurrentKey(ByVal authToken As Int64)
            Dim qdc As QdCan
            qdc = QdCan.Instance(False)
            pollUntilReady()
            Try
                qdc.WriteSDO(CInt(nodeID), 8273, 6, authToken, TCanType.S32)
            Catch ex As CANException
                Throw New SROMException("Error writing authorization token to SROM.")
            End Try
        End Sub

        ''' <summary>
        ''' Writing 1 to 8273 sub 1 moves to the next key; SROMNotAtEnd reads the same subindex to
        ''' detect the end.
        ''' </summary>
        Private Sub iterateSROM()
            Dim qdc As QdCan

            qdc = QdCan.Instance(False)
            pollUntilReady()
            Try
                qdc.WriteSDO(CInt(nodeID), 8273, 1, 1, TCanType.S16)
            Catch ex As CANException
                Throw New SROMException("Error iterating SROM key.")
            End Try
        End Sub

        ''' <summary>
        ''' Writing 0 to 8273 sub 1 rewinds iteration to the first key of the selected SROM.
        ''' </summary>
        Private Sub gotoSROMStart()
            Dim qdc As QdCan

            qdc = QdCan.Instance(False)
            pollUntilReady()
            Try
                qdc.WriteSDO(CInt(nodeID), 8273, 1, 0, TCanType.S16)
            Catch ex As CANException
                Throw New SROMException("Error going to start of SROM.")
            End Try
        End Sub

        ''' <summary>
        ''' The end of the SROM shows as -1 on 8273 sub 1, the same value that marks a missing key
        ''' after a name write.
        ''' </summary>
        Private Function SROMNotAtEnd() As Boolean
            Dim qdc As QdCan

            qdc = QdCan.Instance(False)
            Try
                If qdc.ReadSDO(nodeID, 8273, 1, TCanType.S16, 0) = -1 Then
                    Return False
                End If
                Return True
            Catch ex As CANException
                Throw New SROMException("Error testing for end of SROM.")
            End Try
        End Function

        ''' <summary>
        ''' Walks every key from the start, reading each one by name through readSROMKey before
        ''' moving on.
        ''' </summary>
        Public Sub seeAllKeys(ByVal node As Object, ByVal sromNo As Object)
            Dim qdc As QdCan
            Dim keyName As String
            qdc = QdCan.Instance(False)
            nodeID = CLng(node)
            selectSROM(CInt(sromNo))
            gotoSROMStart()
            While (SROMNotAtEnd())
                keyName = readKeyName()
                Dim keyValue As Object = readSROMKey(nodeID, CInt(sromNo), keyName)
                iterateSROM()
            End While
        End Sub
#End Region

        ''' <summary>
        ''' Each pass reads one whole section and leaves the position on the first key of the next
        ''' section, so the loop covers the SROM section by section.
        ''' </summary>
        Public Function ReadAllKeysInSROM(ByVal node As Int64, ByVal SROMNumber As Int32) As SROMKeyList
            Dim keyList As New SROMKeyList(SROMNumber)

            nodeID = node

            selectSROM(SROMNumber)
            gotoSROMStart()
            While (SROMNotAtEnd())
                keyList.Add(ReadAllKeysInCurrentSection())
            End While
            Return keyList
        End Function

        ''' <summary>
        ''' Assumes the name holds a colon; writeKeyName enforces this for names written from here.
        ''' </summary>
        Public Function readCurrentSROMKey() As SROMKey
            Dim cKey As New SROMKey
            Dim tmpKeyName As String

            tmpKeyName = readKeyName()
            cKey.Section = Split(tmpKeyName, ":")(0)
            cKey.KeyName = Split(tmpKeyName, ":")(1)
            cKey.KeyType = readKeyType()
            cKey.Data = readKeyValue(cKey.KeyType)

            Return cKey
        End Function

        ''' <summary>
        ''' Linear scan from the start; on success the position is left on the section's first key,
        ''' otherwise at the end of the SROM.
        ''' </summary>
        Private Function GoToSection(ByVal SROMNumber As Int32, ByVal section As String) As Boolean
            Dim sectionFound As Boolean = False

            selectSROM(SROMNumber)
            gotoSROMStart()
            While (SROMNotAtEnd())
                If Split(readKeyName(), ":")(0) = section Then
                    sectionFound = True
                    Exit While
                End If
                iterateSROM()
            End While

            Return sectionFound
        End Function

        ''' <summary>
        ''' Expects the position to be on a valid key, since the first key is read before any end
        ''' check, and expects a section's keys to be stored next to each other.
        ''' </summary>
        Private Function ReadAllKeysInCurrentSection() As SROMKeyList
            Dim currentKey As SROMKey
            Dim sectionStr As String
            Dim sectionKeys As SROMKeyList = New SROMKeyList

            currentKey = readCurrentSROMKey()
            sectionStr = currentKey.Section

            ' Stops at the first key of another section, leaving the position there so the next
            ' call starts on it.
            While (currentKey.Section = sectionStr)
                sectionKeys.Add(currentKey)
                iterateSROM()
                ' The end check comes after each step forward, so the last section of the SROM
                ' ends the loop without an extra read.
                If Not SROMNotAtEnd() Then
                    Exit While
                End If
                currentKey = readCurrentSROMKey()
            End While

            Return sectionKeys
        End Function

    End Class
End Namespace
