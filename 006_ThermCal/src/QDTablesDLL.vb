' Wraps a native calibration-table library so that managed code can build thermometer tables,
' query them, and send them to a file, a database, or a module over CAN. A Table object gets a
' handle from the library in its constructor, and every later method passes that handle back.
' MRTable swaps the handle for one of a two-dimensional (temperature and field) table and routes
' each call to the matching MR entry point. Every native call returns a Short, and HandleError
' turns any negative value into a QDTablesDLLException whose text comes from ErrorString. Strings
' come back through fixed byte buffers that are decoded as ASCII. Module writes must follow a set
' order: a RAM write polls the module over CAN until it reports the table ready, and an SROM write
' is preceded by SetPreOperational and followed by a commit.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Outer container whose private constants sizing the string buffers are visible to the nested
''' Table and MRTable classes.
''' </summary>
Friend Class QDTablesDLL

#Region "Class variables and enums"

  'Max seconds to wait for the table to be processed
  Private Const TABLE_PROCESSING_TIMEOUT_SECONDS As Integer = 10

  'Max number of characters in table ID
  Const TABLE_ID_MAX_LEN As Integer = 100

  'Max number of characters in table string
  Const TABLE_STRING_MAX_LEN As Integer = 10000

  ''' <summary>
  ''' Axis transforms passed to the library as Short. The numbers matter because CFG files give
  ''' these codes as plain integers.
  ''' </summary>
  Public Enum TLinearizationCodes
    Linear = 0
    Inverse = 1
    Log_e = 2
    Sqrt = 3
    Log_10 = 4
  End Enum

#End Region

