Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' Class to output data to a MultiVu-compatible file.
''' </summary>
''' <remarks></remarks>
Class MultiVuDataFile
    Implements IDisposable

	' Declare priate field variables
	Private ColumnList As Collection
	Private FNS As String
	Private FS As FileStream
	Private HaveWrittenHeader As Boolean
	Private UTF8Enc As New System.Text.UTF8Encoding()

	Public Const CommentColHeader As String = "Comment"
	Public Const TimeColHeader As String = "Time Stamp (sec)"

	ReadOnly Property Version() As Long
		Get
			Version = CLng(Split("$Rev: 34241 $", " ")(1))
		End Get
	End Property

	Sub New()
		' Add columns for Comments and Time Stamps
		HaveWrittenHeader = False
		ColumnList = New Collection
		AddColumn(CommentColHeader)
		AddColumn(TimeColHeader, TStartupAxisType.mvStartupAxisX)
	End Sub

	Function GetCommentCol() As String
		Return CommentColHeader
	End Function

	Function GetTimeCol() As String
		Return TimeColHeader
	End Function


    ' Attempts to create a new file and any necessary parent folder(s), Returns True if new file is created, else False
    Private Function CreateFile(ByVal FileName As String) As Boolean
        Dim FilePath As String = ""

        ' Build the entire file path, create any folder(s) as necessary
        Try
            ' GetFullPath resolves a relative name against the current directory.
            FilePath = Path.GetDirectoryName(Path.GetFullPath(FileName))

            ' GetDirectoryName may return Nothing (certain situations), when perhaps its called on a path that points to a root Volume
            ' Need to test and throw exception if such an argument ever arises
            If FilePath Is Nothing Then Throw New MultiVuFileException("Invalid file path: " & FileName & ". Please use a valid path.")

        Catch ex As Exception
            ' i.e. Could be a path (or name) containing invalid characters?
            ' May also be path to a non-existent drive (or a local drive with no media inserted---a floppy! etc)
            Dim FilePathPart As String = FileName.Substring(0, Math.Max(FileName.LastIndexOf("\"), 0))

            ' Invalid characters are reported for the folder part first, then the file name, each
            ' listed once. Otherwise the original error is rethrown as a MultiVuFileException.
            If FilePathPart.IndexOfAny(Path.GetInvalidPathChars) <> -1 Then
                Throw New MultiVuFileException(System.String.Format("File path ({0}) contains illegal characters ({1}).", FilePathPart, String.Join(" ", (From ch In FilePathPart.ToCharArray Where Path.GetInvalidPathChars.Contains(ch) Select s = ch.ToString).Distinct.ToArray)))
            End If

            Dim FileNamePart As String = FileName.Substring(FileName.LastIndexOf("\") + 1)
            If FileNamePart.IndexOfAny(Path.GetInvalidFileNameChars) <> -1 Then
                Throw New MultiVuFileException(System.String.Format("File name ({0}) contains illegal characters ({1}).", FileNamePart, String.Join(" ", (From ch In FileNamePart.ToCharArray Where Path.GetInvalidFileNameChars.Contains(ch) Select s = ch.ToString).Distinct.ToArray)))
            End If

            Throw New MultiVuFileException(ex.Message)
        End Try

        Try
            ' Creates every missing parent folder and does nothing if the folder already exists.
            Directory.CreateDirectory(FilePath)
        Catch ex As Exception
            Throw New MultiVuFileException("Failed to create directory " & FilePath & ". Verify that you have permission to create this directory.")
        End Try

        ' Try to open a file stream, if the file does not exist it will be created.
        FNS = FileName  'Set the file name (path) attribute 
        OpenFile()


        ' True only when the file is empty after opening, so an existing zero-length file is
        ' treated as new and gets a header. A file with any content takes the append path instead.
        CreateFile = (FS.Length = 0)
        CloseFile()
    End Function

	Private Sub OpenFile()
		' Up to 10 tries 100 ms apart, about one second in all, before giving up. Attempts reaches
		' 0 only when every try has failed.
		Dim Attempts As Integer = 10
        While Attempts > 0
            Try
                ' OpenOrCreate never truncates, so earlier rows survive. FileShare.Read lets
                ' another program read the file while this stream is open.
                FS = New FileStream(FNS, FileMode.OpenOrCreate, FileAccess.Write, FileShare.Read)
            Catch ex As Exception
                Attempts -= 1
                System.Threading.Thread.Sleep(100)
                Continue While
            End Try
            Exit While
        End While
        If Attempts = 0 Then
            Throw New MultiVuFileException("Failed to open MultiVu data file after multiple tries. Verify that you have permission to write to " & FNS & ".")
        End If

    End Sub

    Private Sub CloseFile()
        FS.Close()
    End Sub

    Private Sub QuickWrite(ByVal LineS As String)
        ' Every line goes to the current end of the file, so rows already in the file are never
        ' overwritten.
        FS.Seek(0, SeekOrigin.End)
        FS.Write(UTF8Enc.GetBytes(LineS), 0, UTF8Enc.GetByteCount(LineS))
        ' Each line ends with vbNewLine (CR LF). No byte-order mark is written, because only
        ' GetBytes output reaches the stream.
        FS.Write(UTF8Enc.GetBytes(vbNewLine), 0, UTF8Enc.GetByteCount(vbNewLine))
    End Sub

	Shared Sub OpenAFileInMultiVu(ByVal FileName As String)
		Dim vu As Object = Utils.MultiVu(True)
        ' Late-bound call, skipped when no instance is returned.
        If Not IsNothing(vu) Then CallByName(vu, "DisplayGraph", CallType.Method, 0, FileName)
	End Sub

    Sub OpenInMultiVu()
        OpenAFileInMultiVu(FNS)
    End Sub

	Sub ShowInExplorer()
		' "/select" opens Explorer with the file highlighted. The quotes keep paths with spaces
		' intact.
		Process.Start("explorer.exe", String.Format("/select, ""{0}""", FNS))
	End Sub

	Public Function FileName()
		Return FNS
	End Function

	''' <summary>
	''' Adds a column to the MultiVu data file.
	''' </summary>
	''' <param name="Key">Key used when referring to the column, usually the name that appears on startup plot.</param>
	''' <param name="Label">Label used as the first entry in a column.</param>
	''' <param name="StartupAxis">Specifys whether the column appears on the startup plot.</param>
	''' <param name="ScaleType">The scale type (logarithmic or linear).</param>
	''' <param name="Persistent">If True, then previous column values will be written if not updated.</param>
	''' <param name="FieldGroup">Specifies which fields to display together if using FieldGroups.</param>
	''' <remarks></remarks>
	Sub AddColumn(ByVal Key As String, ByVal Label As String, Optional ByVal StartupAxis As TStartupAxisType = TStartupAxisType.mvStartupAxisNone, Optional ByVal ScaleType As TScaleType = TScaleType.mvLinearScale, Optional ByVal Persistent As Boolean = False, Optional ByVal FieldGroup As String = "")
		'Adds a column to the MultiVu data file
		'Column label cannot contain quotes
		If Label.Contains("""") Then
			' Labels are written wrapped in quotes with no escaping, so a quote inside a label
			' would break the column title line.
			Throw New MultiVuFileException("Quotes are not allowed in column labels: " & vbNewLine & Label)
		End If

		'Cannot add column if file header has already been written
		If HaveWrittenHeader Then
			Throw New MultiVuFileException(String.Format("Not adding column '{0}' because the file header has already been written to file '{1}'.", Label, FNS))
		End If

		' Adding an existing key replaces that column. The replacement gets a new index after the
		' current highest one.
		If ColumnList.Contains(Key) Then
			ColumnList.Remove(Key)
		End If

		'Only one column can appear on the startup X axis
		If StartupAxis And TStartupAxisType.mvStartupAxisX Then
			For Each eachCol As DataColumn In (From thisCol As DataColumn In ColumnList Where thisCol.StartupAxis And TStartupAxisType.mvStartupAxisX)
				eachCol.StartupAxis = eachCol.StartupAxis And Not TStartupAxisType.mvStartupAxisX
			Next
		End If

		Dim col As New DataColumn
		col.Label = Label
		Select Case Label
			Case CommentColHeader : col.index = 1
			Case TimeColHeader : col.index = 2
			' The first column added after Comment (1) and Time (2) gets 2 + 1 = 3, the next 4,
			' and so on. Max would fail on an empty list, and the constructor avoids that because
			' its two columns take fixed indices.
			Case Else : col.index = (From eachCol In ColumnList Select eachCol.index).Max + 1 ' If this is the first column after the time columns, then we should get 2 + 1 = 3.
		End Select
		col.StartupAxis = StartupAxis
		col.ScaleType = ScaleType
		col.Persistent = Persistent
		col.FieldGroup = FieldGroup
		col.IsFresh = False
		col.Value = Nothing

		ColumnList.Add(col, Key)
    End Sub

    Sub AddColumn(ByVal Label As String, Optional ByVal StartupAxis As TStartupAxisType = TStartupAxisType.mvStartupAxisNone, Optional ByVal ScaleType As TScaleType = TScaleType.mvLinearScale, Optional ByVal Persistent As Boolean = False, Optional ByVal FieldGroup As String = "")
        Me.AddColumn(Label, Label, StartupAxis, ScaleType, Persistent, FieldGroup)
    End Sub

	Sub AddMultipleColumns(ByVal ParamArray ColumnNames() As Object)
		Dim ColumnNo As Integer
		For ColumnNo = LBound(ColumnNames) To UBound(ColumnNames)
			AddColumn(CType(ColumnNames(ColumnNo), String))
		Next 'ColumnNo
	End Sub

	''' <summary>
	''' Create a file and write the header. 
	''' Also checks that the file is valid when appending to an existing file
	''' </summary>
	''' <param name="FileName">Full file name path.</param>
	''' <param name="Title">Title to appear on startup plot.</param>
	''' <param name="timeUnits">Units used when recording time stamps.</param>
	''' <param name="timeMode">Whether time stamps are recorded relative to the file open time.</param>
	''' <remarks></remarks>
	Sub CreateFileAndWriteHeader(ByVal FileName As String, ByVal Title As String, Optional ByVal timeUnits As TTimeUnits = TTimeUnits.mvSeconds, Optional ByVal timeMode As TTimeMode = TTimeMode.mvRelative)
		'Tries to create a file and write a header; if it's unsucessful, check that we can append to the existing file
        If Not CreateFile(FileName) Then
            Dim ColTitleLine As String = Nothing
            Dim EOH As Boolean = True
            ' The first line after the exact line "[Data]" holds the column titles. Everything
            ' before it is header.
            For Each eachLine In IO.File.ReadAllLines(FileName)
                If EOH Then
                    EOH = Not eachLine.Equals("[Data]")
                Else
                    ColTitleLine = eachLine
                    Exit For
                End If
            Next
            'Read column titles form file, checking first to make sure that we have a [Data] section
            If Not IsNothing(ColTitleLine) Then
                'Compare column titles to this collection's column titles
                Dim ColTitleArray As String() = parseCSVLine(ColTitleLine)
                If Not ColumnList.Count = ColTitleArray.Count Then
                    Throw New MultiVuFileException(String.Format("Failed to append to existing file '{0}' - mismatch in number of columns.", FileName))
                End If

                Dim col As New DataColumn()
                For ColIdx As Integer = 1 To ColumnList.Count
                    col = CType(ColumnList.Item(ColIdx), DataColumn)
                    ' Titles are matched by position and exact text against this object's columns
                    ' in the order they were added.
                    If Not col.Label = ColTitleArray(ColIdx - 1) Then
                        Throw New MultiVuFileException(String.Format("Failed to append to existing file '{0}' - mismatch in column titles:{1} New title: ""{2}"" {3} Existing title: ""{4}""", FileName, vbNewLine, col.Label, vbNewLine, ColTitleArray(ColIdx - 1)))
                    End If
                Next ColIdx
                ' A matching file is appended to without writing another header.
                Return
            Else
                'No [Data] section in file. Just start adding columns...
                HaveWrittenHeader = True
                ' An existing file with no "[Data]" line gets no header. Rows are appended
                ' directly, and AddColumn now throws.
                Return
            End If
        End If

		HaveWrittenHeader = True

		' Try to create the file
		OpenFile()

		' Write the [Header]
		QuickWrite("[Header]")
        QuickWrite("; Copyright 1997-2011, PelroZo, Inc. All rights reserved.")
        ' The date format holds a comma, so the date and the time fill two separate fields after
        ' the time stamp.
        QuickWrite(String.Format(CultureInfo.InvariantCulture, "FILEOPENTIME, {0}, {1}", Utils.GetTimestamp(), Date.Now.ToString("M/d/yyyy, h:mm:ss tt")))
		QuickWrite(String.Format("BYAPP, MultiVuDataFile VB.NET class (Rev {0})", Version))
		QuickWrite(String.Format("TITLE, {0}", Title))
		QuickWrite("DATATYPE, COMMENT,1")
		QuickWrite("DATATYPE, TIME,2")
		' Any unit other than minutes is written as SECONDS, and any mode other than absolute as
		' RELATIVE.
		QuickWrite(String.Format("TIMEMODE, {0}, {1}", If(timeUnits = TTimeUnits.mvMinutes, "MINUTES", "SECONDS"), IIf(timeMode = TTimeMode.mvAbsolute, "ABSOLUTE", "RELATIVE")))

		'FieldGroups
		Dim FieldGroupList As New List(Of String)

		For Each eachCol As DataColumn In ColumnList
			If (eachCol.FieldGroup <> "") And Not (FieldGroupList.Contains(eachCol.FieldGroup)) Then
				FieldGroupList.Add(eachCol.FieldGroup)
			End If
		Next eachCol

		For Each eachFieldGroup In FieldGroupList
			'nested function to pass current field group name
			Dim thisFieldGroup As String = eachFieldGroup
			Dim ColumnNumberList As New List(Of String)
			' Columns with an empty group belong to every group. With Comment(1) and Time(2)
			' ungrouped and A(3) in "G1", the line is "FIELDGROUP, G1, 1, 2, 3".
			For Each eachCol In (From col As DataColumn In ColumnList Where col.FieldGroup = thisFieldGroup Or col.FieldGroup = "") 'if col.FieldGroup="", it belongs to all groups!
				ColumnNumberList.Add(eachCol.index)
			Next eachCol
			QuickWrite(String.Join(", ", "FIELDGROUP", thisFieldGroup, String.Join(", ", ColumnNumberList.ToArray)))
		Next eachFieldGroup
		QuickWrite("STARTUPGROUP, All")

        ' Only the lowest-index X column is written.
        For Each eachCol As DataColumn In From thisCol As DataColumn In ColumnList Where (thisCol.StartupAxis And TStartupAxisType.mvStartupAxisX) Order By thisCol.index
            QuickWrite(String.Format("STARTUPAXIS, X, {0}, {1}, AUTO", eachCol.index, ScaleTypeString(eachCol.ScaleType)))
            Exit For
        Next eachCol
		Dim Y = 0
        For Each eachCol As DataColumn In From thisCol As DataColumn In ColumnList Where thisCol.StartupAxis > TStartupAxisType.mvStartupAxisX Order By thisCol.index
			For i = 1 To 4
                ' Bit (1 << i) selects axis Y{i} for i = 1 to 4, so one column can appear on
                ' several Y axes.
                If (eachCol.StartupAxis And (1 << i)) Then
                    Y += 1
                    QuickWrite(String.Format("STARTUPAXIS, Y{0}, {1}, {2}, AUTO", i, eachCol.index, ScaleTypeString(eachCol.ScaleType)))
                    ' At most four Y entries are written across all columns, and later ones are
                    ' dropped.
                    If Y >= 4 Then Exit For
                End If
            Next i
			If Y >= 4 Then Exit For
		Next eachCol

		' Write the [Data] Section
		QuickWrite("[Data]")
		Dim Line As New List(Of String)
		For Each eachCol In From col As DataColumn In ColumnList Order By col.index Select col.Label
            Line.Add(String.Concat("""", eachCol, """"))
		Next
		QuickWrite(String.Join(",", Line.ToArray))

		CloseFile()
	End Sub

	''' <summary>
	''' Gets a MultiVu-compatible scale type string from a TScaleType enum value
	''' </summary>
	''' <param name="ScaleType">Logarithmic or linear.</param>
	''' <remarks></remarks>
	Private Function ScaleTypeString(ByVal ScaleType As TScaleType) As String
		'Gets a MultiVu-compatible scale type string from a TScaleType enum value
		ScaleTypeString = "LINEAR"
		If ScaleType = TScaleType.mvLogScale Then ScaleTypeString = "LOG"
	End Function

	''' <summary>
	''' Writes a value to the specified column.
	''' </summary>
	''' <param name="columnKey">The column's key.</param>
	''' <param name="Value">Value to add, if column is not persistent then this will only last for the current write then the column will need to be updated before writing again.</param>
	''' <remarks></remarks>
	Sub SetValue(ByVal columnKey As String, ByVal Value As Object)
		' Sets the value in the specified column, this also maybe called to update a persistent column
		' Values must be added before writing a line.  If a column is not persistent, it must be updated before 
		' every call to the WriteData or WriteDataUsingArray procedure, otherwise NULL values will be written.
		Dim col As DataColumn
		Try
			col = CType(ColumnList.Item(columnKey), DataColumn)
		Catch ex As Exception
			Throw New MultiVuFileException(String.Format("Error writing value '{0}' to column '{1}'. Column not found.", Value, columnKey))
		End Try

		'Remove commas from comments
		If columnKey = CommentColHeader Or TypeOf (Value) Is String Then
			' Rows are joined with bare commas and no quoting, so a comma in any string value
			' would shift the later columns. Commas become semicolons instead.
			Value = CType(If(Value, ""), String).Replace(",", ";")
		End If

		'Add Extra digits for Double and Single types
		If TypeOf (Value) Is Single Then
			' The "R" format keeps enough digits for the text to parse back to the same Single or
			' Double.
			col.Value = CType(Value, Single).ToString("R", CultureInfo.InvariantCulture)
		ElseIf TypeOf (Value) Is Double Then
			col.Value = CType(Value, Double).ToString("R", CultureInfo.InvariantCulture)
		Else
			col.Value = Value
		End If
		col.IsFresh = True
    End Sub


	''' <summary>
	''' Gets the value in the specified column.
	''' </summary>
	''' <param name="columnKey">The column' key.</param>
	''' <remarks></remarks>
	Function GetValue(ByVal columnKey As String) As Object
		Dim col As DataColumn
		Try
			col = CType(ColumnList.Item(columnKey), DataColumn)
		Catch ex As Exception
			GetValue = Nothing
			Throw New MultiVuFileException(String.Format("Error getting value from column '{0}'. Column not found.", columnKey))
		End Try
		GetValue = col.Value
		'no need to set IsFresh =False, it will get reset with SetValue()
	End Function

	Function GetFreshStatus(ByVal columnlabel As String) As Object
		Dim col As DataColumn

		Try
			col = CType(ColumnList.Item(columnlabel), DataColumn)
		Catch ex As Exception
			GetFreshStatus = False
			Throw New MultiVuFileException(String.Format("Error getting value from column '{0}'. Column not found.", columnlabel))
		End Try
		GetFreshStatus = col.IsFresh
	End Function

	Sub SetFreshStatus(ByVal key As String, ByVal status As Boolean)
		Dim col As DataColumn
		Try
			col = CType(ColumnList.Item(key), DataColumn)
			col.IsFresh = status
		Catch ex As Exception
			Throw New MultiVuFileException(String.Format("Error setting value for column '{0}'. Column not found.", key))
		End Try

	End Sub

	''' <summary>
	''' Writes to the data columns and updates the last time stamp.
	''' </summary>
	''' <param name="GetTimeNow">True gets current time and writes it to the time column, False leaves it with the last time stamp.</param>
	''' <remarks></remarks>
	Sub WriteData(Optional ByVal GetTimeNow As Boolean = True)
		'Writes to the data columns and updates the last time stamp
		'If GetTimeNow is True, the time column is set to the current time
        SyncLock Me
            If GetTimeNow Then SetValue(TimeColHeader, Utils.GetTimestamp())

            'Write values to file
            Dim Line() As String = (From eachCol In ColumnList
                                    Let Value = If(Not IsNothing(eachCol.Value) And (eachCol.Persistent Or eachCol.IsFresh), CStr(eachCol.Value), "")
                                    Order By eachCol.index
                                    Select Value).ToArray

            ' The file is opened and closed for each row, so every row is flushed and the file is
            ' not held open between rows.
            OpenFile()
            QuickWrite(String.Join(",", Line))
            CloseFile()
            ' Clearing the flags after the write makes non-persistent columns write empty fields
            ' on the next row unless SetValue is called again.
            For Each updatedColumn As DataColumn In (From eachColumn In ColumnList Where CType(eachColumn, DataColumn).IsFresh)
                updatedColumn.IsFresh = False
            Next
        End SyncLock
	End Sub

	''' <summary>
	''' Writes data using an array of values.
	''' </summary>
	''' <param name="Array">values in the form of ("ColName1", value[,] "ColName2", value[,], ...)</param>
	''' <param name="GetTimeNow"></param>
	''' <remarks></remarks>
	Sub WriteDataUsingArray(ByVal Array() As Object, Optional ByVal GetTimeNow As Boolean = True)
		'Sets values using a comma-delimited array,
		' then writes the data to file,
		' then updates the time stamp using the current time
		'If GetTimeNow is False, the last time stamp is used

		'Calculate the number of elements; should be even
		Dim numberOfItems As Integer = UBound(Array) - LBound(Array) + 1
		' The array must hold key/value pairs, so an odd count is rejected before any value is
		' set.
		If numberOfItems Mod 2 <> 0 Then
			Throw New MultiVuFileException(String.Format("Error in WriteDataUsingArray(). Array() contains {0} entries. It should contain an even number of entries", numberOfItems))
		End If

		' Enter column name and value as entries in the array
		For ArrayIndex As Integer = LBound(Array) To UBound(Array) - 1 Step 2
			' If a key is not found, pairs set before it stay set and fresh.
			SetValue(CType(Array(ArrayIndex), String), Array(ArrayIndex + 1))
		Next ArrayIndex

		WriteData(GetTimeNow)
	End Sub

	''' <summary>
	''' Reads in the data region of an existing MultiVu-compatible file and returns
	''' a collection of data lines.
	''' </summary>
	''' <param name="filePath">Full path to an existing data file.</param>
	''' <returns>A collection of data from the existing file. Each line read from the [Data] section in the file is 
	''' represented by one collection item. Each item is itself a collection with the column titles as keys and the values 
	''' written as items. This essentially creates a table of values indexed by column titles (for each row of data).</returns>
	''' <remarks></remarks>
	Shared Function parseMVuDataFile(ByVal filePath As String) As Collection
		Dim dataTable As New Collection
		Dim ColTitleLine As String = Nothing
		Dim EOH As Boolean = True
		' Lines before "[Data]" are skipped, and the next line gives the column titles. A file
		' without "[Data]" returns an empty collection.
		For Each eachLine In IO.File.ReadAllLines(filePath)
			If EOH Then
				EOH = Not eachLine.Equals("[Data]")
			ElseIf IsNothing(ColTitleLine) Then
				ColTitleLine = eachLine
			Else
				dataTable.Add(parseMVuDataFileLine(eachLine, ColTitleLine))
			End If
		Next

		Return dataTable
	End Function

	''' <summary>
	''' Reads in a line from a data region of an existing MultiVu-compatible file and returns
	''' a collection of data values, indexed on column titles.
	''' </summary>
	''' <param name="line">A line from the [Data] section of a data file.</param>
	''' <param name="columnHeaders">A line from the column headers of a data file.</param>
	''' <returns>The provided data line is processed and a Collection object is returned.</returns>
	''' <remarks>The collection returned uses column titles as the keys and the file values as the items.</remarks>
	Private Shared Function parseMVuDataFileLine(ByVal line As String, ByVal columnHeaders As String) As Collection
		Dim headerarray() As String = parseCSVLine(columnHeaders)
		Dim lineArray() As String = parseCSVLine(line)

		If Not lineArray.Count = headerarray.Count Then
			Throw New MultiVuFileException("Error in parseMVuDataFileLine(). Line contains a different number of values than the header.")
		End If

		Dim lineCol As New Collection
		For ColIdx As Integer = LBound(lineArray) To UBound(lineArray)
			' Empty fields become Nothing, numeric text becomes Double, and anything else stays a
			' string.
			If lineArray(ColIdx) = "" Then
				' Keys are the column titles, so two columns with the same title make Add throw.
				lineCol.Add(Nothing, headerarray(ColIdx))
			ElseIf IsNumeric(lineArray(ColIdx)) Then
				lineCol.Add(Double.Parse(lineArray(ColIdx), CultureInfo.InvariantCulture), headerarray(ColIdx))
			Else
				lineCol.Add(lineArray(ColIdx), headerarray(ColIdx))
			End If
		Next

		Return lineCol
	End Function

	Private Shared Function parseCSVLine(ByVal line As String) As String()
		' TextFieldParser strips the quotes around quoted fields, so titles come back without
		' them.
		Dim csvParse As New Microsoft.VisualBasic.FileIO.TextFieldParser(New StringReader(line))
		With csvParse
			.SetDelimiters({","})
		End With

		Try
			parseCSVLine = csvParse.ReadFields()
		Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
			Throw New MultiVuFileException("Malformed line in file. Unable to process: " & vbNewLine & line)
		End Try

	End Function

#Region " IDisposable Support "
	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				' The stream is normally closed already after each operation. This covers a stream
				' left open by an exception.
				If Not IsNothing(FS) Then FS.Dispose()
			End If
		End If
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class

''' <summary>
''' Raised for every data file failure in this file.
''' </summary>
Class MultiVuFileException
    Inherits ApplicationException
    Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
