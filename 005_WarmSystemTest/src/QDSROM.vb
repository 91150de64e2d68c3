Public Class QDSROM

    Private Shared ThisInstance As QDSROM

#Region "Constructor"
    ''' <summary>
    ''' Lazily creates the one shared instance. nodeID and the timer are shared by all callers, so
    ''' calls on it must not overlap.
    ''' </summary>
    Public Shared Function Instance() As QDSROM
        If ThisInstance Is Nothing Then
            ThisInstance = New QDSROM
            ThisInstance.MyDoEventsMethod = Nothing
            ThisInstance.loopTimer = New Timers.Timer
            ThisInstance.loopTimerDone = False
        End If
        Return ThisInstance
    End Function
#End Region

    Private nodeID As Long

    ' Use these to lock QdCan to invisible batch writes during read or write in case
    ' of a later delete command. Don't want to hog the whole of runtime if anyone wants to watch.
    Public MyDoEventsMethod As QdCan.MyDoEventsDelegate
    Private WithEvents loopTimer As Timers.Timer
    Private loopTimerDone As Boolean

#Region "Individual key functions to allow call-back of information"

    ' Entry point for reading individual SROM keys.
    ' Returns a key of "Undefined" if key cannot be found.
    Public Function readSROMKey(ByVal node As Long, ByVal SROMNumber As Integer, _
                                ByVal keyNameToFind As String) As Object

        Dim canCard As QdCan = QdCan.Instance
        Dim keyType As TKeyType

        ' Every public entry point sets nodeID first, because all the helper methods address the
        ' node through this field.
        nodeID = node
        selectSROM(SROMNumber)
        ' MUST HAPPEN IN THIS ORDER!
        ' Now find key name in SROM
        writeKeyName(keyNameToFind)
        pollUntilReady()

        ' Now have read to end of SROM because of the writeKeyName call. If key is not
        ' present, the key type will be zero ("undefined") so we can check that
        ' before trying to read the key value
        Try
            ' A key type of 0 means the key was not found. Comparing with Nothing tests for that
            ' 0, and the function then returns Nothing, not a string.
            If canCard.ReadSDO(node, &H2051, &H3, TCanType.U8) <> Nothing Then

                keyType = readKeyType()
                readSROMKey = readKeyValue(keyType)

            Else
                readSROMKey = Nothing
            End If
        Catch ex As CANException
            Throw New SROMException("Failed to read key type.")
        End Try
    End Function

    ' Entry point for deleting an individual key
    Public Sub deleteSROMKey(ByVal node As Long, ByVal SROMNumber As Integer, ByVal keyNameToDelete As String)

        nodeID = node
        selectSROM(SROMNumber)
        quickDeleteSROMKey(keyNameToDelete)
        commitSROMChanges(getAuthToken)
    End Sub

    ' Private version that doesn't commit changes on iCE.net card. Puts SROM sequence into key name for quick find 
    Private Function quickDeleteSROMKey(ByVal keyName As String) As Boolean

        Dim canCard As QdCan = QdCan.Instance

        ' Then get key name in SROM
        writeKeyName(keyName)
        pollUntilReady()

        ' Then read key type (0 means key not there)
        Try
            ' -1 in field 1 means the key was not found. In that case nothing is deleted and False
            ' is returned.
            If canCard.ReadSDO(nodeID, &H2051, &H1, TCanType.S16) <> -1 Then

                ' Deletion acts on the key the iterator points at, so it must follow the
                ' writeKeyName and poll above.
                deleteCurrentKey(getAuthToken)
                Return True
            Else
                Return False
            End If
        Catch ex As CANException
            Throw New SROMException("Failed to delete SROM key.")
        End Try
    End Function

    ' Private function that writes the SROM sequence within the key name and doesn't commit
    ' the action on an iCE.net card.
    Private Sub quickWriteSROMKey(ByVal keyNameToWrite As String, ByVal keyType As TKeyType, _
                                  ByVal keyData As Object)

        Dim canCard As QdCan = QdCan.Instance

        ' First find key name in SROM
        writeKeyName(keyNameToWrite)
        pollUntilReady()

        Try
            ' Then read key type (0 means key not there). Check if it's changing type by writing it
            ' if it was already there or current iterator value was set to last key in file
            If canCard.ReadSDO(nodeID, &H2051, &H1, TCanType.S16) <> -1 AndAlso _
                    canCard.ReadSDO(nodeID, &H2051, &H3, TCanType.U8) <> keyType Then
                ' This exception is not a CANException, so it passes through the Catch below
                ' unchanged.
                Throw New SROMException("Error: SROM object trying to change type of key " + keyNameToWrite + ".")
            End If
        Catch ex As CANException
            Throw New SROMException("Error reading SROM key type.")
        End Try

        ' Write the key's data type to the SROM key type field
        writeKeyType(keyType)

        ' Call appropriate functions to write key value field
        If keyType = TKeyType.kDomain Then
            writeDomainKeyValue(keyData)
        Else
            writeKeyValue(keyData, keyType)
        End If
    End Sub

    ' Entry point for writing individual keys
    Public Sub writeSROMKey(ByVal node As Long, ByVal SROMNumber As Integer, ByVal keyNameToWrite As String, _
                            ByVal keyType As TKeyType, ByVal keyData As Object)

        nodeID = node
        selectSROM(SROMNumber)
        quickWriteSROMKey(keyNameToWrite, keyType, keyData)
        ' The key is written by quickWriteSROMKey and only takes effect once this commit reports
        ' success.
        commitSROMChanges(getAuthToken)

    End Sub

    ' Entry point to delete the complete contents of an SROM
    Public Sub ClearSROM(ByVal node As Long, ByVal SROMNumber As Integer)
        Dim sromNumberOnModule As Integer
        Dim canCard As QdCan = QdCan.Instance

        nodeID = node

        ' 0 means every SROM on the module, numbered from 1 to the count read from 0x2050 sub 1.
        ' Each SROM is committed before the next is cleared, so a failure leaves the earlier ones
        ' already cleared.
        If SROMNumber = 0 Then
            ' delete all SROMs. Find read. how many
            Try
                sromNumberOnModule = canCard.ReadSDO(nodeID, &H2050, &H1, TCanType.U8)
            Catch ex As CANException
                Throw New SROMException("Error reading number of SROMs.")
            End Try
            ' now loop around. NOTE: want number 1 to (number on module)
            For loopNo As Integer = 1 To sromNumberOnModule
                quickClearSROM(loopNo)
                commitSROMChanges(getAuthToken)
            Next
        Else
            ' Delete just the one requested
            quickClearSROM(SROMNumber)
            ' commit things to finish off
            commitSROMChanges(getAuthToken)
        End If
    End Sub

    ' Private version that doesn't commit changes on iCE.net card
    Private Sub quickClearSROM(ByVal SROMNumber As Integer)

        Dim canCard As QdCan = QdCan.Instance

        ' select the current SROM
        selectSROM(SROMNumber)
        pollUntilReady()
        Try
            ' Writing the token to field 7 clears the whole selected SROM. It is applied only by
            ' the commit the caller makes afterwards.
            canCard.WriteSDO(nodeID, &H2051, &H7, getAuthToken, TCanType.U32)
        Catch ex As CANException
            Throw New SROMException("Error clearing SROM.")
        End Try
    End Sub

    Public Sub writeQDTable(ByVal node As Long, ByVal SROMNumber As Integer, ByVal tableSectionName As String, _
                            ByRef tableToWrite As QDTable)

        Dim canCard As QdCan = QdCan.Instance
        Dim byteSwappedValue(63) As Byte
        Dim dataRow As DataRow
        Dim tableNum As Integer
        Dim byteNum As Integer
        Dim counter As Integer
        Dim domainFull As Boolean
        Dim totalRowNum As Integer = tableToWrite.TableData.Rows.Count

        nodeID = node

        selectSROM(SROMNumber)

        ' First write NEW table-specific information for this specific SROM section

        ' Write specificTable.Id to field 11
        quickWriteSROMKey(tableSectionName & ":TableID", TKeyType.kString, tableToWrite.TableId)

        ' Write "Data" to field 1
        quickWriteSROMKey(tableSectionName & ":QTBKey", TKeyType.kString, "Data")

        ' Write "QTA" to field 2
        quickWriteSROMKey(tableSectionName & ":QTBasc", TKeyType.kString, tableToWrite.StrPrefix)

        ' Write specificTable.PreFunc to field 3
        quickWriteSROMKey(tableSectionName & ":PreFun", TKeyType.kUEight, tableToWrite.PreFunc)

        ' Write specificTable.PostFunc to field 4
        quickWriteSROMKey(tableSectionName & ":PostFun", TKeyType.kUEight, tableToWrite.PostFunc)

        ' Write specificTable.NumOfLines to field 5
        quickWriteSROMKey(tableSectionName & ":Num", TKeyType.kUSixteen, totalRowNum)

        ' Write the Domain, key files from List(Of TableCell) that's come from Edit tool and/or file

        tableNum = 1
        byteNum = 0
        counter = 1
        domainFull = False

        ' Each row takes 8 bytes (x and y as 4-byte singles), so a 64-byte domain holds 8 rows.
        ' With fewer than 8 rows the buffer is sized to fit, e.g. 3 rows give 24 bytes.
        If totalRowNum < 8 Then
            ReDim byteSwappedValue((totalRowNum * 8) - 1)
        End If

        For Each dataRow In tableToWrite.TableData.Rows
            ' Write X and Y value pairs to byteSwappedValue
            SetByteSwappedSingleInByteArray(CSng(dataRow("x")), byteSwappedValue, byteNum)
            byteNum += 4
            SetByteSwappedSingleInByteArray(CSng(dataRow("y")), byteSwappedValue, byteNum)
            byteNum += 4

            domainFull = True

            ' Example with 20 rows: T1 holds rows 1-8 and T2 rows 9-16, both 64 bytes. T3 holds
            ' rows 17-20 in a 32-byte buffer and is written after the loop.
            If byteNum > 63 Then
                ' Max SROM domain key data = 64 bytes
                ' if byteNum>63 then time to reset byteSwappedValue and write to SROM
                quickWriteSROMKey(tableSectionName & ":T" & CStr(tableNum), TKeyType.kDomain, byteSwappedValue)

                byteNum = 0
                tableNum += 1
                domainFull = False

                ' Prepare new byteSwappedValue size if its the last record
                If (totalRowNum - counter) < 8 Then
                    ' ReDim without Preserve gives a new zeroed array, so the bytes already
                    ' written under the previous T key are not reused. With an exact multiple of 8
                    ' rows this leaves an empty array that is never written, because domainFull is
                    ' False.
                    ReDim byteSwappedValue(((totalRowNum - counter) * 8) - 1)
                End If

            End If
            counter += 1
        Next

        ' Wrote last data set if domain was not full
        If domainFull = True Then
            quickWriteSROMKey(tableSectionName & ":T" & CStr(tableNum), TKeyType.kDomain, byteSwappedValue)
        End If

        ' Write final fields (end 1)
        quickWriteSROMKey(tableSectionName & ":QTBend", TKeyType.kUEight, 1) 'STOP END FILE PARSER FOR QDT TABLE

        ' Commit again to SROM
        commitSROMChanges(getAuthToken)

    End Sub