#Region "Imports from DLL"

  ''' <summary>
  ''' P/Invoke declarations. Each function returns a Short where a negative value is a
  ''' TQDTableDllErrors code. For NewCalTable and NewMRCalTable, a non-negative value is a handle.
  ''' Strings go out as ANSI through the explicit LPStr marshalling. Byte arrays are passed as
  ''' LPArray so that the library writes into the managed buffer, up to the length argument.
  ''' </summary>
  Private Class DLLCOM

    'ErrorCode=SetLinearizationCodes(TableHandle,X_code,Y_code)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function SetLinearizationCodes( _
     ByVal table_handle As Short, _
     ByVal x_code As Short, _
     ByVal y_code As Short) _
     As Short
    End Function

    'ErrorCode=SetCalTableID(Tablehandle,ThermometerSerialNo,ID,Comment)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function SetCalTableID( _
     ByVal table_handle As Short, _
     <MarshalAs(UnmanagedType.LPStr)> ByVal thermometer_serial_no As String, _
     <MarshalAs(UnmanagedType.LPStr)> ByVal table_id As String, _
     <MarshalAs(UnmanagedType.LPStr)> ByVal comment As String) _
     As Short
    End Function

    'ErrorCode=GetTableID(Tablehandle,ID_Bytes(),Buffer_Length)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function GetTableID( _
     ByVal table_handle As Short, _
     <MarshalAs(UnmanagedType.LPArray)> ByVal id_bytes As Byte(), _
     ByVal buffer_length As Short) _
     As Short
    End Function

    'TableHandle=NewCalTable()
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function NewCalTable() As Short
    End Function

    'ErrorCode=AddPointToTable(TableHandle,Res,Temp)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function AddPointToCalTable( _
     ByVal table_handle As Short, _
     ByVal resistance As Single, _
     ByVal temperature As Single) _
     As Short
    End Function

    'ErrorCode=WriteCalTableToFile(TableHandle,Filename)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function WriteCalTableToFile( _
     ByVal table_handle As Short, _
     <MarshalAs(UnmanagedType.LPStr)> ByVal filename As String) _
     As Short
    End Function

    'ErrorCode=ExtrapolateCalTable(TableHandle,max_T,min_T)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function ExtrapolateCalTable( _
     ByVal table_handle As Short, _
     ByVal max_temperature As Single, _
     ByVal min_temperature As Single) _
     As Short
    End Function

    'ErrorCode=GetInterpolatedTemperature(TableHandle,Res,Temp)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function GetInterpolatedTemperature( _
     ByVal table_handle As Short, _
     ByVal resistance As Single, _
     ByRef temperature As Single) _
     As Short
    End Function

    'ErrorCode=GetCalTableStr(TableHandle,Mybyte(),Length)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function GetCalTableStr( _
     ByVal table_handle As Short, _
     <MarshalAs(UnmanagedType.LPArray)> ByVal table_string_bytes() As Byte, _
     ByVal length As Short) _
     As Short
    End Function

    'ErrorCode=SendCalTableToDatabase(TableHandle)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function SendCalTableToDatabase( _
     ByVal table_handle As Short) _
     As Short
    End Function

    'ErrorCode=GetCalTableFromDatabase(TableHandle,TableID)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function GetCalTableFromDatabase( _
     ByVal table_handle As Short, _
     <MarshalAs(UnmanagedType.LPStr)> ByVal TableID As String) _
     As Short
    End Function

    'ErrorCode=WriteCalTableToModuleRAM(TableHandle, NodeID, TableNumber_in_node)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function WriteCalTableToModuleRAM( _
     ByVal table_handle As Short, _
     ByVal module_number As Short, _
     ByVal table_number As Short) _
     As Short
    End Function

    'ErrorCode=WriteCalTableToModuleSROM(TableHandle, NodeID, SROM_Number, SectionName)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function WriteCalTableToModuleSROM( _
     ByVal table_handle As Short, _
     ByVal module_number As Short, _
     ByVal srom_number As Short, _
     <MarshalAs(UnmanagedType.LPStr)> ByVal section_name As String) _
     As Short
    End Function

    'TableHandle=NewMRCalTable()
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function NewMRCalTable() As Short
    End Function

    'ErrorCode=AddPointToMRCalTable(TableHandle,Temp, Field, Correction)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function AddPointToMRCalTable( _
     ByVal table_handle As Short, _
     ByVal temperature As Single, _
     ByVal field As Single, _
     ByVal correction As Single) _
     As Short
    End Function

    'ErrorCode=WriteMRCalTableToFile(TableHandle,Filename)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function WriteMRCalTableToFile( _
     ByVal table_handle As Short, _
     <MarshalAs(UnmanagedType.LPStr)> ByVal filename As String) _
     As Short
    End Function

    'ErrorCode=ExtrapolateMRCalTable(TableHandle,max_T,min_T,max_B,min_B)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function ExtrapolateMRCalTable( _
     ByVal table_handle As Short, _
     ByVal max_temperature As Single, _
     ByVal min_temperature As Single, _
     ByVal max_field As Single, _
     ByVal min_field As Single) _
     As Short
    End Function

    'ErrorCode=GetCorrectedTemperature(TableHandle,Temp,Field,CorrTemp)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function GetCorrectedTemperature( _
     ByVal table_handle As Short, _
     ByVal temperature As Single, _
     ByVal field As Single, _
     ByRef corrected_temperature As Single) _
     As Short
    End Function

    'ErrorCode=GetMRCalTableStr(TableHandle,Mybyte(),Length)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function GetMRCalTableStr( _
     ByVal table_handle As Short, _
     <MarshalAs(UnmanagedType.LPArray)> ByVal table_string_bytes() As Byte, _
     ByVal length As Short) _
     As Short
    End Function

    'ErrorCode=SendMRCalTableToDatabase(TableHandle)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function SendMRCalTableToDatabase( _
     ByVal table_handle As Short) _
     As Short
    End Function

    'ErrorCode=GetMRCalTableFromDatabase(TableHandle,TableID)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function GetMRCalTableFromDatabase( _
     ByVal table_handle As Short, _
     <MarshalAs(UnmanagedType.LPStr)> ByVal TableID As String) _
     As Short
    End Function

    'ErrorCode=WriteMRCalTableToModuleRAM(TableHandle, NodeID, TableNumber_in_node)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function WriteMRCalTableToModuleRAM( _
     ByVal table_handle As Short, _
     ByVal module_number As Short, _
     ByVal table_number As Short) _
     As Short
    End Function

    'ErrorCode=WriteMRCalTableToModuleSROM(TableHandle, NodeID, SROM_Number, SectionName)
    <DllImportAttribute("StdCall_QDTables.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function WriteMRCalTableToModuleSROM( _
     ByVal table_handle As Short, _
     ByVal module_number As Short, _
     ByVal srom_number As Short, _
     <MarshalAs(UnmanagedType.LPStr)> ByVal section_name As String) _
     As Short
    End Function

