Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Data

''' <summary>
''' A two-column (x, y) Double table kept sorted by x. It loads from and saves to .tab files and
''' exports a config string.
''' </summary>
Public Class QDTable
  Implements IDisposable

#Region "Private Declarations"
  Private Const NO_LABEL As String = "No label"
  ''' <summary>
  ''' Applied only in the TableId setter.
  ''' </summary>
  Private Const TABLE_ID_MAX_LEN As Integer = 16
  '
  ' Pre/Post functions
  '
  Public Enum TTableFunc
    Linear = 0
    Inverse
    Log
    Sqrt
    Log10
  End Enum
  ''' <summary>
  ''' Default prefix for ToConfigString.
  ''' </summary>
  Protected iStrPrefix As String = "Table 20"
  Protected iPreFunc As TTableFunc
  Protected iPostFunc As TTableFunc
  Protected iTableData As DataTable
  Protected iXLabel As String = NO_LABEL
  Protected iYLabel As String = NO_LABEL
  Protected iTableID As String
#End Region
#Region "Constructors"
  '
  ' General constructor
  '
  Sub New()
    '
    ' No initialization needed here
    '
  End Sub
  '
  ' Constructor for fresh creation of data table
  '
  Sub New(ByVal preFunc As QDTable.TTableFunc, ByVal postFunc As QDTable.TTableFunc, ByRef TableData As DataTable, ByVal TableID As String, Optional ByVal StrPrefix As String = "Table 20")

    iPreFunc = preFunc
    iPostFunc = postFunc
    iTableData = New DataTable
    iTableID = TableID
    iStrPrefix = StrPrefix

    'Validate there are two columns

    If TableData.Columns.Count <> 2 Then Throw New QDTableException("Table has wrong number of columns. Expecting 2 columns but found " & TableData.Columns.Count & " column(s).")
    'One column is labeled 'x', the other is labled 'y'
    If Not TableData.Columns.Contains("x") Then Throw New QDTableException("Table does not have an x column.")
    If Not TableData.Columns.Contains("y") Then Throw New QDTableException("Table does not have a y column.")

    ' The copy keeps later edits to the caller's table out of this one. SortTable then rebuilds
    ' into Double x/y columns, filling them by column name.
    iTableData = TableData.Copy
    'make sure it's sorted
    SortTable()
  End Sub
  '
  'Overloaded constructor to read a table from a tab file
  '
  Public Sub New(ByVal sFullPathAndFileName As String)
    'needs to open the income tab file and get everything into the Table.
    Dim sr As StreamReader = Nothing
    ' Lines before "[Data]" are header settings. The first line after it may be a column-label
    ' row, and every later line is a data row.
    Dim bInDataPortion As Boolean
    bInDataPortion = False
    Dim bProcessingColumnName As Boolean
    bProcessingColumnName = True
    Dim sInString As String
    Try
      sr = File.OpenText(sFullPathAndFileName)
    Catch e As Exception
      Throw New QDTableException("Unable to open file " & sFullPathAndFileName & ".")
    End Try
    Try
      Dim myThisTableData As DataTable
      myThisTableData = EmptyDataTableWithQDTableColumns()
      While sr.Peek() >= 0
        sInString = sr.ReadLine()
        ' On a header line, only the first key that matches is applied. Its value is the text
        ' between the following colon and the next one, trimmed.
        If Not bInDataPortion Then
          'still in the header region
          If InStr(sInString, "[Data]") Then
            bInDataPortion = True
          Else
            'look for any of the settings tht we might want.
            If SearchForStringInColonDelimitedStringAndAssignVariableToNextString(sInString, "TableID", iTableID) Then
            ElseIf SearchForStringInColonDelimitedStringAndAssignVariableToNextString(sInString, "Input_Data_Interpolation", iPreFunc) Then
            ElseIf SearchForStringInColonDelimitedStringAndAssignVariableToNextString(sInString, "Output_Data_Interpolation", iPostFunc) Then
            ElseIf SearchForStringInColonDelimitedStringAndAssignVariableToNextString(sInString, "Input_Data_Label", iXLabel) Then
            ElseIf SearchForStringInColonDelimitedStringAndAssignVariableToNextString(sInString, "Output_Data_Label", iYLabel) Then
            End If
          End If
        Else
          'processing the data portion of the table. First column is x, second is y.
          If bProcessingColumnName Then
            ' If this first row parses as two numbers, it is kept as data and the labels stay
            ' unchanged.
            ReadCommaDelimitedRowIntoDataTable(sInString, myThisTableData, True)
            bProcessingColumnName = False
          Else
            ReadCommaDelimitedRowIntoDataTable(sInString, myThisTableData, False)
          End If
        End If
      End While
      ' A file without a "[Data]" marker is rejected even if every header line was read.
      If Not bInDataPortion Then Throw New QDTableException("Did not find [Data] section.")
      iTableData = myThisTableData
      SortTable()
      ' The Finally block still closes the reader after this exit.
      Exit Sub
    Catch e As IOException
      ' Only IO errors are wrapped here. Other exceptions pass through unchanged.
      Throw New QDTableException("IO Error while reading table from .tab file: " & e.Message)
    Finally
      If sr IsNot Nothing Then
        sr.Close()
      End If
    End Try
  End Sub