#End Region

#Region "Supporting private functions. Exceptions raised if errors occur"

    Private Sub selectSROM(ByVal SROMNumber As Integer)
        Dim canCard As QdCan = QdCan.Instance

        ' Find SROM by writing number to object 0
        ' NOTE THAT THE BEHAVIOUR OF SELECTSROM HAS NOW CHANGED. IT WAITS FOR A RDY
        ' FLAG TO COME BACK FIRST. THIS MAKES THINGS TAKE LONGER BUT STOPS SYSTEM
        ' IN AN UNCLEAN STATE AFTER A DELETE/WRITE THAT DOESN'T ITERATE FIRST.

        pollUntilReady()
        Try
            ' The ready poll above runs before the selection, so that a previous delete or write
            ' has finished before another SROM is chosen.
            canCard.WriteSDO(nodeID, &H2050, &H2, SROMNumber, TCanType.U8)
        Catch ex As CANException
            Throw New SROMException("Error selecting SROM.")
        End Try
    End Sub

    Private Sub writeKeyName(ByVal sKeyName As String)
        Dim canCard As QdCan = QdCan.Instance

        ' The name must contain ":", otherwise indexing element 1 throws. The section and the name
        ' may each be at most 20 characters, and anything after a second ":" is not checked.
        If sKeyName.Split(":"c)(0).Length > 20 Or sKeyName.Split(":"c)(1).Length > 20 Then
            ' The key has a section or a name greater than 20 - throw an error message
            Throw New SROMException("Section or key too long in key """ & sKeyName & _
                                    """. Max length is 20 characters")
        Else
            ' Write key name to SROM in a string
            ' First wait for any previous actions to happen :-/
            pollUntilReady()
            Try
                canCard.WriteSDO(nodeID, &H2051, &H2, sKeyName, TCanType.STR)
            Catch ex As CANException
                Throw New SROMException("Error writing SROM key name.")
            End Try
        End If
    End Sub

    Private Function readKeyName() As String
        Dim canCard As QdCan = QdCan.Instance

        ' Read key name (first line)
        ' First wait for any previous actions to happen :-/
        pollUntilReady()

        Try
            readKeyName = canCard.ReadSDO(nodeID, &H2051, &H2, TCanType.STR)
        Catch ex As CANException
            Throw New SROMException("Error reading SROM key name.")
        End Try

    End Function

    Private Function readKeyType() As TKeyType
        Dim canCard As QdCan = QdCan.Instance

        ' First wait for any previous actions to happen :-/
        pollUntilReady()

        Try
            readKeyType = CInt(canCard.ReadSDO(nodeID, &H2051, &H3, TCanType.U8))
        Catch ex As CANException
            Throw New SROMException("Error reading SROM key type.")
        End Try

    End Function

    Private Sub writeKeyType(ByVal keyType As TKeyType)
        Dim canCard As QdCan = QdCan.Instance

        ' Write key type
        ' First wait for any previous actions to happen :-/
        pollUntilReady()
        Try
            canCard.WriteSDO(nodeID, &H2051, &H3, keyType, TCanType.U8)
        Catch ex As CANException
            Throw New SROMException("Error writing SROM key type.")
        End Try
    End Sub

    Private Function readKeyValue(ByVal keyType As TKeyType) As Object
        Dim canCard As QdCan = QdCan.Instance

        ' Read key value
        ' First wait for any previous actions to happen :-/
        pollUntilReady()
        Try
            Select Case keyType
                Case TKeyType.kUndefined
                    ' An undefined type returns this text as the value, not an exception.
                    readKeyValue = "Error. Invalid key type."
                Case TKeyType.kSEight
                    readKeyValue = canCard.ReadSDO(nodeID, &H2052, &H1, TCanType.S8)
                Case TKeyType.kSSixteen
                    readKeyValue = canCard.ReadSDO(nodeID, &H2052, &H2, TCanType.S16)
                Case TKeyType.kSThirtyTwo
                    readKeyValue = canCard.ReadSDO(nodeID, &H2052, &H3, TCanType.S32)
                Case TKeyType.kUEight
                    readKeyValue = canCard.ReadSDO(nodeID, &H2052, &H4, TCanType.U8)
                Case TKeyType.kUSixteen
                    readKeyValue = canCard.ReadSDO(nodeID, &H2052, &H5, TCanType.U16)
                Case TKeyType.kUThirtyTwo
                    readKeyValue = canCard.ReadSDO(nodeID, &H2052, &H6, TCanType.U32)
                Case TKeyType.kFloat
                    readKeyValue = canCard.ReadSDO(nodeID, &H2052, &H7, TCanType.F32)
                Case TKeyType.kDouble
                    readKeyValue = canCard.ReadSDO(nodeID, &H2052, &H8, TCanType.F64)
                Case TKeyType.kString
                    readKeyValue = canCard.ReadSDO(nodeID, &H2052, &H9, TCanType.STR)
                Case TKeyType.kDomain
                    readKeyValue = canCard.ReadSDO(nodeID, &H2052, &HA, TCanType.Bin)
                Case Else
                    readKeyValue = Nothing
            End Select
        Catch ex As CANException
            Throw New SROMException("Error reading SROM key value.")
        End Try
    End Function

    Private Sub writeKeyValue(ByVal keyValue As Object, ByVal keyType As TKeyType)
        Dim canCard As QdCan = QdCan.Instance

        ' NO NEED TO WAIT FOR PREVIOUS ACTIONS TO HAPPEN :-/ - CHECKED OK -- remembered that when changing firmware :-/
        ' Write correct bit of SROM field 3 according to type of data to be written
        Try
            Select Case keyType
                Case TKeyType.kSEight
                    canCard.WriteSDO(nodeID, &H2052, &H1, keyValue, TCanType.S8)
                Case TKeyType.kSSixteen
                    canCard.WriteSDO(nodeID, &H2052, &H2, keyValue, TCanType.S16)
                Case TKeyType.kSThirtyTwo
                    canCard.WriteSDO(nodeID, &H2052, &H3, keyValue, TCanType.S32)
                Case TKeyType.kUEight
                    canCard.WriteSDO(nodeID, &H2052, &H4, keyValue, TCanType.U8)
                Case TKeyType.kUSixteen
                    canCard.WriteSDO(nodeID, &H2052, &H5, keyValue, TCanType.U16)
                Case TKeyType.kUThirtyTwo
                    canCard.WriteSDO(nodeID, &H2052, &H6, keyValue, TCanType.U32)
                Case TKeyType.kFloat
                    canCard.WriteSDO(nodeID, &H2052, &H7, keyValue, TCanType.F32)
                Case TKeyType.kDouble
                    canCard.WriteSDO(nodeID, &H2052, &H8, keyValue, TCanType.F64)
                Case TKeyType.kString
                    canCard.WriteSDO(nodeID, &H2052, &H9, keyValue, TCanType.STR)
                Case TKeyType.kDomain
                    ' Domain data needs its size written first, so it must go through
                    ' writeDomainKeyValue.
                    Throw New SROMException("Error! Use writeDomainKeyValue instead of writeKeyValue for domain data")
                ' An undefined type writes no value and raises no error.
                Case Else
                    ' do nothing, undefined key type
            End Select
        Catch ex As CANException
            Throw New SROMException("Error writing SROM key value.")
        End Try
    End Sub

    Private Sub writeDomainKeyValue(ByRef keyValue() As Byte)
        Dim canCard As QdCan = QdCan.Instance

        ' Write domain key size
        ' NO NEED TO WAIT FOR PREVIOUS ACTIONS TO HAPPEN :-/ - CHECKED OK -
        Try
            ' The byte count goes to field 4 before the data is written to 0x2052 sub 0xA. The
            ' ready poll between the two writes keeps them in that order.
            canCard.WriteSDO(nodeID, &H2051, &H4, UBound(keyValue) - LBound(keyValue) + 1, TCanType.U32)
        Catch ex As CANException
            Throw New SROMException("Error writing SROM domain key size.")
        End Try

        ' Wait for actions to happen before writing this :-/ - CHECKED OK -
        pollUntilReady()
        Try
            canCard.WriteSDO(nodeID, &H2052, &HA, keyValue, TCanType.Bin)
        Catch ex As CANException
            Throw New SROMException("Error writing SROM domain key value.")
        End Try
    End Sub

#End Region

#Region "General use private functions"

    ''' <summary>
    ''' Waits until bit 0 of object 0x2050 sub 3 reads 0, which means ready. A CAN read failure
    ''' counts as busy, so a node that does not answer ends in the 10-second timeout and an
    ''' SROMException, not a CANException.
    ''' </summary>
    Private Sub pollUntilReady()
        ' Checks SROM ready flag every 30 milliseconds for up to 10 seconds
        ' to give someone a nice gronky hour glass mouse pointer to look at
        ' when writing large files.

        Dim canCard As QdCan = QdCan.Instance
        Dim readyval As Byte = 1
        Dim ready As Boolean

        loopTimerDone = False
        loopTimer.Interval = (10000)
        loopTimer.Start()

        Try
            readyval = canCard.ReadSDO(nodeID, &H2050, &H3, TCanType.U8)
        Catch ex As CANException
            readyval = 1
        End Try

        ' ready is set True only when the ready bit is seen. False after the loop means the
        ' timer ended the wait.
        ready = False

        ' The timer raises Elapsed on a thread of its own, so the 10-second limit holds whether or
        ' not MyDoEventsMethod pumps messages between polls.
        Do Until loopTimerDone ' sits here until done

            readyval = readyval And 1

            If readyval = 0 Then
                ready = True
                Exit Do
            End If

            ' Call our delegate process if exists... this allows runtime stuff to happen even
            ' though QdCan is not setup to accept batch read/write commands.
            If MyDoEventsMethod IsNot Nothing Then
                MyDoEventsMethod()
            End If
            Threading.Thread.Sleep(30)

            Try
                readyval = canCard.ReadSDO(nodeID, &H2050, &H3, TCanType.U8)
            Catch ex As CANException
                readyval = 1
            End Try
        Loop
        loopTimer.Stop()

        If Not ready Then
            Throw New SROMException("Failed to get ready status from SROM.")
        End If

    End Sub

    ''' <summary>
    ''' Stopping here makes each Start in pollUntilReady give exactly one 10-second window.
    ''' </summary>
    Private Sub loopTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles loopTimer.Elapsed
        loopTimer.Stop()
        loopTimerDone = True
    End Sub

    Private Sub commitSROMChanges(ByVal authToken As Long)
        Dim canCard As QdCan = QdCan.Instance
        Dim errorString As String

        ' Write authorization token to SROM field 4
        ' First wait for any previous actions to happen :-/ - CHECKED OK -
        pollUntilReady()
        Try
            ' The token comes from getAuthToken, which is evaluated and polled before this method
            ' runs. Each commit therefore reads a fresh token.
            canCard.WriteSDO(nodeID, &H2051, &H8, authToken, TCanType.S32)
        Catch ex As CANException
            Throw New SROMException("Error committing changes to SROM.")
        End Try

        ' Read error character string to check that it completed OK
        ' First wait for any previous actions to happen :-/ - CHECKED OK -
        pollUntilReady()
        Try
            errorString = canCard.ReadSDO(nodeID, &H2050, &H4, TCanType.STR)
        Catch ex As CANException
            Throw New SROMException("Failed to read SROM error status.")
        End Try
        ' An empty string and "Success" both count as a good commit. Any other text from the
        ' module becomes the exception message.
        If (errorString <> "Success") And (errorString <> "") Then

            Throw New SROMException(errorString)
        End If
    End Sub

    Private Function getAuthToken() As Long
        Dim canCard As QdCan = QdCan.Instance

        pollUntilReady()
        Try
            getAuthToken = canCard.ReadSDO(nodeID, &H2051, &H5, TCanType.S32)
        Catch ex As CANException
            Throw New SROMException("Error reading authorization token from SROM.")
        End Try
    End Function

    Private Sub deleteCurrentKey(ByVal authToken As Long)
        Dim canCard As QdCan = QdCan.Instance

        ' write authorization token to SROM object 0x2051 field 6 to delete  current key
        ' First wait for any previous actions to happen :-/ - CHECKED OK -
        pollUntilReady()
        Try
            canCard.WriteSDO(nodeID, &H2051, &H6, authToken, TCanType.S32)
        Catch ex As CANException
            Throw New SROMException("Error writing authorization token to SROM.")
        End Try
    End Sub

    Private Sub iterateSROM()
        Dim canCard As QdCan = QdCan.Instance

        ' Stops - null key - no actions to wait for.
        ' Iterate key by writing 1 to object 0x2051 field1
        ' First wait for any previous actions to happen - just to be sure
        ' a new iterator isn't overwritten with a previous one :-/
        pollUntilReady()
        Try
            canCard.WriteSDO(nodeID, &H2051, &H1, 1, TCanType.S16)
        Catch ex As CANException
            Throw New SROMException("Error iterating SROM key.")
        End Try
    End Sub

    Private Sub gotoSROMStart()
        Dim canCard As QdCan = QdCan.Instance

        ' Put SROM iterator at start of selected SROM
        ' Wait for previous key actions to fully write to SROM before :-/
        pollUntilReady()
        Try
            ' 0 moves the iterator to the first key and 1 steps to the next one. -1 marks the end
            ' and is ignored as a command.
            canCard.WriteSDO(nodeID, &H2051, &H1, 0, TCanType.S16)  ' NOTE ZERO NOT -1 :-/
        Catch ex As CANException
            Throw New SROMException("Error going to start of SROM.")
        End Try
    End Sub

    Private Function SROMNotAtEnd() As Boolean
        Dim canCard As QdCan = QdCan.Instance

        ' Check for end of SROM
        ' Don't need to wait for anything because nothing is waiting to happen
        ' Prior to iterating - NB if you give it 1 it does next, -1 command is ignored
        Try
            ' Reads without waiting for ready, so it relies on the last action having been polled
            ' already.
            If canCard.ReadSDO(nodeID, &H2051, &H1, TCanType.S16) = -1 Then
                SROMNotAtEnd = False
            Else
                SROMNotAtEnd = True
            End If
        Catch ex As CANException
            Throw New SROMException("Error testing for end of SROM.")
        End Try
    End Function

    Public Sub seeAllKeys(ByVal node As Object, ByVal sromNo As Object)

        Dim keyName As String
        Dim keyValue As Object

        ' Open node and SROM
        nodeID = CType(node, Long)
        selectSROM(CType(sromNo, Integer))
        Call gotoSROMStart()

        ' Keep going while there are keys remaining
        Do While SROMNotAtEnd()

            ' Read the key name
            keyName = readKeyName()
            keyValue = readSROMKey(nodeID, CType(sromNo, Integer), keyName)
            iterateSROM() ' NOW WAIT UNTIL RESPEC'D CARD HAPPY AGAIN

            If keyName.Contains("MyTable") Then

            End If

        Loop
    End Sub

    ''' <summary>
    ''' Reverses the 4 bytes from BitConverter. On a little-endian host this stores the single
    ''' most-significant byte first, e.g. 1.0 (00 00 80 3F) becomes 3F 80 00 00. offset+3 must lie
    ''' inside bytes.
    ''' </summary>
    Private Sub SetByteSwappedSingleInByteArray(ByVal value As Single, ByRef bytes() As Byte, ByVal offset As Long)
        ' Puts bytes in "correct" byte order before writing to SROM
        ' Made for little endian systems only

        Dim byteIndex As Integer
        Dim valueBytes() As Byte

        valueBytes = BitConverter.GetBytes(value)

        For byteIndex = 0 To 3
            bytes(byteIndex + offset) = valueBytes(3 - byteIndex)
        Next
    End Sub

#End Region

End Class

Public Class SROMException
    Inherits ApplicationException

    ''' <summary>
    ''' Carries only a message. All SROM failures from this class reach callers as this type.
    ''' </summary>
    Public Sub New(ByVal messageValue As String)
        MyBase.New(messageValue)
    End Sub
End Class