#Region "Public Shared subroutines"

    ''' <summary>
    ''' The whole buffer is decoded, not just the part before the first terminator. Every null byte
    ''' is removed wherever it sits, so the unused zero-filled tail of a fresh buffer disappears.
    ''' ASCIIEncoding turns bytes above 127 into '?'.
    ''' </summary>
    Public Shared Function ConvertStringFromDLL(ByRef string_bytes() As Byte) As String
      Dim str As New System.Text.ASCIIEncoding
      Dim retstr As String
      retstr = str.GetString(string_bytes)
      'Strip the string of any null characters
      Return retstr.Replace(Chr(0), "")
    End Function

    ''' <summary>
    ''' Only negative codes throw. Zero and positive values, including valid handles cast to this
    ''' enum, pass through silently, which is why constructors can feed a handle straight in.
    ''' </summary>
    Public Shared Sub HandleError(ByVal ErrorCode As TQDTableDllErrors)
      If ErrorCode < TQDTableDllErrors.NO_ERROR Then
        Throw New QDTablesDLLException("Table error: " & ErrorString(ErrorCode))
      End If
    End Sub

    ''' <summary>
    ''' Maps each known code to a message. Codes not in the enum, such as -16, fall to Case Else and
    ''' give "Unknown error".
    ''' </summary>
    Public Shared Function ErrorString(ByVal errorCode As TQDTableDllErrors) As String
      Select Case errorCode
        Case TQDTableDllErrors.NO_ERROR
          Return "No error"
        Case TQDTableDllErrors.TOO_MANY_HANDLES
          Return "Too many tables"
        Case TQDTableDllErrors.INVALID_HANDLE
          Return "Table handle not assigned"
        Case TQDTableDllErrors.TOO_MANY_POINTS
          Return "Too many points in table"
        Case TQDTableDllErrors.INVALID_INDEX
          Return "Invalid table index"
        Case TQDTableDllErrors.NOT_A_HANDLE
          Return "Invalid table handle"
        Case TQDTableDllErrors.INVALID_LIN_CODE
          Return "Invalid linearization code"
        Case TQDTableDllErrors.TABLE_GEN_ERROR
          Return "Failed to generate table"
        Case TQDTableDllErrors.FILEIO_ERROR
          Return "File I/O error"
        Case TQDTableDllErrors.DB_DLL_ERROR
          Return "Failed to load database dll"
        Case TQDTableDllErrors.DB_CONNECTION_ERROR
          Return "Failed to connect to database"
        Case TQDTableDllErrors.TOO_FEW_POINTS
          Return "Too few points in table"
        Case TQDTableDllErrors.TRUNCATED_STRING
          Return "Table ID string was truncated"
        Case TQDTableDllErrors.TABLE_NOT_FOUND
          Return "Table not found in database"
        Case TQDTableDllErrors.END_OF_LIST_FOUND
          Return "??"
        Case TQDTableDllErrors.WRONG_TABLE_TYPE
          Return "Wrong table type from database (looks like 2D table but expected 1D table)"
        Case TQDTableDllErrors.CAN_SDO_ABORTED_ERROR
          Return "CAN SDO communication aborted"
        Case TQDTableDllErrors.GEN_NODE_ERROR
          Return "Bad node ID"
        Case TQDTableDllErrors.TABLE_CHECK_ERROR
          Return "Invalid table"
        Case TQDTableDllErrors.GEN_SDO_ABORTED_ERROR
          Return "Generic SDO abort error"
        Case TQDTableDllErrors.GEN_CAN_ERROR
          Return "Generic CAN error"
        Case Else
          Return "Unknown error"
      End Select
    End Function

#End Region

#Region "Private enums"

    'Error codes returned by the DLL
    Public Enum TQDTableDllErrors
      ''' <summary>
      ''' Codes -1 to -15 describe table, file and database failures. Codes from -100 down describe
      ''' CAN and node communication failures.
      ''' </summary>
      NO_ERROR = 0
      TOO_MANY_HANDLES = -1
      INVALID_HANDLE = -2
      TOO_MANY_POINTS = -3
      INVALID_INDEX = -4
      NOT_A_HANDLE = -5
      INVALID_LIN_CODE = -6
      TABLE_GEN_ERROR = -7
      FILEIO_ERROR = -8
      DB_DLL_ERROR = -9
      DB_CONNECTION_ERROR = -10
      TOO_FEW_POINTS = -11
      TRUNCATED_STRING = -12
      TABLE_NOT_FOUND = -13
      END_OF_LIST_FOUND = -14
      WRONG_TABLE_TYPE = -15
      CAN_SDO_ABORTED_ERROR = -100
      GEN_NODE_ERROR = -101
      TABLE_CHECK_ERROR = -102
      GEN_SDO_ABORTED_ERROR = -103
      GEN_CAN_ERROR = -104
    End Enum

#End Region

  End Class

#End Region

  ''' <summary>
  ''' Holds one native 1D table through Handle. Overridable members let MRTable send the same
  ''' operations to the MR entry points.
  ''' </summary>
  Friend Class Table

#Region "Class variables and constructors"

    'Table handle for the DLL
    Protected Handle As Short

    'Serial ROM communication class
    Protected srom As ThermCal.QDSROM.SROMComm = QDSROM.SROMComm.Instance()

    ''' <summary>
    ''' A missing DLL shows up only at the first call into it, so that call is wrapped here. A
    ''' negative handle is the DLL's error code, and it throws.
    ''' </summary>
    Public Sub New()
      Try
        'Make a new table in the dll and store the handle
        Handle = DLLCOM.NewCalTable()
        ' A failed allocation returns a negative code in place of a handle. That code is cast to
        ' the error enum and thrown here, so no Table object exists with an error code as its
        ' handle.
        DLLCOM.HandleError(CType(Handle, DLLCOM.TQDTableDllErrors))
      Catch ex As DllNotFoundException
        Throw New QDTablesDLLException("Unable to find StdCall_QDTables.dll.")
      End Try
    End Sub

    ''' <summary>
    ''' Reads the first line that starts with "TABLE" in any case, so "TableX" also matches. Comma
    ''' fields 1 and 2 are the x and y linearization codes. Everything after the first "#0" is a
    ''' list of x,y pairs, and trailing semicolons are ignored. The first number must follow "#0"
    ''' directly, because a leading comma gives an empty field that the parse rejects. Codes are set
    ''' before any point is added. Example: fields "1,2" give Inverse for x and Log_e for y.
    ''' </summary>
    Public Sub New(ByVal cfgFile As String)
      ' Runs outside the Try below, so a missing DLL still reports its own message and does not
      ' become the generic invalid-file message.
      Me.New()

      Try

        ' Any failure from here on, such as a missing file, a bad number, or a DLL error while
        ' adding a point, is caught at the end and replaced with one generic message.
        Dim allRead() As String = System.IO.File.ReadAllLines(cfgFile)

        Dim cfgRead As String = ""

        For Each line As String In allRead
          If line.ToUpper.StartsWith("TABLE") Then
            cfgRead = line
            Exit For
          End If
        Next
        ' This throw is inside the Try, so the caller receives the generic message from the Catch.
        ' After this check, fields 1 and 2 go through CInt and a cast to TLinearizationCodes with
        ' no range check, so a value such as 7 reaches the DLL unchanged.
        If cfgRead = "" Then Throw New QDTablesDLLException("Could not find TABLE line in " & cfgFile)

        'Set the table codes
        SetCodes(CType(CInt(cfgRead.Split(","c)(1)), TLinearizationCodes), CType(CInt(cfgRead.Split(","c)(2)), TLinearizationCodes))

        'Strip out the ID and table string
        cfgRead = cfgRead.Substring(cfgRead.IndexOf("#0") + 2)
        ' If "#0" is absent, IndexOf gives -1 and Substring(1) keeps everything but the first
        ' character. Parsing then fails on the text that remains. Example: "1.5,20;;" becomes
        ' "1.5,20".
        cfgRead = cfgRead.TrimEnd(";"c)

        ' NaN marks "waiting for an x value". Fields pair up as x then y. With an odd number of
        ' fields, the last x is dropped without a point being added.
        Dim x As Double = Double.NaN
        Dim y As Double = Double.NaN

        'Parse table string into points
        For Each tmp As String In cfgRead.Split(","c)
          If Double.IsNaN(x) Then
            x = Double.Parse(tmp, CultureInfo.InvariantCulture)
          Else
            y = Double.Parse(tmp, CultureInfo.InvariantCulture)
            ' Values are parsed as Double with the invariant culture, so '.' is always the decimal
            ' separator. They are then narrowed to Single to match the native signature.
            AddPoint(CSng(x), CSng(y))
            x = Double.NaN
          End If
        Next

      Catch ex As Exception
        Throw New QDTablesDLLException(cfgFile & " does not appear to be a valid CFG file.")
      End Try
    End Sub


