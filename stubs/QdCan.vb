' Stand-in for the CAN library (the QdCan class, its enums and PDOData) and for the cryostat's CAN
' nodes behind it: the nodes are simulated by one object dictionary, steered by a device file.
'
' Device file, named by the environment variable QDCAN_DEVICE (no variable: every node present,
' every value 0). One entry a line; a line starting with # is a comment, and so is " # ..." after
' an entry (outside quotes):
'   5 6300 3 960                     reading: node (decimal), index (hex), subindex (decimal), value
'   5 100A 0 02.01.06                a value is the rest of the line; quotes are optional
'   absent 7                         every call to node 7 throws CANException
'   when 5 6010 1 = 3 then 5 6010 2 = 3    when the code writes 3 there, the device sets this
'   when 5 6400 1 = * then 5 6400 3 = *    * matches any written value / copies the written value
' Numbers are invariant (1.5); node and subindex are decimal and the index hex, unless written 0x..
' or &H... A reaction compares the written value with its own read as the written type; the value
' it sets sets off no further reaction. A value is stored as written (converted to its type) and
' read as the type asked for; a file value is read as the type asked for.
' The file is read again whenever it changes (or QDCAN_DEVICE names another file, which starts a
' fresh device): its readings are applied again over the dictionary (values the code wrote stay
' elsewhere), its absent nodes and reactions replace the old ones. Instance(True) starts afresh.
' When QDCAN_LOG names a file, each WriteSDO and NMT command is appended to it as one line:
'   write 5 6300 3 960 / operational 5 / preoperational 5 / reset

Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO

''' <summary>
''' Data type of an SDO value.
''' </summary>
Public Enum TCanType
    S8
    U8
    S16
    U16
    S32
    U32
    S64
    U64
    F32
    F64
    STR
    Bin
End Enum

''' <summary>
''' Access rule of an SDO, checked by the callers' CanVar classes.
''' </summary>
Public Enum TCanAttr
    RO
    WO
    RW
    WhoCares
End Enum

''' <summary>
''' Type of an SROM key. ThermCal uses the short names (UNK ... QTB), the warm system test the long
''' ones (kUndefined ... kDomain); both name the same values.
''' ThermCal's SROM.vb writes and reads key types by ToString, which must give the short names. For
''' a value with two names .NET does not say which one ToString gives; Mono's pick depends on the
''' order of declaration, and this order (long name first for 2, 5 and 8) gives the short name for
''' every value under Mono 6.8. Keep it.
''' </summary>
Public Enum TKeyType
    UNK = 0
    kUndefined = 0
    S8 = 1
    kSEight = 1
    kSSixteen = 2
    S16 = 2
    S32 = 3
    kSThirtyTwo = 3
    U8 = 4
    kUEight = 4
    kUSixteen = 5
    U16 = 5
    U32 = 6
    kUThirtyTwo = 6
    FLT = 7
    kFloat = 7
    kDouble = 8
    DBL = 8
    STR = 9
    kString = 9
    HEX = 10
    kDomain = 10
    QTB = 11
End Enum