#End Region
  Public Sub SaveTabFile(ByVal sFullPathAndFileName As String, Optional ByVal sAppName As String = "QDTable Class")
    ' Sorted before writing, so saved files are in ascending x order.
    SortTable()
    Dim sw As StreamWriter = Nothing
    Try
      sw = New StreamWriter(sFullPathAndFileName)
    Catch e As Exception
      Throw New QDTableException("Unable to open file " & sFullPathAndFileName & ".")
    End Try
    ' write the header
    sw.WriteLine("[Header]")
    sw.WriteLine("TITLE,")
    sw.WriteLine("BYAPP," & sAppName)
    sw.WriteLine("INFO,TableID:" & iTableID)
    ' Enums are written as their numbers, for example Log becomes 2, and the loader reads them
    ' back through the key search.
    sw.WriteLine("INFO,Input_Data_Interpolation:" & iPreFunc)
    sw.WriteLine("INFO,Output_Data_Interpolation:" & iPostFunc)
    sw.WriteLine("INFO,Input_Data_Label:" & iXLabel)
    sw.WriteLine("INFO,Output_Data_Label:" & iYLabel)
    sw.WriteLine("DATATYPE, DATA, 1, 2") 'hopefully, I'll never have to change the 1,2 part of this
    sw.WriteLine("RECORDS, ALL_RECORDS")
    'now write the data
    sw.WriteLine("[Data]")
    ' On reload, this label row goes through header detection and overwrites the INFO labels. A
    ' label that contains a comma or parses as a number is lost.
    sw.WriteLine(iXLabel & "," & iYLabel)
    Dim dr As DataRow
    For Each dr In iTableData.Rows
      sw.WriteLine("  " & CDbl(dr("x")).ToString(CultureInfo.InvariantCulture) & ", " & CDbl(dr("y")).ToString(CultureInfo.InvariantCulture))
    Next
    sw.Flush()
    sw.Close()

  End Sub
  '
  ' Reads a row of data in the form of x,y into the data table given
  ' The data is pulled in the form of two doubles, stored in columns of the data table provided
  ' In the event that there is a column header row, this routine will try to detect it and set
  ' the column labels accordingly.
  '
  ' Unrecognized input rows are skipped, and the next row attempted. This allows for
  ' unexpected notes anywhere in data section. The acceptable data format for a row of data
  ' is two plain strings representing a single number each, separated by a single comma,
  ' with any amount of white space on either side of the comma.
  '
  '0, 40 is an ok row.
  ' a, 6 is a row that will be discarded
  ' 1, Ff; is a row that will be discarded
  'j, h is a row that will be discarded if it's the first row and may be used as column labels, after that it will also be discarded
  '
  Private Sub ReadCommaDelimitedRowIntoDataTable(ByVal sRow As String, ByRef myDT As DataTable, ByVal LookForColumnHeader As Boolean)
    Dim myRow As DataRow
    'We are in our data row
    Dim s() As String
    ' Rows that don't split into exactly two comma-separated fields are skipped.
    s = Split(sRow, ",")
    If s.GetLength(0) <> 2 Then
      'we have a problem
      Exit Sub
    End If
    Dim iXval As Double
    Dim iYVal As Double
    Try
      ' Parsing uses the invariant culture. Spaces around each value are accepted, so "0, 40"
      ' parses.
      iXval = Convert.ToDouble(s(0), CultureInfo.InvariantCulture)
      iYVal = Convert.ToDouble(s(1), CultureInfo.InvariantCulture)
    Catch e As FormatException
      If LookForColumnHeader Then
        ' Labels are stored untrimmed.
        iXLabel = s(0)
        iYLabel = s(1)
        Exit Sub
      End If
      Exit Sub
    Catch o As OverflowException
      Exit Sub
    End Try

    myRow = myDT.NewRow
    myRow("x") = iXval
    myRow("y") = iYVal
    myDT.Rows.Add(myRow)

  End Sub
  '
  ' returns true if the string is found
  Private Function SearchForStringInColonDelimitedStringAndAssignVariableToNextString(ByRef stringToSearch As String, ByVal stringToFind As String, ByRef variableToAssign As Object) As Boolean
    Dim s() As String
    s = Split(stringToSearch, ":")
    Dim idx As Integer
    For idx = LBound(s) To UBound(s)
      ' A case-insensitive substring match, so the key is found inside "INFO,TableID". A key at
      ' the end of the line without a colon is not matched.
      If InStr(s(idx), stringToFind, CompareMethod.Text) Then
        'found it, and there is a following string in the array, so assign variableTo Assign to data coming after it in the array with whitespace trimmed from ends.
        If idx + 1 <= UBound(s) Then
          variableToAssign = Trim(s(idx + 1))
          Return True
        End If
      End If
    Next
    Return False
  End Function
  ''' <summary>
  ''' Replaces iTableData with a new table. References taken earlier from TableData still point to
  ''' the old, unsorted table.
  ''' </summary>
  Sub SortTable()
    Dim templateSortedTable As DataTable
    Dim rsa() As DataRow
    Dim rsaElement As DataRow
    ' Rows with equal x are all kept.
    rsa = iTableData.Select("", "x ASC")
    templateSortedTable = EmptyDataTableWithQDTableColumns()
    For Each rsaElement In rsa
      templateSortedTable.Rows.Add(rsaElement("x"), rsaElement("y"))
    Next
    iTableData = templateSortedTable
  End Sub

  ''' <summary>
  ''' The rest of the class indexes these columns by the names "x" and "y".
  ''' </summary>
  Public Shared Function EmptyDataTableWithQDTableColumns() As DataTable
    Dim dtToSend As New DataTable
    Dim dcRes1 As System.Data.DataColumn
    dcRes1 = New System.Data.DataColumn()
    dcRes1.DataType = System.Type.GetType("System.Double")
    dcRes1.ColumnName = "x"
    dtToSend.Columns.Add(dcRes1)
    dcRes1 = New System.Data.DataColumn()
    dcRes1.DataType = System.Type.GetType("System.Double")
    dcRes1.ColumnName = "y"
    dtToSend.Columns.Add(dcRes1)
    Return dtToSend
  End Function
  Function ToConfigString() As String
    SortTable()
    Dim sbRes As String
    sbRes = ""
    Dim drTemp As DataRow
    For Each drTemp In iTableData.Rows
      ' Each pass appends ",x,y". For rows (1,10) and (2,20) this builds ",1,10,2,20", and the
      ' leading comma is trimmed below. Values are narrowed to Single.
      sbRes = Join(New Object() {sbRes, CSng(drTemp("x")).ToString(CultureInfo.InvariantCulture), CSng(drTemp("y")).ToString(CultureInfo.InvariantCulture)}, ",")
    Next
    ' With prefix "Table 20", PreFunc Log and PostFunc Linear, the result is "Table 20 2 0 #0
    ' 1,10,2,20". An empty table ends in a trailing space.
    Dim myReturn() As String = New String() {StrPrefix, CStr(PreFunc), CStr(PostFunc), "#0", sbRes.TrimStart(New Char() {","c})}

    Return Join(myReturn, " ")


  End Function
  Property PreFunc() As TTableFunc
    Get
      Return iPreFunc
    End Get
    Set(ByVal value As TTableFunc)
      iPreFunc = value
    End Set
  End Property
  Property PostFunc() As TTableFunc
    Get
      Return iPostFunc
    End Get
    Set(ByVal value As TTableFunc)
      iPostFunc = value
    End Set
  End Property
  ''' <summary>
  ''' Returns the live table. Edits made through it are not re-sorted until the next SortTable.
  ''' </summary>
  ReadOnly Property TableData() As DataTable
    Get
      Return iTableData
    End Get
  End Property
  Property StrPrefix() As String
    Get
      Return iStrPrefix
    End Get
    Set(ByVal value As String)
      iStrPrefix = value
    End Set
  End Property
  Property TableId() As String
    Get
      Return iTableID
    End Get
    Set(ByVal value As String)
      ' Truncated to 16 characters. Nothing becomes an empty string.
      iTableID = Left(value, TABLE_ID_MAX_LEN)
    End Set
  End Property
  Property XLabel() As String
    Get
      Return iXLabel
    End Get
    Set(ByVal value As String)
      iXLabel = value
    End Set
  End Property
  Property YLabel() As String
    Get
      Return iYLabel
    End Get
    Set(ByVal value As String)
      iYLabel = value
    End Set
  End Property

#Region "IDisposable Support"
  Private disposedValue As Boolean ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' Disposes only the table currently held.
    If Not Me.disposedValue Then
      If disposing Then
        If Not IsNothing(iTableData) Then iTableData.Dispose()
      End If
    End If
    Me.disposedValue = True
  End Sub

  ' This code supports properly disposing of this class.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region
End Class
Public Class QDTableException
  Inherits System.ApplicationException
  Public Sub New(ByVal messageValue As String)
    MyBase.New(messageValue)
  End Sub
End Class