#End Region

#Region "Public Sub routines"

    ''' <summary>
    ''' Shadowed by MRTable.AddPoint, not overridden. A call through a Table-typed reference to an
    ''' MRTable runs this 1D version.
    ''' </summary>
    Public Overridable Sub AddPoint(ByVal resistance As Single, ByVal temperature As Single)
      'Add a point to the table in dll
      DLLCOM.HandleError(CType(DLLCOM.AddPointToCalTable(Handle, resistance, temperature), DLLCOM.TQDTableDllErrors))
    End Sub

    ''' <summary>
    ''' Makes the same native call as SetCodes.
    ''' </summary>
    Public Sub SetLinearizationCodes(ByVal x_code As TLinearizationCodes, ByVal y_code As TLinearizationCodes)
      DLLCOM.HandleError(CType(DLLCOM.SetLinearizationCodes(Handle, CType(x_code, Short), CType(y_code, Short)), DLLCOM.TQDTableDllErrors))
    End Sub

    Public Overridable Sub WriteToFile(ByVal filename As String)
      DLLCOM.HandleError(CType(DLLCOM.WriteCalTableToFile(Handle, filename), DLLCOM.TQDTableDllErrors))
    End Sub

    ''' <summary>
    ''' The VB parameter order (serial, comment, ID) differs from the native order (serial, ID,
    ''' comment). The arguments are reordered here.
    ''' </summary>
    Public Sub SetID(ByVal ThermometerSerialNo As String, ByVal comment As String, Optional ByVal ID As String = "")
      DLLCOM.HandleError(CType(DLLCOM.SetCalTableID(Handle, ThermometerSerialNo, ID, comment), DLLCOM.TQDTableDllErrors))
    End Sub

    Public Function ID() As String
      ' Declared with upper bound 100, so the array holds 101 bytes while the library is told 100.
      ' The extra byte stays zero, which keeps a terminator even when the ID fills the buffer.
      Dim byteArr(TABLE_ID_MAX_LEN) As Byte
      DLLCOM.HandleError(CType(DLLCOM.GetTableID(Handle, byteArr, TABLE_ID_MAX_LEN), DLLCOM.TQDTableDllErrors))
      Return DLLCOM.ConvertStringFromDLL(byteArr)
    End Function

    Public Sub SetCodes(ByVal x_code As TLinearizationCodes, ByVal y_code As TLinearizationCodes)
      DLLCOM.HandleError(CType(DLLCOM.SetLinearizationCodes(Handle, CType(x_code, Short), CType(y_code, Short)), DLLCOM.TQDTableDllErrors))
    End Sub

    ''' <summary>
    ''' Shadowed in MRTable by a four-argument version.
    ''' </summary>
    Public Sub Extrapolate(ByVal MaxTemperature As Single, ByVal MinTemperature As Single)
      DLLCOM.HandleError(CType(DLLCOM.ExtrapolateCalTable(Handle, MaxTemperature, MinTemperature), DLLCOM.TQDTableDllErrors))
    End Sub