''' <summary>
''' CANopen PDO helpers.
''' </summary>
Public Class PDOData
    ''' <summary>
    ''' The CANopen default COB-ID of transmit PDO pdoNum (1 to 4) of a node:
    ''' &amp;H180 + (pdoNum - 1) * &amp;H100 + node.
    ''' </summary>
    Public Shared Function COBIDFromNodeAndPDONum(ByVal node As Integer, ByVal pdoNum As Integer) As Integer
        Return &H180 + (pdoNum - 1) * &H100 + node
    End Function
End Class

''' <summary>
''' The CAN interface: one shared instance. SDO reads and writes go to a simulated object dictionary
''' keyed by (node, index, subindex). Safe to call from several threads.
''' </summary>
Public Class QdCan

    Public Delegate Sub MyDoEventsDelegate()

    ''' <summary>
    ''' A reaction of the device file: when the code writes WhenValue to WhenKey, ThenValue goes to
    ''' ThenKey. A value of Nothing is the file's *.
    ''' </summary>
    Private Class Reaction
        Public WhenKey As Long
        Public WhenValue As String
        Public ThenKey As Long
        Public ThenValue As String
    End Class

    Private Shared ReadOnly Lock As New Object
    Private Shared TheInstance As QdCan

    ' The simulated nodes, shared by every instance.
    Private Shared ReadOnly Values As New Dictionary(Of Long, Object)
    Private Shared ReadOnly AbsentNodes As New HashSet(Of Integer)
    Private Shared Reactions As New List(Of Reaction)
    Private Shared LoadedPath As String
    Private Shared LoadedStamp As String

    Private iAttempts As Integer = 1

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The shared instance. With reset True the interface is reset (logged as "reset"): the stand-in
    ''' then also forgets every value written so far and reads the device file from scratch.
    ''' </summary>
    Public Shared Function Instance(Optional ByVal reset As Boolean = False) As QdCan
        SyncLock Lock
            If TheInstance Is Nothing Then TheInstance = New QdCan
            If reset Then
                Log("reset")
                LoadedPath = Nothing
                LoadedStamp = Nothing
                ClearDevice()
            End If
            Return TheInstance
        End SyncLock
    End Function

    ''' <summary>
    ''' How many times a failed SDO transfer is tried. The stand-in never fails a transfer to a
    ''' present node, so the number is only kept.
    ''' </summary>
    Public Property attempts() As Integer
        Get
            Return iAttempts
        End Get
        Set(ByVal value As Integer)
            iAttempts = value
        End Set
    End Property

    ''' <summary>
    ''' The same setting as attempts.
    ''' </summary>
    Public Property numberOfAttempts() As Integer
        Get
            Return iAttempts
        End Get
        Set(ByVal value As Integer)
            iAttempts = value
        End Set
    End Property

    ''' <summary>
    ''' Reads an SDO: the stored value as the requested type (never set: 0 of that type, "" for STR,
    ''' an empty Byte() for Bin). sdo (the SDO channel) is not used.
    ''' </summary>
    Public Function ReadSDO(ByVal node As Integer, ByVal index As Integer, ByVal subindex As Integer, ByVal type As TCanType, Optional ByVal sdo As Integer = 0) As Object
        SyncLock Lock
            CheckNode(node)
            Dim stored As Object = Nothing
            Values.TryGetValue(MakeKey(node, index, subindex), stored)
            Try
                Return ConvertTo(stored, type)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                Throw New FormatException(String.Format("QdCan stand-in: value '{0}' of node {1} {2:X4} {3} can't be read as {4}.", stored, node, index, subindex, type), ex)
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Writes an SDO: stores the value converted to the type (integers wrap as on the bus), logs it
    ''' and performs the device file's reactions to it.
    ''' </summary>
    Public Sub WriteSDO(ByVal node As Integer, ByVal index As Integer, ByVal subindex As Integer, ByVal value As Object, ByVal type As TCanType)
        SyncLock Lock
            CheckNode(node)
            Dim typed As Object = ConvertTo(value, type)
            Dim key As Long = MakeKey(node, index, subindex)
            Values(key) = typed
            Log(String.Format(CultureInfo.InvariantCulture, "write {0} {1:X4} {2} {3}", node, index, subindex, FormatValue(typed)))
            For Each r As Reaction In Reactions
                If r.WhenKey = key AndAlso (r.WhenValue Is Nothing OrElse SameValue(typed, r.WhenValue, type)) Then
                    Values(r.ThenKey) = If(r.ThenValue Is Nothing, typed, r.ThenValue)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' NMT: puts a node into the operational state (logged as "operational node").
    ''' </summary>
    Public Sub SetOperational(ByVal node As Integer)
        SyncLock Lock
            CheckNode(node)
            Log("operational " & node.ToString(CultureInfo.InvariantCulture))
        End SyncLock
    End Sub

    ''' <summary>
    ''' NMT: puts a node into the pre-operational state (logged as "preoperational node").
    ''' </summary>
    Public Sub SetPreOperational(ByVal node As Integer)
        SyncLock Lock
            CheckNode(node)
            Log("preoperational " & node.ToString(CultureInfo.InvariantCulture))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Registers a node with the interface; throws CANException when the node is absent.
    ''' </summary>
    Public Sub AddNode(ByVal node As Integer)
        SyncLock Lock
            CheckNode(node)
        End SyncLock
    End Sub

#Region "Device"

    Private Shared Function MakeKey(ByVal node As Integer, ByVal index As Integer, ByVal subindex As Integer) As Long
        Return (CLng(node) << 24) Or (CLng(index And &HFFFF) << 8) Or CLng(subindex And &HFF)
    End Function

    ''' <summary>
    ''' Brings the device up to date with its file, then throws CANException if the node is absent.
    ''' </summary>
    Private Shared Sub CheckNode(ByVal node As Integer)
        LoadDevice()
        If AbsentNodes.Contains(node) Then
            Throw New CANException("CAN node " & node.ToString(CultureInfo.InvariantCulture) & " does not answer.")
        End If
    End Sub

    Private Shared Sub ClearDevice()
        Values.Clear()
        AbsentNodes.Clear()
        Reactions = New List(Of Reaction)
    End Sub

    ''' <summary>
    ''' Reads the device file when QDCAN_DEVICE names another file than last time or the file has
    ''' changed (write time or length). Another file starts a fresh device.
    ''' </summary>
    Private Shared Sub LoadDevice()
        Dim path As String = Environment.GetEnvironmentVariable("QDCAN_DEVICE")
        If String.IsNullOrEmpty(path) Then path = Nothing
        If path <> LoadedPath Then
            ClearDevice()
            LoadedPath = path
            LoadedStamp = Nothing
        End If
        If path Is Nothing Then Return

        Dim info As New FileInfo(path)
        Dim stamp As String = "missing"
        If info.Exists Then stamp = info.LastWriteTimeUtc.Ticks.ToString(CultureInfo.InvariantCulture) & "/" & info.Length.ToString(CultureInfo.InvariantCulture)
        If stamp = LoadedStamp Then Return

        Dim lines As New List(Of String)
        If info.Exists Then
            Try
                Using reader As New StreamReader(New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
                    Do
                        Dim line As String = reader.ReadLine()
                        If line Is Nothing Then Exit Do
                        lines.Add(line)
                    Loop
                End Using
            Catch ex As IOException
                Return ' being written: try again on the next call
            End Try
        Else
            Console.Error.WriteLine("QdCan stand-in: device file " & path & " not found; every node present, every value 0.")
        End If

        AbsentNodes.Clear()
        Reactions = New List(Of Reaction)
        For i As Integer = 0 To lines.Count - 1
            Try
                ParseLine(lines(i))
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is IndexOutOfRangeException
                Console.Error.WriteLine(String.Format("QdCan stand-in: {0} line {1} ignored: {2}", path, i + 1, lines(i)))
            End Try
        Next
        LoadedStamp = stamp
    End Sub

    ''' <summary>
    ''' One line of the device file: a reading, an absent node or a reaction.
    ''' </summary>
    Private Shared Sub ParseLine(ByVal line As String)
        line = StripComment(line).Trim()
        If line.Length = 0 Then Return
        Dim firstWord As String = line.Split(" "c, ControlChars.Tab)(0).ToLowerInvariant()

        If firstWord = "absent" Then
            AbsentNodes.Add(Integer.Parse(line.Substring(6).Trim(), CultureInfo.InvariantCulture))
        ElseIf firstWord = "when" Then
            Dim thenAt As Integer = line.IndexOf(" then ", StringComparison.OrdinalIgnoreCase)
            If thenAt < 0 Then Throw New FormatException("no 'then'")
            Dim r As New Reaction
            ParseAssignment(line.Substring(4, thenAt - 4), r.WhenKey, r.WhenValue)
            ParseAssignment(line.Substring(thenAt + 6), r.ThenKey, r.ThenValue)
            Reactions.Add(r)
        Else
            Dim parts() As String = line.Split(New Char() {" "c, ControlChars.Tab}, 4, StringSplitOptions.RemoveEmptyEntries)
            Dim value As String = Unquote(parts(3).Trim())
            Values(MakeKey(ParseNumber(parts(0), False), ParseNumber(parts(1), True), ParseNumber(parts(2), False))) = value
        End If
    End Sub

    ''' <summary>
    ''' "node index subindex = value" of a reaction; value Nothing for *.
    ''' </summary>
    Private Shared Sub ParseAssignment(ByVal text As String, ByRef key As Long, ByRef value As String)
        Dim eq As Integer = text.IndexOf("="c)
        If eq < 0 Then Throw New FormatException("no '='")
        Dim parts() As String = text.Substring(0, eq).Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length <> 3 Then Throw New FormatException("node index subindex expected")
        key = MakeKey(ParseNumber(parts(0), False), ParseNumber(parts(1), True), ParseNumber(parts(2), False))
        Dim raw As String = text.Substring(eq + 1).Trim()
        value = If(raw = "*", Nothing, Unquote(raw))
    End Sub

    ''' <summary>
    ''' A number of the file: hex when isHex or when written 0x... or &amp;H...
    ''' </summary>
    Private Shared Function ParseNumber(ByVal text As String, ByVal isHex As Boolean) As Integer
        text = text.Trim()
        If text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) OrElse text.StartsWith("&H", StringComparison.OrdinalIgnoreCase) Then
            text = text.Substring(2)
            isHex = True
        End If
        If isHex Then Return Integer.Parse(text, NumberStyles.HexNumber, CultureInfo.InvariantCulture)
        Return Integer.Parse(text, NumberStyles.Integer, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Cuts a # comment: at the start of the line or after a blank, outside quotes.
    ''' </summary>
    Private Shared Function StripComment(ByVal line As String) As String
        Dim inQuotes As Boolean = False
        For i As Integer = 0 To line.Length - 1
            Dim c As Char = line(i)
            If c = """"c Then
                inQuotes = Not inQuotes
            ElseIf c = "#"c AndAlso Not inQuotes AndAlso (i = 0 OrElse Char.IsWhiteSpace(line(i - 1))) Then
                Return line.Substring(0, i)
            End If
        Next
        Return line
    End Function

    Private Shared Function Unquote(ByVal text As String) As String
        If text.Length >= 2 AndAlso text.StartsWith("""") AndAlso text.EndsWith("""") Then Return text.Substring(1, text.Length - 2)
        Return text
    End Function

    ''' <summary>
    ''' Appends one line to the file named by QDCAN_LOG, if any.
    ''' </summary>
    Private Shared Sub Log(ByVal line As String)
        Dim path As String = Environment.GetEnvironmentVariable("QDCAN_LOG")
        If String.IsNullOrEmpty(path) Then Return
        Try
            File.AppendAllText(path, line & Environment.NewLine)
        Catch ex As IOException
            Console.Error.WriteLine("QdCan stand-in: can't write log " & path & ": " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Values"

    ''' <summary>
    ''' A value (a number, a String from the device file, a Byte()) as the CAN type's .NET type:
    ''' SByte, Byte, Short, UShort, Integer, UInteger, Long, ULong, Single, Double, String, Byte().
    ''' Integers keep their low bytes, as on the bus (a U32 write of -1 reads back 4294967295).
    ''' </summary>
    Private Shared Function ConvertTo(ByVal value As Object, ByVal type As TCanType) As Object
        Select Case type
            Case TCanType.STR
                If value Is Nothing Then Return ""
                If TypeOf value Is Byte() Then Return System.Text.Encoding.ASCII.GetString(CType(value, Byte())).TrimEnd(ChrW(0))
                Return Convert.ToString(value, CultureInfo.InvariantCulture)
            Case TCanType.Bin
                If value Is Nothing Then Return New Byte() {}
                If TypeOf value Is Byte() Then Return CType(value, Byte()).Clone()
                Return TextToBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
            Case TCanType.F32
                Return CSng(ToDouble(value))
            Case TCanType.F64
                Return ToDouble(value)
        End Select

        Dim bytes() As Byte
        If TypeOf value Is ULong Then
            bytes = BitConverter.GetBytes(CULng(value))
        Else
            bytes = BitConverter.GetBytes(ToLong(value))
        End If
        Select Case type
            Case TCanType.S8
                Return CSByte(If(bytes(0) > 127, CInt(bytes(0)) - 256, CInt(bytes(0))))
            Case TCanType.U8
                Return bytes(0)
            Case TCanType.S16
                Return BitConverter.ToInt16(bytes, 0)
            Case TCanType.U16
                Return BitConverter.ToUInt16(bytes, 0)
            Case TCanType.S32
                Return BitConverter.ToInt32(bytes, 0)
            Case TCanType.U32
                Return BitConverter.ToUInt32(bytes, 0)
            Case TCanType.U64
                Return BitConverter.ToUInt64(bytes, 0)
            Case Else
                Return BitConverter.ToInt64(bytes, 0)
        End Select
    End Function

    Private Shared Function ToDouble(ByVal value As Object) As Double
        If value Is Nothing Then Return 0
        If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
        If TypeOf value Is String Then
            Dim text As String = CStr(value).Trim()
            If text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) OrElse text.StartsWith("&H", StringComparison.OrdinalIgnoreCase) Then
                Return Long.Parse(text.Substring(2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
            End If
            Return Double.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture)
        End If
        Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ToLong(ByVal value As Object) As Long
        If value Is Nothing Then Return 0
        If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
        If TypeOf value Is String Then
            Dim text As String = CStr(value).Trim()
            Dim result As Long
            If Long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then Return result
            Dim unsigned As ULong
            If ULong.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, unsigned) Then Return BitConverter.ToInt64(BitConverter.GetBytes(unsigned), 0)
            Return CLng(Math.Round(ToDouble(text)))
        End If
        If TypeOf value Is Single OrElse TypeOf value Is Double OrElse TypeOf value Is Decimal Then Return CLng(Math.Round(Convert.ToDouble(value)))
        Return Convert.ToInt64(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Bin from text: hex bytes ("0A FF 01" or "0AFF01"); other text gives its ASCII bytes.
    ''' </summary>
    Private Shared Function TextToBytes(ByVal text As String) As Byte()
        Dim hex As String = text.Replace(" ", "").Replace("-", "")
        If hex.Length Mod 2 = 0 Then
            Dim result(hex.Length \ 2 - 1) As Byte
            Dim ok As Boolean = True
            For i As Integer = 0 To result.Length - 1
                If Not Byte.TryParse(hex.Substring(2 * i, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, result(i)) Then ok = False
            Next
            If ok Then Return result
        End If
        Return System.Text.Encoding.ASCII.GetBytes(text)
    End Function

    ''' <summary>
    ''' Whether a written value equals a reaction's value read as the same type.
    ''' </summary>
    Private Shared Function SameValue(ByVal typed As Object, ByVal text As String, ByVal type As TCanType) As Boolean
        Dim other As Object
        Try
            other = ConvertTo(text, type)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is InvalidCastException
            Return False
        End Try
        If TypeOf typed Is Byte() Then Return FormatValue(typed) = FormatValue(other)
        Return typed.Equals(other)
    End Function

    ''' <summary>
    ''' A value as the log writes it: invariant numbers, strings as they are, Bin as hex bytes.
    ''' </summary>
    Private Shared Function FormatValue(ByVal value As Object) As String
        If TypeOf value Is Byte() Then Return BitConverter.ToString(CType(value, Byte())).Replace("-", " ")
        If TypeOf value Is Single Then Return CSng(value).ToString("R", CultureInfo.InvariantCulture)
        If TypeOf value Is Double Then Return CDbl(value).ToString("R", CultureInfo.InvariantCulture)
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

#End Region

End Class
