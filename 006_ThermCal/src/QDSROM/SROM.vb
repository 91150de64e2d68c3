' Reads, holds, converts and writes SROM files: text files with a module board part number line,
' then numbered "SROM#n" blocks of "[Section]" headers and "KeyName=TYPE:value" lines. SROMFile
' parses the lines into one SROMKeyList per SROM number, with each value typed as an SROMKey.
' ToSROMFileString and WriteSROMFile turn the lists back into the same layout, with keys sorted by
' SROMKey's IComparable order. Within a list, keys are found by "Section:KeyName".
' ConvertTableKeysToTables collapses a section's raw table keys into one QTB "Data" key. It goes
' through SROMComm.
Imports System.IO

Namespace QDSROM

    ''' <summary>
    ''' One typed value from an SROM. KeyType picks how Data is parsed and printed, and KeyName sets
    ''' where the key lands when a section is sorted for writing.
    ''' </summary>
    Friend Class SROMKey
        'A Key or Option within an SROM
        Implements IComparable

        ''' <summary>
        ''' The order of the members is the sort rank used by CompareTo. Keys named Device_Name
        ''' through TableID are written in this order, and all other names (Other) come after them.
        ''' </summary>
        Enum KeyOrder  'Note naming the key values so the group keys can be converted from Enum to String as key names (with underscores instead of blanks)
            Device_Name
            Part_Number
            Serial_Number
            Data
            TableID
            Other
        End Enum

        Public Section As String
        Public KeyName As String  'KeyName must be unique tagged within [Section]
        Public KeyType As TKeyType  '(U8, U16, S32, F32, STR, QTB...)
        ''' <summary>
        ''' ReadKeyFromSROMLine stores a number of the matching .NET type here, a String for STR and
        ''' QTB, and a Byte array for HEX. DataToString relies on HEX data being a Byte array.
        ''' </summary>
        Public Data As Object  'Data


        Public Sub New()
            MyBase.New()
        End Sub


        Public Sub New(ByVal _section As String, ByVal _KeyName As String, ByVal _keyType As TKeyType, ByVal _data As Object)
            Section = _section
            KeyName = _KeyName
            KeyType = _keyType
            Data = _data
        End Sub

        ''' <summary>
        ''' This is the key under which SROMKeyList stores the entry, for example Section "Header"
        ''' and KeyName "Serial_Number" give "Header:Serial_Number".
        ''' </summary>
        Function FullKeyName() As String
            Return Join(New String() {Section, KeyName}, ":")
        End Function

        Function ToSROMString() As String
            Return Join(New String() {FullKeyName(), DataToString()}, "=")
        End Function

        Function toSROMFileString() As String
            Return Join(New String() {KeyName, DataToString()}, "=")
        End Function

        ''' <summary>
        ''' HEX bytes are printed as contiguous hex pairs: bytes 0x1A,0x2B give "HEX:1A2B". This is
        ''' the form SoapHexBinary.Parse reads back. Every other type is concatenated through its
        ''' default string conversion after the type name.
        ''' </summary>
        Function DataToString() As String
            Dim prefix As String = DataPrefix()
            Select Case KeyType
                Case TKeyType.HEX
                    Return prefix & ":" & BitConverter.ToString(CType(Data, Byte())).Replace("-", "")
                Case Else
                    Return prefix & ":" & Data
            End Select
        End Function

        Function DataPrefix() As String
            Return KeyType.ToString()
        End Function


        ''' <summary>
        ''' The match is exact and case-sensitive against the enum member names. So "serial_number"
        ''' ranks as Other.
        ''' </summary>
        Private Function ToKeyOrder() As KeyOrder
            Select Case KeyName
                Case KeyOrder.Device_Name.ToString
                    Return KeyOrder.Device_Name
                Case KeyOrder.Part_Number.ToString
                    Return KeyOrder.Part_Number
                Case KeyOrder.Serial_Number.ToString
                    Return KeyOrder.Serial_Number
                Case KeyOrder.Data.ToString
                    Return KeyOrder.Data
                Case KeyOrder.TableID.ToString
                    Return KeyOrder.TableID
                Case Else
                    Return KeyOrder.Other
            End Select
        End Function


        ''' <summary>
        ''' Named keys compare by enum rank, and any named key sorts before any Other key. Two Other
        ''' keys fall back to String.Compare on KeyName. Example: Part_Number vs "Gain" gives rank 1
        ''' &lt; 5, so -1; "Gain" vs "Bias" compares the names, giving 1.
        ''' </summary>
        Private Function IComparable_CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim myKeyorder As KeyOrder
            Dim buddysKey As SROMKey = obj
            myKeyorder = ToKeyOrder()
            Dim buddysKeyOrder As KeyOrder = buddysKey.ToKeyOrder
            If (myKeyorder = KeyOrder.Other And buddysKeyOrder = KeyOrder.Other) Then
                Return String.Compare(KeyName, buddysKey.KeyName)
            End If
            If myKeyorder < buddysKeyOrder Then Return -1
            If myKeyorder > buddysKeyOrder Then Return 1
            Return 0
        End Function
    End Class


    ''' <summary>
    ''' One SROM's keys, numbered SROMNumber. sectionList is Nothing until CreateSectionList runs,
    ''' and it goes stale once keys are added or removed.
    ''' </summary>
    Class SROMKeyList
        ''' <summary>
        ''' A VB Collection keyed by FullKeyName. Enumeration follows insertion order, which is what
        ''' ToRawString prints.
        ''' </summary>
        Public keyList As New Collection
        Public sectionList As List(Of String)
        Public SROMNumber As Integer

        Public Sub New()
            MyBase.New()
            SROMNumber = 0
        End Sub

        Public Sub New(ByVal inSROMNumber As Integer)
            MyBase.New()
            SROMNumber = inSROMNumber
        End Sub


        ''' <summary>
        ''' A second key with the same Section:KeyName is not stored. The first one stays and only a
        ''' console message is written, so the caller gets no error.
        ''' </summary>
        Public Sub Add(ByVal key As SROMKey)
            Try
                keyList.Add(key, key.FullKeyName)
            Catch A As ArgumentException
                Console.WriteLine("Attempting to add duplicate SROM entry: " & Join(New String() {key.Section, key.KeyName}, ":"))
            End Try
        End Sub


        Public Sub Add(ByVal keysToAdd As SROMKeyList)
            For Each key As SROMKey In keysToAdd.keyList
                Me.Add(key)
            Next
        End Sub


        Public Function Contains(ByVal key As SROMKey) As Boolean
            Return keyList.Contains(key.FullKeyName)

        End Function


        Public Function Contains(ByVal section As String, ByVal keyName As String) As Boolean
            Return keyList.Contains(Join(New String() {section, keyName}, ":"))
        End Function


        Public Function NamedItem(ByVal fullKeyName As String) As SROMKey
            Return keyList.Item(fullKeyName)
        End Function

        Public Function ToRawString() As String
            Dim ans As String = ""
            For Each key As SROMKey In keyList
                ans = ans & key.ToSROMString & vbCrLf
            Next
            Return ans
        End Function

        Public Function NamedItem(ByVal section As String, ByVal keyName As String) As SROMKey
            Return keyList.Item(Join(New String() {section, keyName}, ":"))
        End Function


        ''' <summary>
        ''' Rebuilds the list of distinct sections in the order each first appears among the keys.
        ''' </summary>
        Friend Sub CreateSectionList()
            sectionList = New List(Of String)
            For Each key As SROMKey In keyList
                If Not sectionList.Contains(key.Section) Then sectionList.Add(key.Section)
            Next
        End Sub
        ''' <summary>
        ''' Key names that belong to a raw table, together with any HEX key named "T" plus one digit
        ''' (T0–T9).
        ''' </summary>
        Private ReadOnly TABLE_KEY_NAMES() As String = {"QTBasc", "QTBend", "QTBKey", "TableID", "Num", "PreFun", "PostFun"}
        ''' <summary>
        ''' For each section whose QTBasc value starts with "Table" (any case), the section's table
        ''' keys are copied into a temporary list. That list goes to
        ''' SROMComm.readSROMTableFromKeyList. If a table comes back, the raw keys are replaced by a
        ''' single QTB "Data" key holding the table's config string. Sections without QTBasc, or
        ''' where no table is returned, are left as they are.
        ''' </summary>
        Public Sub ConvertTableKeysToTables()
            Dim SROMComm As ThermCal.QDSROM.SROMComm = SROMComm.Instance()
            CreateSectionList()
            For Each section As String In sectionList
                If Contains(section, "QTBasc") Then
                    If NamedItem(Join(New String() {section, "QTBasc"}, ":")).Data.ToString.StartsWith("Table", StringComparison.CurrentCultureIgnoreCase) Then
                        ' VB binds And tighter than Or. So a key qualifies if its name is in
                        ' TABLE_KEY_NAMES, or if it matches "T#" and is of type HEX.
                        Dim nextTableKeysQ = From key As SROMKey In keyList.Cast(Of SROMKey)() Where key.Section = section And (TABLE_KEY_NAMES.Contains(key.KeyName) Or key.KeyName Like "T#" And key.KeyType = TKeyType.HEX)
                        Dim nextTableSROM As New SROMKeyList
                        For Each that As SROMKey In nextTableKeysQ
                            nextTableSROM.Add(that)
                        Next
                        Dim nextTable As QDTable = SROMComm.readSROMTableFromKeyList(nextTableSROM)
                        If Not IsNothing(nextTable) Then

                            ' If the section already has a "Data" key, this Add only logs a
                            ' duplicate and keeps the old one. The removal below still runs.
                            Me.Add(New SROMKey(section, "Data", TKeyType.QTB, nextTable.ToConfigString))
                            ' All collected keys are removed, QTBasc included, except TableID.
                            ' TableID stays beside the new Data key.
                            Dim removeKeysQ = From key As SROMKey In nextTableSROM.keyList.Cast(Of SROMKey)() Where key.KeyName <> "TableID"
                            For Each remove As SROMKey In removeKeysQ
                                keyList.Remove(remove.FullKeyName)
                            Next

                        End If
                    End If
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Holds one SROMKeyList per SROM block plus the module board part number. It reads and writes
    ''' the whole file format.
    ''' </summary>
    Class SROMFile
        ''' <summary>
        ''' Lists read from a file are keyed by their SROM number as a string. Lists given to the
        ''' second constructor are added without keys.
        ''' </summary>
        Protected keyLists As New Collection

        Protected ModuleBoardPartNumber As String
        Const MODULE_BOARD_PART_NUM_PREFIX As String = "ModuleBoardPartNum="

        Public Sub New(ByVal fullFilePath As String)
            Me.ReadSROMFile(fullFilePath)
        End Sub

        Public Sub New(ByVal _keyLists As Collection, ByVal _ModuleBoardPartNumber As String)
            MyBase.New()
            For Each list As SROMKeyList In _keyLists
                Me.keyLists.Add(list)
            Next
            Me.ModuleBoardPartNumber = _ModuleBoardPartNumber
        End Sub

        ''' <summary>
        ''' A parse error comes back as an SROMException with the file name appended, and a missing
        ''' file becomes an SROMException too. Other I/O exceptions pass through unchanged.
        ''' </summary>
        Sub ReadSROMFile(ByVal fullPathAndFileName As String)
            'read and rescue
            Try
                Me.ReadSROMFromBuffer(File.ReadAllLines(fullPathAndFileName))
            Catch ex As SROMException
                Throw New SROMException(Join(New String() {ex.Message, "in file " & fullPathAndFileName}, vbCrLf))
            Catch ex As FileNotFoundException
                Throw New SROMException("Failed to find file " & fullPathAndFileName)
            End Try
        End Sub


        ''' <summary>
        ''' Works as a line-by-line state machine. An "SROM#n" line closes the current list and
        ''' opens a new one. A "[...]" line sets the current section, and a key line is parsed into
        ''' the current list under that section. The section is not reset at a new SROM#, so keys
        ''' before its first header inherit the previous section.
        ''' </summary>
        Sub ReadSROMFromBuffer(ByVal sromFileBuffer As String())


            Dim gotModuleBoardNumber As Boolean = False
            Dim SROM_Number As Integer = 0
            Dim section As String = ""
            Dim keysList As SROMKeyList = Nothing
            Dim lineRead As String = ""
            Try
                For Each lineRead In sromFileBuffer
                    'Search for Product Number
                    If Not gotModuleBoardNumber And lineRead.StartsWith(MODULE_BOARD_PART_NUM_PREFIX) And lineRead.Length > MODULE_BOARD_PART_NUM_PREFIX.Length Then
                        ' The value is the text between the first and second "=". Only the first
                        ' matching line is used.
                        Me.ModuleBoardPartNumber = lineRead.Split("=")(1)
                        gotModuleBoardNumber = True   'insufficent - need to match all prefix and not length
                    End If
                    'Create new SROM object when SROM number encountered
                    If lineRead.StartsWith("SROM#") Then
                        ' On the first SROM# line there is no list yet, so nothing is saved.
                        If Not keysList Is Nothing Then   'Only save in collection if a real SROM was read (not a null)
                            keyLists.Add(keysList, CStr(SROM_Number))
                        End If

                        Dim tArr() As String = lineRead.Split("#")
                        ' A non-numeric number, or nothing after "#", throws InvalidCastException,
                        ' which is reported below as an SROMException.
                        SROM_Number = CInt(tArr(1))
                        keysList = New SROMKeyList(SROM_Number)
                    End If

                    'We are reading an array now, identify its section and fill it
                    If SROM_Number Then
                        ' This block is reached only while SROM_Number is nonzero. Lines before
                        ' the first SROM# are scanned only for the part number, and the keys of a
                        ' block numbered 0 are skipped, though its empty list is still stored.
                        If lineRead.StartsWith("[") And lineRead.EndsWith("]") Then
                            section = lineRead.Trim("[", "]")
                        Else
                            'search for keys and add to keys with section
                            If lineRead.Contains(":") And lineRead.Contains("=") And Not lineRead.StartsWith(";") Then
                                ' A key line needs both ":" and "=" and must not start with ";",
                                ' so comments and blank lines are passed over.
                                Dim keyRead As SROMKey = ReadKeyFromSROMLine(lineRead, section)
                                ' Lines with an unknown type name give Nothing and are dropped
                                ' without an error.
                                If Not keyRead Is Nothing Then
                                    keysList.Add(keyRead)
                                End If
                            End If
                        End If

                    End If

                Next

                'File Ended
                If Not keysList Is Nothing Then   'Only save in collection if a real SROM was read (not a null)
                    ' The last block has no following SROM# line, so it is saved here. A repeated
                    ' SROM number makes Collection.Add throw ArgumentException, which is not
                    ' caught.
                    keyLists.Add(keysList, CStr(SROM_Number))
                End If

            Catch ex As InvalidCastException
                ' This also catches failed numeric conversions in ReadKeyFromSROMLine, so a bad
                ' value is reported with its whole line.
                Throw New SROMException(Join(New String() {"Failed to read line", lineRead}, vbCrLf))
            End Try
        End Sub

        ''' <summary>
        ''' Writes each list as "SROM#n" followed by its sections. The output is in the format
        ''' ReadSROMFromBuffer reads.
        ''' </summary>
        Friend Function ToSROMFileString() As String
            Dim lines As New List(Of String)
            For Each list As SROMKeyList In keyLists
                list.CreateSectionList()
                lines.Add("SROM#" & list.SROMNumber & vbCrLf & vbCrLf)
                'write Header Section
                For Each sectionName As String In From section As String In list.sectionList Where section = "Header"
                    lines.Add(Me.SectionFileString(sectionName, list))
                Next
                ' A "Header" section is always written first, and the remaining sections follow in
                ' ascending name order.
                For Each sectionName As String In From section As String In list.sectionList Where section <> "Header" Order By section
                    lines.Add(Me.SectionFileString(sectionName, list))
                Next
            Next

            Return String.Concat(lines)
        End Function

        ''' <summary>
        ''' Copies the section's keys into a temporary list so they can be sorted with
        ''' SROMKey.CompareTo.
        ''' </summary>
        Private Function SectionFileString(ByVal sectionName As String, ByRef keysToWrite As SROMKeyList) As String
            Dim lines As New List(Of String)
            Dim subsection As New SROMKeyList
            lines.Add("[" & sectionName & "]" & vbCrLf)
            For Each key As SROMKey In From key2 As SROMKey In keysToWrite.keyList Where key2.Section = sectionName
                subsection.Add(key)
            Next
            ' Order By uses SROMKey's IComparable, so the known key names come first in enum
            ' order, then the other keys by name.
            For Each key As SROMKey In From key2 As SROMKey In subsection.keyList Order By key2
                lines.Add(key.toSROMFileString & vbCrLf)
            Next
            lines.Add(vbCrLf)
            ' Each line already ends in vbCrLf and Join adds another, so a blank line follows the
            ' header and each key. The reader ignores these blank lines.
            Return Join(lines.ToArray(), vbCrLf)
        End Function

        ''' <summary>
        ''' Overwrites the target file. Failing to open it is reported as an SROMException.
        ''' </summary>
        Public Sub WriteSROMFile(ByVal fullPathAndFileName As String, ByVal creator As String)
            Dim outFile As StreamWriter = Nothing
            Try
                outFile = New StreamWriter(fullPathAndFileName)
            Catch ex As Exception
                Throw New SROMException("Unable to open file " & fullPathAndFileName & ".")
            End Try

            ' The ";" comment line and the part-number line come before any SROM#, so reading the
            ' file back only picks up the part number from them.
            outFile.WriteLine(";SROM File Created by " & creator & " on " & Format(Now, "MM/dd/yyyy hh:mm:ss tt"))
            outFile.WriteLine()
            outFile.WriteLine(MODULE_BOARD_PART_NUM_PREFIX & Me.ModuleBoardPartNumber)
            outFile.WriteLine()
            outFile.Write(Me.ToSROMFileString())
            outFile.Flush()
            outFile.Close()
        End Sub


        ''' <summary>
        ''' Parses "KeyName=TYPE:value". For example, "Gain=FLT:1.5" gives key "Gain" of type FLT
        ''' with Single 1.5. A numeric value out of range for its type throws OverflowException,
        ''' which no handler here catches.
        ''' </summary>
        Private Function ReadKeyFromSROMLine(ByVal sLine As String, ByVal section As String) As SROMKey
            Dim keyname As String
            Dim keytype As String
            Dim data As String
            Dim resultKey As SROMKey = Nothing

            keyname = sLine.Split("=")(0)
            ' Splitting with a limit of 2 keeps any further "=" or ":" inside the value, so STR
            ' and QTB data may contain them.
            data = sLine.Split({"="c}, 2)(1)
            keytype = data.Split(":")(0)
            data = data.Split({":"c}, 2)(1)

            resultKey = New SROMKey()

            Select Case keytype
                Case TKeyType.S8.ToString
                    resultKey.KeyType = TKeyType.S8
                    resultKey.Data = CSByte(data)
                Case TKeyType.S16.ToString
                    resultKey.KeyType = TKeyType.S16
                    resultKey.Data = CShort(data)
                Case TKeyType.S32.ToString
                    resultKey.KeyType = TKeyType.S32
                    resultKey.Data = CInt(data)
                Case TKeyType.U8.ToString
                    resultKey.KeyType = TKeyType.U8
                    resultKey.Data = CByte(data)
                Case TKeyType.U16.ToString
                    resultKey.KeyType = TKeyType.U16
                    resultKey.Data = CUShort(data)
                Case TKeyType.U32.ToString
                    resultKey.KeyType = TKeyType.U32
                    resultKey.Data = CUInt(data)
                Case TKeyType.FLT.ToString
                    resultKey.KeyType = TKeyType.FLT
                    resultKey.Data = CSng(data)
                Case TKeyType.DBL.ToString
                    resultKey.KeyType = TKeyType.DBL
                    resultKey.Data = CDbl(data)
                Case TKeyType.STR.ToString
                    resultKey.KeyType = TKeyType.STR
                    resultKey.Data = data
                Case TKeyType.HEX.ToString
                    resultKey.KeyType = TKeyType.HEX
                    ' The hex text is turned back into the Byte array that DataToString prints.
                    resultKey.Data = System.Runtime.Remoting.Metadata.W3cXsd2001.SoapHexBinary.Parse(data).Value
                Case TKeyType.QTB.ToString
                    resultKey.KeyType = TKeyType.QTB
                    resultKey.Data = data
                Case Else
                    ' An unrecognised type name yields Nothing, so the caller skips the line.
                    Return Nothing
            End Select
            resultKey.Section = section
            resultKey.KeyName = keyname
            Return resultKey
        End Function


        ''' <summary>
        ''' Diagnostic dump that gives every key as "Section:KeyName=TYPE:value". It is not the file
        ''' layout that ReadSROMFromBuffer parses.
        ''' </summary>
        Public Function ToRawString() As String
            Dim ans As String = MODULE_BOARD_PART_NUM_PREFIX & Me.ModuleBoardPartNumber & vbCrLf
            For Each list As SROMKeyList In keyLists
                ans = ans & vbCrLf & "SROM#" & list.SROMNumber & vbCrLf
                ans = ans & list.ToRawString
            Next
            Return ans
        End Function

    End Class

    ''' <summary>
    ''' The single exception type used here for read, parse and open failures. Messages carry the
    ''' failing file or line.
    ''' </summary>
    Friend Class SROMException
        Inherits ApplicationException

        Public Sub New(ByVal messageValue As String)
            MyBase.New(messageValue)
        End Sub

    End Class

End Namespace