#End Region

#Region "Public Functions and overrides"

    ''' <summary>
    ''' The library writes the result through the ByRef argument. If the call fails, HandleError
    ''' throws and the zero default of t is never returned.
    ''' </summary>
    Public Function Temperature(ByVal Resistance As Single) As Single
      Dim t As Single
      DLLCOM.HandleError(CType(DLLCOM.GetInterpolatedTemperature(Handle, Resistance, t), DLLCOM.TQDTableDllErrors))
      Return t
    End Function

    Public Overrides Function ToString() As String
      ' Holds 10001 bytes against a stated 10000. That length still fits the Short parameter,
      ' which tops out at 32767.
      Dim byteArr(TABLE_STRING_MAX_LEN) As Byte
      DLLCOM.HandleError(CType(DLLCOM.GetCalTableStr(Handle, byteArr, TABLE_STRING_MAX_LEN), DLLCOM.TQDTableDllErrors))
      Return DLLCOM.ConvertStringFromDLL(byteArr)
    End Function

    Public Overridable Sub SendToDatabase()
      DLLCOM.HandleError(CType(DLLCOM.SendCalTableToDatabase(Handle), DLLCOM.TQDTableDllErrors))
    End Sub

    Public Overridable Sub ReadFromDatabase(ByVal TableID As String)
      DLLCOM.HandleError(CType(DLLCOM.GetCalTableFromDatabase(Handle, TableID), DLLCOM.TQDTableDllErrors))
    End Sub

    ''' <summary>
    ''' A successful native write only hands over the table. The method then waits until the module
    ''' reports it has processed the table, or throws.
    ''' </summary>
    Public Overridable Sub WriteToModuleRAM(ByVal Node As Short, ByVal TableNumber_in_node As Short)
      DLLCOM.HandleError(CType(DLLCOM.WriteCalTableToModuleRAM(Handle, Node, TableNumber_in_node), DLLCOM.TQDTableDllErrors))

      Dim can As QdCan = QdCan.Instance(False)

      ' Each pass sleeps first, then reads a U8 from object 0x6800 subindex 9. It returns as soon
      ' as that value equals 1. A CANException counts as "not ready yet", while other exceptions
      ' propagate. Total wait is about 10 seconds plus the time of the reads.
      For i As Integer = 1 To TABLE_PROCESSING_TIMEOUT_SECONDS
        System.Threading.Thread.Sleep(1000) 'Wait 1 second to make sure TCM had time to process the table.
        Try
          If can.ReadSDO(Node, &H6800L, &H9L, TCanType.U8, 0) = 1 Then Return
        Catch ex As CANException
          'Wasn't found yet.
        End Try
      Next

      'If the loop was terminated due to time out, throw exception
      Throw New QDTablesDLLException("TCM on node " & CStr(Node) & " failed to process table within " & CStr(QDTablesDLL.TABLE_PROCESSING_TIMEOUT_SECONDS) & " seconds.")

    End Sub

    ''' <summary>
    ''' Order matters here. The node is put into PreOperational state before the write, and the
    ''' selected SROM is committed only after the write succeeds, because a failed write throws
    ''' before the commit.
    ''' </summary>
    Public Overridable Sub WriteToModuleSROM(ByVal Node As Short, ByVal SROMNumber As Short, ByVal SectionName As String)
      QdCan.Instance(False).SetPreOperational(Node) 'Set temp comm into PreOperational state

      DLLCOM.HandleError(CType(DLLCOM.WriteCalTableToModuleSROM(Handle, Node, SROMNumber, SectionName), DLLCOM.TQDTableDllErrors))
      srom.commitCurrentlySelectedSROM(Node)
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Shares Handle and the CAN wait logic with Table but uses the MR entry points. Its AddPoint,
  ''' Extrapolate and Temperature are Shadows, not Overrides, so they are reached only through an
  ''' MRTable-typed reference.
  ''' </summary>
  Friend Class MRTable
    Inherits Table

    Public Sub New()
      ' The base constructor first allocates a 1D table handle. That handle is then overwritten by
      ' the MR handle below.
      MyBase.New()
      Try
        'Make a new table in the dll and store the handle
        Handle = DLLCOM.NewMRCalTable()
        ' As in Table, a negative value here is an error code and throws before the object is
        ' usable.
        DLLCOM.HandleError(CType(Handle, DLLCOM.TQDTableDllErrors))
      Catch ex As DllNotFoundException
        Throw New QDTablesDLLException("Unable to find StdCall_QDTables.dll.")
      End Try
    End Sub

    Public Shadows Sub AddPoint(ByVal temperature As Single, ByVal field As Single, ByVal correction As Single)
      'Add a point to the table in dll
      DLLCOM.HandleError(CType(DLLCOM.AddPointToMRCalTable(Handle, temperature, field, correction), DLLCOM.TQDTableDllErrors))
    End Sub

    Public Overrides Sub WriteToFile(ByVal filename As String)
      DLLCOM.HandleError(CType(DLLCOM.WriteMRCalTableToFile(Handle, filename), DLLCOM.TQDTableDllErrors))
    End Sub

    Public Shadows Sub Extrapolate(ByVal MaxTemperature As Single, ByVal MinTemperature As Single, ByVal MaxField As Single, ByVal MinField As Single)
      DLLCOM.HandleError(CType(DLLCOM.ExtrapolateMRCalTable(Handle, MaxTemperature, MinTemperature, MaxField, MinField), DLLCOM.TQDTableDllErrors))
    End Sub

    ''' <summary>
    ''' Returns the temperature corrected for field. The library fills CorrectedTemperature through
    ''' the ByRef argument.
    ''' </summary>
    Public Shadows Function Temperature(ByVal ApparentTemperature As Single, ByVal Field As Single) As Single
      Dim CorrectedTemperature As Single
      DLLCOM.HandleError(CType(DLLCOM.GetCorrectedTemperature(Handle, ApparentTemperature, Field, CorrectedTemperature), DLLCOM.TQDTableDllErrors))
      Return CorrectedTemperature
    End Function

    Public Overrides Function ToString() As String
      ' Uses the same 10001-byte buffer and 10000 length as Table.ToString, but reads the MR
      ' string form.
      Dim byteArr(TABLE_STRING_MAX_LEN) As Byte
      DLLCOM.HandleError(CType(DLLCOM.GetMRCalTableStr(Handle, byteArr, TABLE_STRING_MAX_LEN), DLLCOM.TQDTableDllErrors))
      Return DLLCOM.ConvertStringFromDLL(byteArr)
    End Function

    Public Overrides Sub SendToDatabase()
      DLLCOM.HandleError(CType(DLLCOM.SendMRCalTableToDatabase(Handle), DLLCOM.TQDTableDllErrors))
    End Sub

    Public Overrides Sub ReadFromDatabase(ByVal TableID As String)
      DLLCOM.HandleError(CType(DLLCOM.GetMRCalTableFromDatabase(Handle, TableID), DLLCOM.TQDTableDllErrors))
    End Sub

    Public Overrides Sub WriteToModuleRAM(ByVal Node As Short, ByVal TableNumber_in_node As Short)
      DLLCOM.HandleError(CType(DLLCOM.WriteMRCalTableToModuleRAM(Handle, Node, TableNumber_in_node), DLLCOM.TQDTableDllErrors))

      Dim can As QdCan = QdCan.Instance(False)

      ' Same polling scheme as Table.WriteToModuleRAM, except that readiness is read from object
      ' 0x6802 subindex 0xA.
      For i As Integer = 1 To TABLE_PROCESSING_TIMEOUT_SECONDS
        System.Threading.Thread.Sleep(1000) 'Wait 1 second to make sure TCM had time to process the MR table.
        Try
          If can.ReadSDO(Node, &H6802L, &HAL, TCanType.U8, 0) = 1 Then Return
        Catch ex As CANException
          'Wasn't found yet.
        End Try
      Next

      'If the loop was terminated due to time out, throw exception
      Throw New QDTablesDLLException("TCM on node " & CStr(Node) & " failed to process MR table within " & CStr(QDTablesDLL.TABLE_PROCESSING_TIMEOUT_SECONDS) & " seconds.")

    End Sub

    ''' <summary>
    ''' Same order as the 1D version (PreOperational, then write, then commit), using the MR SROM
    ''' entry point.
    ''' </summary>
    Public Overrides Sub WriteToModuleSROM(ByVal Node As Short, ByVal SROMNumber As Short, ByVal SectionName As String)
      QdCan.Instance(False).SetPreOperational(Node) 'Set temp comm into PreOperational state

      DLLCOM.HandleError(CType(DLLCOM.WriteMRCalTableToModuleSROM(Handle, Node, SROMNumber, SectionName), DLLCOM.TQDTableDllErrors))
      srom.commitCurrentlySelectedSROM(Node)
    End Sub

  End Class

  ''' <summary>
  ''' The only exception type thrown by this wrapper, both for DLL error codes and for problems
  ''' loading a CFG file or the DLL.
  ''' </summary>
  Public Class QDTablesDLLException
    Inherits System.ApplicationException
    Public Sub New(ByVal message As String)
      MyBase.New(message)
    End Sub
  End Class

End Class
