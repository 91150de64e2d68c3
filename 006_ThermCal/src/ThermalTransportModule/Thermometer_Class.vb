' Handles one thermometer under calibration. It collects calibration and verification points,
' builds a resistance-to-temperature table and a two-dimensional field correction table with
' QDTablesDLL, and writes each table as a .tab file plus a .cfg file. GetReading takes a raw value
' from a configurable source (a CAN SDO, MultiVu, the TCM or a TTOModule node) and can pass it
' through those tables. SetInternalVariables must run before any TCM or TTO source is read, and
' the matching Make method must run before a table is applied in software. TTOModule wraps one CAN
' node, which it configures and reads by SDO.
Imports System.IO

Namespace ThermalTransportModule
''' <summary>
''' Wraps one CAN node by its node ID. The constructor switches the node to operational, and the
''' other methods use SDO writes and reads on objects 0x6000 and 0x6001.
''' </summary>
Friend Class TTOModule
    Private ID As Integer = 23
    Public Sub New(ByVal NodeID As Integer)
        MyBase.New()
        ID = NodeID
        Dim CAN As QdCan
        ' Any failure to get the CAN instance or set the node operational is swallowed, so
        ' construction always succeeds; later SDO calls fail on their own if the node is
        ' unreachable.
        Try
            CAN = QdCan.Instance(False)
            CAN.SetOperational(ID)
        Catch e As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Writes three float parameters to 0x6001 subindices 6, 7 and 8, then two integer parameters
    ''' to 0x6000. The excitation is divided by 1000 before it is sent, so 10000 µV is written as
    ''' 10.0.
    ''' </summary>
    Public Sub TurnOnBridgesInLimitsMode(ByVal Excitation_uV As Single)
        Dim CAN As QdCan = QdCan.Instance(False)
        CAN.WriteSDO(ID, &H6001S, 6, 1000.0, TCanType.F32)
        CAN.WriteSDO(ID, &H6001S, 7, 1000.0, TCanType.F32)
        CAN.WriteSDO(ID, &H6001S, 8, Excitation_uV / 1000.0, TCanType.F32)
        CAN.WriteSDO(ID, &H6000S, 3, 50, TCanType.S32)
        CAN.WriteSDO(ID, &H6000S, 1, 2, TCanType.U8)
    End Sub
    ''' <summary>
    ''' Channel 1 reads 0x6001 subindex 1 and channel 2 reads subindex 13; any other channel returns
    ''' NaN without touching the bus.
    ''' </summary>
    Public Function Resistance(ByVal Channel As Int16) As Single
        Dim CAN As QdCan = QdCan.Instance(False)
        Dim Ohms As Single
        If Channel = 1 Then
            Ohms = CAN.ReadSDO(ID, &H6001L, 1L, TCanType.F32, 0)
            Return Ohms
        ElseIf Channel = 2 Then
            Ohms = CAN.ReadSDO(ID, &H6001L, 13L, TCanType.F32, 0)
            Return Ohms
        End If
        Return Single.NaN
    End Function
End Class
End Namespace

Partial Public Class Thermometer
    ''' Reference temperature in K, Thermometer resistance in ohms 
    Public Structure TCalPt
        Public RefT_K, ThermR_Ohms As Double
        Public Sub New(ByVal in_RefT_Kelvin As Double, ByVal in_ThermR_Ohms As Double)
            RefT_K = in_RefT_Kelvin
            ThermR_Ohms = in_ThermR_Ohms
        End Sub
    End Structure
    ''' Actual temperature T_K, and Error in percent.
    Public Structure TVerPt
        Public T_K, Err_pct As Double
        Public Sub New(ByVal in_T_K As Double, ByVal in_Err_pct As Double)
            T_K = in_T_K
            Err_pct = in_Err_pct
        End Sub
    End Structure
    ''' MR Calibration Point: Reference temperature RefT_K, this_thermometer temperature ThisT_K, and Field in Oe
    Public Structure MRCalPt
        Public RefT_K, ThisT_K, Field_Oe As Double
        Public Sub New(ByVal in_RefT_Kelvin As Double, ByVal in_ThisThermTemperature_Kelvin As Double, ByVal in_Field_Oe As Double)
            RefT_K = in_RefT_Kelvin
            ThisT_K = in_ThisThermTemperature_Kelvin
            Field_Oe = in_Field_Oe
        End Sub
    End Structure
    ''' MR verification point: T_K and magnetoresistance error (Err_pct) at field Field_Oe
    Public Structure MRVerPt
        Public T_K, Field_Oe, Err_pct As Double
        Public Sub New(ByVal in_T_K As Double, ByVal in_Field_Oe As Double, ByVal in_Err_pct As Double)
            T_K = in_T_K
            Field_Oe = in_Field_Oe
            Err_pct = in_Err_pct
        End Sub
    End Structure
    ''' Used privately for constructing an MR Table. Reference-point temperature T_K and measured offset Offset_K from the reference point at zero field.
    Private Structure OffsetPoint
        Public T_K, Offset_K As Double
        Public Sub New(ByVal in_T_K As Double, ByVal in_Offset_K As Double)
            T_K = in_T_K
            Offset_K = in_Offset_K
        End Sub
    End Structure


    ''' <summary>
    ''' Gates only Make_RT_Table and MakeMRTable; readings and setup run whatever its value.
    ''' </summary>
    Public Enabled As Boolean = False

    Public TCMID As Integer = 3
    Public TCMChannelNumber As Integer = 1
    ''' <summary>
    ''' Read only when SetInternalVariables builds the TTOModule, so a later change has no effect
    ''' until that method runs again.
    ''' </summary>
    Public TTOID As Int16 = 23

    'The tolerances that are used to determine whether a thermometer Passes or Fails
    Public TVerPassCriterion_pct As Double = 0.5
    Public MRVerPassCriterion_pct As Double = 0.5

    ''' <summary>
    ''' Both stay Nothing until SetInternalVariables runs; TCM sources in GetReading and the
    ''' TableIDFromTCM serial source dereference TCM directly.
    ''' </summary>
    Private TCM As TemperatureControlModule.TCM
    Private TTO As ThermalTransportModule.TTOModule

    ''' <summary>
    ''' Filled by the caller. TCalData feeds Make_RT_Table and MRCalData feeds MakeMRTable; the
    ''' other lists are not read here.
    ''' </summary>
    Public TCalData As New List(Of TCalPt)
    Public TVerData As New List(Of TVerPt)
    Public MRCalData As New List(Of MRCalPt)
    Public MRVerData As New List(Of MRVerPt)

    Public CFGFileInfo As New CFGFileInfoClass()
    Public SerialNumberInfo As New SerialNumberInfoClass()
    Public TCalSetup As New SetupClass()
    Public TVerSetup As New SetupClass()
    Public MRCalSetup As New SetupClass()
    Public MRVerSetup As New SetupClass()
    Public PostTVerOperations As New PostVerificationOperationsClass()
    Public PostMRVerOperations As New PostVerificationOperationsClass()
    Public TCalDataSource As New DataSourceClass()
    Public TVerDataSource As New DataSourceClass()
    Public MRCalDataSource As New DataSourceClass()
    Public MRVerDataSource As New DataSourceClass()


    ''' <summary>
    ''' Nothing until the matching Make method runs. GetReading checks for this and throws, but
    ''' SimulatedTemperature and SimulatedTemperatureWithMRError do not.
    ''' </summary>
    Private RT_Table As QDTablesDLL.Table = Nothing
    Private MRTable As QDTablesDLL.MRTable = Nothing

    Public Sub New()
    End Sub


    Public Class CFGFileInfoClass
        Public FileName As String = ""
        Public PromptUserForFile As Boolean = False
        Public Prompt As String = "Default Prompt"
        Public StartingDirectory As String = "C:\"
    End Class
    Public Class SerialNumberInfoClass
        Public SerialNumber As String = "Unknown"
        Public Enum Sources
            GUI = 0
            TableIDFromTCM = 1
            Config = 2
            CFGFileName = 3
        End Enum
        Public Source As Sources = Sources.GUI
        Public Prompt As String = "Default prompt"
        Public KeepFirstNChars As Integer = 0
    End Class
    Public Class SetupClass
        Public PerformSetup As Boolean = False
        Public SetupHasBeenPerformed As Boolean = False
        Public GetTableFromDatabase As Boolean = False
        Public DatabaseTableID As String = "" 'TableID stored in database when a table is created by ThermCal; leave blank to use TCM's assigned serial number.
        Public GetTableFromCFGFile As Boolean = False
        Public SendTableToTCM As Boolean = False
        Public GetMRTableFromDatabase As Boolean = False
        Public DatabaseMRTableID As String = "" 'TableID stored in database when an MR table is created by ThermCal; leave blank to use the TCM's assigned serial number.
        Public SendMRTableToTCM As Boolean = False
        Public VerifyMRTableIsOff As Boolean = False
        Public VerifyMRTableIsOn As Boolean = False
        Public StartBridge As Boolean = False
        Public Excitation_uV As Double = 10000.0
        Public SetupReceivePDOForField As Boolean = False
        Public FieldPDOCOBID As Integer = &H186
        Public StartTTOBridge As Boolean = False
        Public StartUserTemp As Boolean = False

        Public UserTempThermometerCOBID As UInt32 = 0
        Public UserTempPIDBank As UInt32 = 0
    End Class
    Public Class PostVerificationOperationsClass
        Public SendTableToDatabase As Boolean = False
        Public SendTableToSROM As Boolean = False
        Public NodeID As Integer = 3  'Specifies which node to write the table to with the 0x2330 table transfer SDO. NodeID 3 means the control card, 127 means the lakeshore controller, not sure if that's the only possibility, but can be adapted as necessary.
        Public SROMNumber As Integer = 2 '0 for MultiVu, 1 for PPMS, 2 for LakeShore.
        Public SROMSection As String = "" 'Section in SROM in which to store the file. For lakeshore Section is a unique number from 5 to 127. Alternatively, section can be one of the following strings: "Both" = Use sections 126&127.
    End Class
    ''' <summary>
    ''' Chooses where GetReading gets its raw value. The SDO fields are used only with the SDO
    ''' source, and DiagThermNumber only with MultiVuDiagTemperature.
    ''' </summary>
    Public Class DataSourceClass
        Public Enum DataSources
            SDO = 0
            MultiVuTemperature = 1
            MultiVuDiagTemperature = 2
            TCMResistance = 3
            TCMTemperature = 4
            TTOResistance1 = 5
            TTOResistance2 = 6
        End Enum
        Public Source As DataSources = DataSources.MultiVuTemperature

        Public SDO_NodeID As Integer
        Public SDO_Index As Integer
        Public SDO_Subindex As Integer

        Public DiagThermNumber As Integer = 0
        Public ApplyTableInSoftware As Boolean = False
        Public ApplyMRTableInSoftware As Boolean = False
    End Class

    '''Sets some variables that need to be set internally.
    Friend Sub SetInternalVariables()
        ' Each call builds new module objects, and the TTOModule constructor sends another
        ' SetOperational to its node.
        TCM = New TemperatureControlModule.TCM(TCMID)
        TTO = New ThermalTransportModule.TTOModule(TTOID)
    End Sub

    ''' <summary>
    ''' Adds every TCalPt as a resistance/temperature pair, sets Log_e linearization on both axes
    ''' and extrapolates between MinT and MaxT. path is joined directly to the serial number, so it
    ''' must end with a separator: serial "X1" gives X1.tab and X1.cfg.
    ''' </summary>
    Friend Sub Make_RT_Table(ByVal MaxT As Single, ByVal MinT As Single, ByVal path As String)
        If Enabled = False Then Exit Sub
        ' A fresh table replaces any earlier one, so later software conversions use the latest
        ' calibration.
        RT_Table = New QDTablesDLL.Table
        'Enter all data into table.
        For Each TcalPoint As TCalPt In TCalData
            RT_Table.AddPoint(TcalPoint.ThermR_Ohms, TcalPoint.RefT_K)
        Next
        RT_Table.SetID(SerialNumberInfo.SerialNumber, "ThermCal table", "")
        RT_Table.SetLinearizationCodes(QDTablesDLL.TLinearizationCodes.Log_e, QDTablesDLL.TLinearizationCodes.Log_e)
        RT_Table.Extrapolate(MaxT, MinT)
        RT_Table.WriteToFile(path & SerialNumberInfo.SerialNumber & ".tab")
        File.WriteAllText(path & SerialNumberInfo.SerialNumber & ".cfg", "Table 0 " & RT_Table.ToString() & vbCrLf & "Table_ID 0 """ & RT_Table.ID() & """")
    End Sub
    Friend Sub MakeMRTable(ByVal MaxT As Single, ByVal MinT As Single, ByVal MaxH As Single, ByVal Path As String)
        If Enabled = False Then Exit Sub
        'Get all the data for zero-field.
        Dim ZeroFieldData As New List(Of OffsetPoint)
        For Each calPoint As MRCalPt In MRCalData
            ' Points within 10 Oe of zero count as zero field; each gives the thermometer's offset
            ' ThisT_K minus RefT_K at that reference temperature.
            If Math.Abs(calPoint.Field_Oe) < 10 Then
                ZeroFieldData.Add(New OffsetPoint(calPoint.RefT_K, calPoint.ThisT_K - calPoint.RefT_K))
            End If
        Next
        'Enter data into 2DTable.
        MRTable = New QDTablesDLL.MRTable
        For Each mrPoint As MRCalPt In MRCalData
            ' Finds the zero-field point nearest in reference temperature. Because the test is a
            ' strict less-than, the first of two equally near points wins; with no zero-field
            ' points the offset stays 0.
            Dim mininterval As Double = 1.0E+9
            Dim interval As Double = mininterval
            Dim zeroFieldOffset As Double = 0
            For Each offsetPt As OffsetPoint In ZeroFieldData
                interval = Math.Abs(mrPoint.RefT_K - offsetPt.T_K)
                If interval < mininterval Then
                    mininterval = interval
                    zeroFieldOffset = offsetPt.Offset_K
                End If
            Next
            ' Stores the fractional correction ((RefT + offset) / ThisT) - 1, keyed by this
            ' thermometer's reading and the field. Example: RefT 10, ThisT 10.3 and a zero-field
            ' offset of 0.1 give 10.1/10.3 - 1 ≈ -0.0194. The zero-field offset is added back so
            ' that only the field-dependent part remains.
            MRTable.AddPoint(mrPoint.ThisT_K, mrPoint.Field_Oe, ((mrPoint.RefT_K + zeroFieldOffset) / mrPoint.ThisT_K) - 1)
        Next
        MRTable.SetID(SerialNumberInfo.SerialNumber, "ThermCal 2D table", "")
        ' Temperature is log-linearized as in the R-T table, but the second axis uses Sqrt rather
        ' than Log_e.
        MRTable.SetLinearizationCodes(QDTablesDLL.TLinearizationCodes.Log_e, QDTablesDLL.TLinearizationCodes.Sqrt)
        MRTable.Extrapolate(MaxT, MinT, MaxH, 0)
        MRTable.WriteToFile(Path & SerialNumberInfo.SerialNumber & "-2D.tab")
        ' Unlike the R-T .cfg, this text has no "Table 0 " prefix and uses the Table2D_ID key.
        File.WriteAllText(Path & SerialNumberInfo.SerialNumber & "-2D.cfg", MRTable.ToString() & vbCrLf & "Table2D_ID 0 """ & MRTable.ID() & """")
    End Sub

    ''' <summary>
    ''' GUI and Config leave SerialNumber as it is; TableIDFromTCM needs TCM to be built, and
    ''' CFGFileName takes the config file name without its extension.
    ''' </summary>
    Friend Sub ReadSerialNumber()
        Select Case SerialNumberInfo.Source
            Case SerialNumberInfoClass.Sources.GUI
            Case SerialNumberInfoClass.Sources.TableIDFromTCM
                SerialNumberInfo.SerialNumber = TCM.TableID(TCMChannelNumber)
            Case SerialNumberInfoClass.Sources.Config
            Case SerialNumberInfoClass.Sources.CFGFileName
                SerialNumberInfo.SerialNumber = System.IO.Path.GetFileNameWithoutExtension(CFGFileInfo.FileName)
        End Select
        ' The integer is used as a Boolean, so any nonzero value truncates and 0 keeps the whole
        ' string. "ABC12345" with 3 becomes "ABC", and a count longer than the string keeps it
        ' whole.
        If SerialNumberInfo.KeepFirstNChars Then
            SerialNumberInfo.SerialNumber = Left(SerialNumberInfo.SerialNumber, SerialNumberInfo.KeepFirstNChars)
        End If
    End Sub
    Friend Sub PerformTCalSetup()
        PerformSetup(TCalSetup)
    End Sub
    Friend Sub PerformTVerSetup()
        PerformSetup(TVerSetup)
    End Sub
    Friend Sub PerformMRCalSetup()
        PerformSetup(MRCalSetup)
    End Sub
    Friend Sub PerformMRVerSetup()
        PerformSetup(MRVerSetup)
    End Sub
    Friend Sub PerformPostTVerOperations()
        PerformPostVerificationOperations(PostTVerOperations, True)
    End Sub
    Friend Sub PerformPostMRVerOperations()
        PerformPostVerificationOperations(PostMRVerOperations, False)
    End Sub

    Friend Function GetTCalReading() As Double
        Return GetReading(TCalDataSource)
    End Function
    Friend Function GetTVerReading() As Double
        Return GetReading(TVerDataSource)
    End Function
    Friend Function GetMRCalReading() As Double
        Return GetReading(MRCalDataSource)
    End Function
    Friend Function GetMRVerReading() As Double
        Return GetReading(MRVerDataSource)
    End Function

    ''' <summary>
    ''' Order matters: the raw value is taken first, then converted through RT_Table if asked, then
    ''' corrected through MRTable with the current field. With both flags set, a resistance becomes
    ''' a temperature before the field correction. An unlisted source yields 0.
    ''' </summary>
    Private Function GetReading(ByRef ds As DataSourceClass) As Double
        Dim instance As LocalQDInstrumentClasses.LocalQDInstrument = LocalQDInstrumentClasses.QDInstSingleton.Instance()
        Dim result As Double
        Select Case ds.Source
            Case DataSourceClass.DataSources.SDO
                Dim can As QdCan = QdCan.Instance(False)
                ' Every SDO source is read as a 32-bit float, whatever the object's type.
                result = can.ReadSDO(ds.SDO_NodeID, ds.SDO_Index, ds.SDO_Subindex, TCanType.F32, 0)
            Case DataSourceClass.DataSources.MultiVuTemperature
                Dim T_K As Double
                Dim tstatus As QDInstrumentBase.TemperatureStatus
                ' The temperature status is discarded, so a reading is returned even when MultiVu
                ' reports an unstable status.
                instance.GetTemperature(T_K, tstatus)
                result = T_K
            Case DataSourceClass.DataSources.MultiVuDiagTemperature
                Dim diagTemperature_K As Double
                instance.GetDiagTemp(ds.DiagThermNumber, diagTemperature_K)
                result = diagTemperature_K
            Case DataSourceClass.DataSources.TCMResistance
                result = TCM.Resistance(TCMChannelNumber)
            Case DataSourceClass.DataSources.TCMTemperature
                result = TCM.Temperature(TCMChannelNumber)
            Case DataSourceClass.DataSources.TTOResistance1
                result = TTO.Resistance(1)
            Case DataSourceClass.DataSources.TTOResistance2
                result = TTO.Resistance(2)
            Case Else
                result = 0
        End Select
        If ds.ApplyTableInSoftware = True Then
            If RT_Table Is Nothing Then
                Throw New ThermometerException("Attempting to use an R vs. T table that has not been initialized.")
            End If
            result = RT_Table.Temperature(result)
        End If
        If ds.ApplyMRTableInSoftware = True Then
            If MRTable Is Nothing Then
                Throw New ThermometerException("Attempting to use MR table that has not been iniitialized.")
            End If
            Dim field_Oe As Double
            Dim fStatus As QDInstrumentBase.FieldStatus
            ' The field is sampled at the moment of the reading, so it can differ from the field
            ' when the raw value was taken.
            instance.GetField(field_Oe, fStatus)

            result = MRTable.Temperature(result, field_Oe)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Models a field-induced temperature error as T × (1 + (H/90000)² × (T − 3.5) × 0.18 / T³).
    ''' Example: T 10 and H 90000 give 10 × (1 + 0.00117) = 10.0117. Zero field, or T of 3.5, leaves
    ''' T unchanged. When MRVer is set, the result is corrected through MRTable, which must already
    ''' exist.
    ''' </summary>
    Friend Function SimulatedTemperatureWithMRError(ByVal ActualTemperature_K As Double, ByVal Field_Oe As Double, Optional ByVal MRVer As Boolean = False) As Double

        Dim T_K As Double = ActualTemperature_K * (1 + ((Field_Oe / 90000.0) ^ 2) * 1.0 / (ActualTemperature_K ^ 3) * (ActualTemperature_K - 3.5) * 18 / 100)
        If MRVer Then
            T_K = MRTable.Temperature(T_K, Field_Oe)
        End If
        Return T_K
    End Function

    ''' <summary>
    ''' Computes ln R = 9.8 − 0.98·lnT + 15/(lnT + 1.8)³. At T = 1 this gives ln R ≈ 12.37, or about
    ''' 2.36e5 ohms. T must be positive, and lnT of −1.8 divides by zero.
    ''' </summary>
    Friend Function SimulatedResistance(ByVal T_K As Double) As Double
        Dim lnT As Double = Math.Log(T_K)
        Dim thermR As Double = Math.Exp(9.8 - 0.98 * lnT + 15.0 * (lnT + 1.8) ^ -3.0)
        Return thermR
    End Function
    ''' <summary>
    ''' A round trip through the simulated sensor curve and RT_Table, so the result shows the
    ''' table's fitting error at RefT_K. Make_RT_Table must run first.
    ''' </summary>
    Friend Function SimulatedTemperature(ByVal RefT_K As Double) As Double
        Return RT_Table.Temperature(SimulatedResistance(RefT_K))
    End Function

    ''' <summary>
    ''' Thrown by GetReading when a software conversion is requested before its table exists.
    ''' </summary>
    Friend Class ThermometerException
        Inherits ApplicationException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Class 'Thermometer class

''' <summary>
''' Platform-invoke declaration of QD_TimeStamp, a function in cancomm.dll that takes no arguments
''' and returns a Double.
''' </summary>
Friend Class CANCOMM_TIMESTAMP
    Public Declare Auto Function QD_TimeStamp Lib "cancomm.dll" () As Double
End Class
