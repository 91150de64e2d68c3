' Monitors and controls a cryostat over CAN from a single form. LoadCanVarList registers every
' named CAN variable against one of four nodes, and a CanVarReader built from that list is handed
' to a BackgroundWorker. The worker repeatedly polls each online node and fills the reader's
' cache. A timer calls RefreshDisplay, which paints labels, status text and valve or pump images
' from that cache, but only after the worker has finished its first full pass. User actions such
' as double-clicking images, control links and menu items write values through CanList, and only
' once control has been unlocked with a password.
Imports System.Threading
Imports System.Threading.Thread
Imports System.ComponentModel

Public Class Mainfrm

    ''' <summary>
    ''' Gates every write action on the form: it shows or hides the control links and menus in
    ''' RefreshSetControlAccess, and each double-click handler checks it before touching CAN. It
    ''' starts False, so the form opens read-only.
    ''' </summary>
    Public SetPointsAllowed As Boolean = False

    ''' <summary>
    ''' Node IDs used both to build the CANNode objects below and to tag each variable in
    ''' LoadCanVarList; a variable's node ID must match one of these for the worker's per-node pass
    ''' to offer it.
    ''' </summary>
    Public Const CRYO_NODE_ID As Integer = 5
    Public Const HIVACGAUGE_NODE_ID As Integer = 13
    Public Const TCM_NODE_ID As Integer = 3
    Public Const UTILITY_NODE_ID As Integer = 14

    ''' <summary>
    ''' Filled by LoadCanVarList and walked in order by the background worker on every polling pass;
    ''' RefreshDisplay reads the Online flag of the four node fields directly.
    ''' </summary>
    Public NodeList As New List(Of CANNode)
    Public CryoNode As New CANNode(CRYO_NODE_ID, False)
    Public HivacNode As New CANNode(HIVACGAUGE_NODE_ID, False)
    Public TCMNode As New CANNode(TCM_NODE_ID, False)
    Public UtilityNode As New CANNode(UTILITY_NODE_ID, False)

    Public Const POT_HEATER_OHMS As Double = 1150.0
    Public Const IMPEDANCE_HEATER_OHMS As Double = 1150.0
    Public Const STAGE_HEATER_OHMS As Double = 100.0
    Public Const STAGE_HEATER_CURR_MAX As Double = 0.5

    ''' <summary>
    ''' Catalogue of named CAN variables; handlers read and write devices through
    ''' NamedItem(...).CanValue, while RefreshDisplay reads only the reader's cache.
    ''' </summary>
    Public CanList As New CanVarList
    ''' <summary>
    ''' Created in Mainfrm_Load from CanList and shared by both threads: the worker fills its cache
    ''' with ReadIntoCache and the UI thread reads it with GetLastValue.
    ''' </summary>
    Public CanReader As CanVarReader

    ''' <summary>
    ''' Must run before CanReader is constructed, because the reader is built from the finished
    ''' list. Each entry gives a name, node ID, object index, subindex, data type and access mode;
    ''' several names share one index and differ only by subindex.
    ''' </summary>
    Private Sub LoadCanVarList()
        ' Load a list of can variables I will use on this form.
        NodeList.Add(CryoNode)
        NodeList.Add(HivacNode)
        NodeList.Add(TCMNode)
        NodeList.Add(UtilityNode)

        CanList.Clear()

        ' RefreshDisplay treats 0 as a missing heartbeat and -1 as "forever", and
        ' RunForeverToolStripMenuItem writes the -1.
        CanList.Add("HEARTBEAT_TIMEOUT_SET", CRYO_NODE_ID, &H6015, 2, TCanType.S32, TCanAttr.RW)

        ' Flow readback and the three MFC entries live on neighbouring indexes; the flow target
        ' read here prefills the main-flow control form.
        CanList.Add("CRYO_FLOW_READBACK", CRYO_NODE_ID, &H6021, 4, TCanType.F32, TCanAttr.RO)
        CanList.Add("CRYO_MFC_ENGAGE", CRYO_NODE_ID, &H6020, 4, TCanType.U8, TCanAttr.WO)
        CanList.Add("CRYO_MFC_DIRECT_SET", CRYO_NODE_ID, &H6020, 5, TCanType.F32, TCanAttr.WO)
        CanList.Add("CRYO_MFC_FLOW_TARGET", CRYO_NODE_ID, &H6020, 6, TCanType.F32, TCanAttr.RO)

        CanList.Add("SECOND_STAGE_HEATER_POWER", CRYO_NODE_ID, &H6053, 4, TCanType.F32, TCanAttr.RW)
        CanList.Add("SECOND_STAGE_HEATER_POWER_SETPOINT", CRYO_NODE_ID, &H6053, 8, TCanType.F32, TCanAttr.RO)
        CanList.Add("FIRST_STAGE_HEATER_POWER", CRYO_NODE_ID, &H6063, 4, TCanType.F32, TCanAttr.RW)
        CanList.Add("FIRST_STAGE_HEATER_POWER_SETPOINT", CRYO_NODE_ID, &H6063, 8, TCanType.F32, TCanAttr.RO)
        CanList.Add("POT_HEATER_POWER", CRYO_NODE_ID, &H6073, 4, TCanType.F32, TCanAttr.RW)
        CanList.Add("POT_HEATER_POWER_SETPOINT", CRYO_NODE_ID, &H6073, 8, TCanType.F32, TCanAttr.RO)
        CanList.Add("IMPEDANCE_HEATER_POWER", CRYO_NODE_ID, &H6074, 4, TCanType.F32, TCanAttr.RW)
        CanList.Add("IMPEDANCE_HEATER_POWER_SETPOINT", CRYO_NODE_ID, &H6074, 8, TCanType.F32, TCanAttr.RO)
        CanList.Add("CRYOPUMP_HEATER_VOLTS", CRYO_NODE_ID, &H6093, 3, TCanType.F32, TCanAttr.RW)
        CanList.Add("CRYOPUMP_HEATER_POWER_READBACK", CRYO_NODE_ID, &H6093, 4, TCanType.F32, TCanAttr.RW)

        CanList.Add("FIRST_STAGE_TEMP", CRYO_NODE_ID, &H6112, 2, TCanType.F32, TCanAttr.RO)
        CanList.Add("SECOND_STAGE_TEMP", CRYO_NODE_ID, &H6113, 2, TCanType.F32, TCanAttr.RO)
        CanList.Add("MAGNET_THERM_TEMP", CRYO_NODE_ID, &H6114, 2, TCanType.F32, TCanAttr.RO)

        CanList.Add("CRYO_HE_VENT_VALVE", CRYO_NODE_ID, &H6200, 1, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_FLUSH_VALVE", CRYO_NODE_ID, &H6200, 2, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_BYPASS_VALVE", CRYO_NODE_ID, &H6200, 3, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_FILL_VALVE", CRYO_NODE_ID, &H6200, 4, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_RECIRCULATE_VALVE", CRYO_NODE_ID, &H6200, 5, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_AIR_VENT_VALVE", CRYO_NODE_ID, &H6200, 6, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_ISOLATION_VALVE", CRYO_NODE_ID, &H6200, 11, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_CASE_VALVE", CRYO_NODE_ID, &H6200, 12, TCanType.U8, TCanAttr.RW)

        CanList.Add("EXHAUST_FLOW", CRYO_NODE_ID, &H6300, 2, TCanType.F32, TCanAttr.RO)
        CanList.Add("DUMP_PRESSURE", CRYO_NODE_ID, &H6300, 3, TCanType.F32, TCanAttr.RO)
        CanList.Add("ANNULUS_PRESSURE", CRYO_NODE_ID, &H6300, 4, TCanType.F32, TCanAttr.RO)

        CanList.Add("CIRC_PUMP_SWITCH", CRYO_NODE_ID, &H6400, 1, TCanType.U8, TCanAttr.RW)
        CanList.Add("CHAMBER_PUMP_SWITCH", CRYO_NODE_ID, &H6400, 2, TCanType.U8, TCanAttr.RW)

        CanList.Add("COMPRESSOR_STATUS", CRYO_NODE_ID, &H6600, 2, TCanType.S8, TCanAttr.RO)
        CanList.Add("COMPRESSOR_CONTROL", CRYO_NODE_ID, &H6600, 1, TCanType.U8, TCanAttr.WO)
        CanList.Add("COMPRESSOR_TYPE", CRYO_NODE_ID, &H6600, 4, TCanType.U8, TCanAttr.RW)
        CanList.Add("COMPRESSOR_CRYOMECHRTU_WATER_IN_TEMP", CRYO_NODE_ID, &H6900, 6, TCanType.F32, TCanAttr.RO)
        CanList.Add("COMPRESSOR_CRYOMECHRTU_WATER_OUT_TEMP", CRYO_NODE_ID, &H6900, 7, TCanType.F32, TCanAttr.RO)
        CanList.Add("COMPRESSOR_CRYOMECHRTU_OIL_TEMP", CRYO_NODE_ID, &H6900, 8, TCanType.F32, TCanAttr.RO)
        CanList.Add("COMPRESSOR_CRYOMECHRTU_LOW_PRESSURE", CRYO_NODE_ID, &H6900, 10, TCanType.F32, TCanAttr.RO)
        CanList.Add("COMPRESSOR_CRYOMECHRTU_HIGH_PRESSURE", CRYO_NODE_ID, &H6900, 12, TCanType.F32, TCanAttr.RO)
        ' Unlike the CryoMech RTU entries, these are unsigned 16-bit values, and RefreshDisplay
        ' labels them in Celsius and PSI rather than Fahrenheit.
        CanList.Add("COMPRESSOR_SUMITOMO_WATER_IN_TEMP", CRYO_NODE_ID, &H6700, 3, TCanType.U16, TCanAttr.RW)
        CanList.Add("COMPRESSOR_SUMITOMO_WATER_OUT_TEMP", CRYO_NODE_ID, &H6700, 2, TCanType.U16, TCanAttr.RW)
        CanList.Add("COMPRESSOR_SUMITOMO_OIL_TEMP", CRYO_NODE_ID, &H6700, 1, TCanType.U16, TCanAttr.RW)
        CanList.Add("COMPRESSOR_SUMITOMO_LOW_PRESSURE", CRYO_NODE_ID, &H6700, 5, TCanType.U16, TCanAttr.RW)

        CanList.Add("CRYO_HIVAC_VALVE_STATUS", CRYO_NODE_ID, &H6500, 2, TCanType.U8, TCanAttr.RO)
        CanList.Add("CRYO_HIVAC_VALVE_OPEN_CLOSE", CRYO_NODE_ID, &H6500, 1, TCanType.U8, TCanAttr.WO)

        ' Status Panel stuff

        CanList.Add("CIRCULATION_LOOP_STATUS", CRYO_NODE_ID, &H6040, 2, TCanType.U8, TCanAttr.RO)
        ' Each status byte packs two fields into its nibbles; RefreshDisplay splits them with "\
        ' 16" and "And 15" to index the status string arrays.
        CanList.Add("CIRCULATION_LOOP_STATUS_HIGH_NIBBLE", CRYO_NODE_ID, &H6040, 3, TCanType.U8, TCanAttr.WO)
        CanList.Add("CASE_STATUS", CRYO_NODE_ID, &H6030, 2, TCanType.U8, TCanAttr.RW)
        CanList.Add("CHAMBER_REGEN_STATUS", CRYO_NODE_ID, &H6010, 2, TCanType.U8, TCanAttr.RO)
        CanList.Add("CHAMBER_STATUS_HIGH_NIBBLE", CRYO_NODE_ID, &H6010, 4, TCanType.U8, TCanAttr.WO)

        ' The only variable on the high-vacuum gauge node apart from its node state.
        CanList.Add("HIVAC_PRESSURE", HIVACGAUGE_NODE_ID, &H6000, 1, TCanType.F32, TCanAttr.RO)

        ' More temperature data

        CanList.Add("CHAMBER_BLOCK_TEMP", TCM_NODE_ID, &H6011, 4, TCanType.F32, TCanAttr.RO)
        CanList.Add("CHAMBER_NECK_TEMP", TCM_NODE_ID, &H6001, 4, TCanType.F32, TCanAttr.RO)
        CanList.Add("CHAMBER_UPPER_NECK_TEMP", TCM_NODE_ID, &H6021, 4, TCanType.F32, TCanAttr.RO)

        CanList.Add("CHAMBER_BLOCK_POWER", TCM_NODE_ID, &H6012, 4, TCanType.F32, TCanAttr.RO)
        CanList.Add("CHAMBER_NECK_POWER", TCM_NODE_ID, &H6002, 4, TCanType.F32, TCanAttr.RO)
        CanList.Add("CHAMBER_UPPER_NECK_POWER", TCM_NODE_ID, &H6022, 4, TCanType.F32, TCanAttr.RO)

        ' Level reading (is in the utility node)
        CanList.Add("LEVEL_READBACK", UTILITY_NODE_ID, &H6000, 9, TCanType.F32, TCanAttr.RO)

        ' These can bus variables are all hit during a single "level control" CAN transaction, hence the similar names
        CanList.Add("LEVEL_CONTROL_COB_ID", CRYO_NODE_ID, &H1401, 1, TCanType.U32, TCanAttr.WO)
        ' The level control variables are registered against the cryostat node, not the utility
        ' node that supplies LEVEL_READBACK.
        CanList.Add("LEVEL_CONTROL_TYPE", CRYO_NODE_ID, &H1401, 2, TCanType.U8, TCanAttr.WO)
        CanList.Add("LEVEL_CONTROL_TARGET", CRYO_NODE_ID, &H6070, 1, TCanType.F32, TCanAttr.WO)
        CanList.Add("LEVEL_CONTROL_TARGET_READ", CRYO_NODE_ID, &H6071, 1, TCanType.F32, TCanAttr.RO)
        CanList.Add("LEVEL_CONTROL_BAND", CRYO_NODE_ID, &H6070, 2, TCanType.F32, TCanAttr.WO)
        CanList.Add("LEVEL_CONTROL_UPPER_BAND_LIM", CRYO_NODE_ID, &H6070, 3, TCanType.F32, TCanAttr.WO)
        CanList.Add("LEVEL_CONTROL_LOWER_BAND_LIM", CRYO_NODE_ID, &H6070, 4, TCanType.F32, TCanAttr.WO)
        CanList.Add("LEVEL_CONTROL_MODE", CRYO_NODE_ID, &H6070, 5, TCanType.U8, TCanAttr.WO)
        CanList.Add("LEVEL_CONTROL_DONT_USE_MAX", CRYO_NODE_ID, &H6070, 7, TCanType.U8, TCanAttr.WO)
        ' 8 = max_value
        CanList.Add("LEVEL_CONTROL_USE_TWO_SLOPES", CRYO_NODE_ID, &H6070, 9, TCanType.U8, TCanAttr.WO)
        CanList.Add("LEVEL_TOTAL_FLOW_POWER", CRYO_NODE_ID, &H6070, 10, TCanType.F32, TCanAttr.WO)
        CanList.Add("LEVEL_TOTAL_FLOW_POWER_READ", CRYO_NODE_ID, &H6071, 13, TCanType.F32, TCanAttr.RO)
        CanList.Add("LEVEL_CONTROL_EXECUTE", CRYO_NODE_ID, &H6070, 6, TCanType.U8, TCanAttr.WO)

        CanList.Add("POT_HEATER_RESISTANCE", CRYO_NODE_ID, &H6073, 7, TCanType.F32, TCanAttr.WO)
        CanList.Add("IMPEDANCE_HEATER_RESISTANCE", CRYO_NODE_ID, &H6074, 7, TCanType.F32, TCanAttr.WO)

        ' First Stage temp control 
        CanList.Add("FIRST_STAGE_TEMP_EXECUTE", CRYO_NODE_ID, &H6060, 6, TCanType.U8, TCanAttr.WO)
        CanList.Add("FIRST_STAGE_HEATER_PCT", CRYO_NODE_ID, &H6080, 3, TCanType.F32, TCanAttr.WO)
        CanList.Add("FIRST_STAGE_TEMP_TARGET", CRYO_NODE_ID, &H6060, 1, TCanType.F32, TCanAttr.WO)
        CanList.Add("FIRST_STAGE_TEMP_BAND", CRYO_NODE_ID, &H6060, 2, TCanType.F32, TCanAttr.WO)
        CanList.Add("FIRST_STAGE_UPPER_BAND_LIM", CRYO_NODE_ID, &H6060, 3, TCanType.F32, TCanAttr.WO)
        CanList.Add("FIRST_STAGE_LOWER_BAND_LIM", CRYO_NODE_ID, &H6060, 4, TCanType.F32, TCanAttr.WO)
        CanList.Add("FIRST_STAGE_CONTROL_MODE", CRYO_NODE_ID, &H6060, 5, TCanType.U8, TCanAttr.WO)
        CanList.Add("FIRST_STAGE_TEMP_TARGET_READ", CRYO_NODE_ID, &H6061, 1, TCanType.F32, TCanAttr.RO)

        ' Second Stage temp control 

        CanList.Add("SECOND_STAGE_HEATER_PCT", CRYO_NODE_ID, &H6080, 1, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_TEMP_TARGET", CRYO_NODE_ID, &H6050, 1, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_TEMP_BAND", CRYO_NODE_ID, &H6050, 2, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_UPPER_BAND_LIM", CRYO_NODE_ID, &H6050, 3, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_LOWER_BAND_LIM", CRYO_NODE_ID, &H6050, 4, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_CONTROL_MODE", CRYO_NODE_ID, &H6050, 5, TCanType.U8, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_TEMP_EXECUTE", CRYO_NODE_ID, &H6050, 6, TCanType.U8, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_IGNORE_MAX_VALUE", CRYO_NODE_ID, &H6050, 7, TCanType.U8, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_MAX_VALUE", CRYO_NODE_ID, &H6050, 8, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_USE_TWO_SLOPES", CRYO_NODE_ID, &H6050, 9, TCanType.U8, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_FLOW_POWER", CRYO_NODE_ID, &H6050, 10, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_TEMP_TARGET_READ", CRYO_NODE_ID, &H6051, 1, TCanType.F32, TCanAttr.RO)

        ' All four nodes expose state at the same index and subindex; only the node ID tells them
        ' apart. RefreshDisplay reports "Pre-operational" when a value is 0.
        CanList.Add("CRYOSTAT_NODE_STATE", CRYO_NODE_ID, &H2001, 6, TCanType.U8, TCanAttr.RO)
        CanList.Add("TCM_NODE_STATE", TCM_NODE_ID, &H2001, 6, TCanType.U8, TCanAttr.RO)
        CanList.Add("HIVACGAUGE_NODE_STATE", HIVACGAUGE_NODE_ID, &H2001, 6, TCanType.U8, TCanAttr.RO)
        CanList.Add("UTILITY_NODE_STATE", UTILITY_NODE_ID, &H2001, 6, TCanType.U8, TCanAttr.RO)

    End Sub

    ''' <summary>
    ''' Chooses an image by using the cached value as an index into ImageResources. Example:
    ''' CRYO_HIVAC_VALVE_STATUS = 2 picks circ1_h_go from its four-image array, while 4 or -1 falls
    ''' outside the bounds and shows the question-mark image.
    ''' </summary>
    Private Sub SetValveImage(ByVal SDOName As String, ByVal TheImage As PictureBox, ByVal ImageResources() As Object)
        ' I noticed that sometimes a GUI transaction will fail, causing last value to be nothing or outside the range of acceptable values.
        Dim lastval As Integer = CInt(CanReader.GetLastValue(SDOName))
        ' The arrays come from New Object(){...}, so the lower bound is 0 and the upper bound is
        ' the image count minus one.
        If lastval < ImageResources.GetLowerBound(0) Or lastval > ImageResources.GetUpperBound(0) Then
            ' This uses a valid valve image so at least we won't get an exception here...
            TheImage.Image = My.Resources.question_mark
        Else
            TheImage.Image = ImageResources(lastval)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, so RefreshDisplay can touch controls directly.
    ''' </summary>
    Private Sub DisplayTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayTimer.Tick
        RefreshDisplay()
    End Sub

    ''' <summary>
    ''' Indexed by nibbles of status bytes in RefreshDisplay; an index past the end throws, and that
    ''' Try block swallows the exception and leaves the label unchanged.
    ''' </summary>
    Public CircLoopStatuses() As String = {"Liq Unknown", "Purged and Filled", "Liquid Not Full", "Liquid Full", "Liquid Full, Not Ready"}
    Public CasePrepStatuses() As String = {"Unknown", "Purged", "Vented", "Sealed", "Purging", "Venting and Sealing", "Pumping Continuously", "Air Venting", "Sealing", "Start Pumping", "Start Venting", "General Failure"}
    Public CaseEvacStatuses() As String = {"Not Evacuated", "Evacuated"}
    Public ChamberRegenStatuses() As String = {"Not Regened", "Regen Done"}

    ''' <summary>
    ''' Builds all on-screen text from CanReader's cache and performs no CAN transactions of its
    ''' own. It is called by the timer and again right after a toggle write.
    ''' </summary>
    Public Sub RefreshDisplay()

        ' This flag is set by the worker only after it has visited every node once, so cache
        ' lookups before then could be empty.
        If DoneWithFirstReadOfSDOs = False Then
            ' Display should not be updated backgrounded processs has not completed its initial loop yet.
            Exit Sub
        End If

        ' For these labels, I expect GetLastValue to always return a float.

        lblStage2Pwr.Text = String.Format("{0:F2} W", CanReader.GetLastValue("SECOND_STAGE_HEATER_POWER"))
        ' The format strings fix the decimals per quantity, e.g. F2 shows 77.3456 as "77.35 K",
        ' while the heater powers below use F4.
        lblStage2Temp.Text = String.Format("{0:F2} K", CanReader.GetLastValue("SECOND_STAGE_TEMP"))
        lblStage1Pwr.Text = String.Format("{0:F2} W", CanReader.GetLastValue("FIRST_STAGE_HEATER_POWER"))
        lblStage1Temp.Text = String.Format("{0:F2} K", CanReader.GetLastValue("FIRST_STAGE_TEMP"))
        ImpedancePower.Text = String.Format("{0:F4} W", CanReader.GetLastValue("IMPEDANCE_HEATER_POWER"))
        PotPower.Text = String.Format("{0:F4} W", CanReader.GetLastValue("POT_HEATER_POWER"))
        LevelPct.Text = String.Format("{0:F1} %", CanReader.GetLastValue("LEVEL_READBACK"))
        CryopumpV.Text = String.Format("{0:F2} V", CanReader.GetLastValue("CRYOPUMP_HEATER_VOLTS"))
        CryopumpW.Text = String.Format("{0:F2} W", CanReader.GetLastValue("CRYOPUMP_HEATER_POWER_READBACK"))
        MagnetTemp.Text = String.Format("{0:F2} K", CanReader.GetLastValue("MAGNET_THERM_TEMP"))
        ChamberUpperNeckTemp.Text = String.Format("{0:F2} K", CanReader.GetLastValue("CHAMBER_UPPER_NECK_TEMP"))
        ChamberNeckTemp.Text = String.Format("{0:F2} K", CanReader.GetLastValue("CHAMBER_NECK_TEMP"))
        ChamberBlockTemp.Text = String.Format("{0:F2} K", CanReader.GetLastValue("CHAMBER_BLOCK_TEMP"))
        ChamberBlockPower.Text = String.Format("{0:F3} W", CanReader.GetLastValue("CHAMBER_BLOCK_POWER"))
        ChamberNeckPower.Text = String.Format("{0:F3} W", CanReader.GetLastValue("CHAMBER_NECK_POWER"))
        ChamberUpperNeckPower.Text = String.Format("{0:F3} W", CanReader.GetLastValue("CHAMBER_UPPER_NECK_POWER"))

        ' Chamber Pressure not reading 0 when cryostat offline; when online it reads the upper limit.  

        ChamberPressure.Text = String.Format("{0:G4}", CanReader.GetLastValue("HIVAC_PRESSURE"))
        ' The F0 format rounds flow to whole cc/m, e.g. 12.6 shows as "13 cc/m".
        mfcReadback.Text = String.Format("{0:F0} cc/m", CanReader.GetLastValue("CRYO_FLOW_READBACK"))
        exhaustFlow.Text = String.Format("{0:F0} cc/m", CanReader.GetLastValue("EXHAUST_FLOW"))
        annulusPressure.Text = String.Format("{0:F1}", CanReader.GetLastValue("ANNULUS_PRESSURE"))
        bucketPressure.Text = String.Format("{0:F1}", CanReader.GetLastValue("DUMP_PRESSURE"))

        ' Compressor types in the upper right

        Dim CompressorTypeLabel As ArrayList = New ArrayList
        ' Starts empty and receives a single join of the collected names. With a compressor type
        ' outside 0 to 3, nothing is added, so the label goes blank and the detail fields keep
        ' their previous text.
        Dim CompressorTypeText As String = ""
        ' When the cryostat node is offline, only "Offline" is shown; the water, oil and pressure
        ' fields are left as they were.
        If CryoNode.Online Then
            ' Types 0 and 1 have no detail readings here, so all five fields read N/A.
            If CanReader.GetLastValue("COMPRESSOR_TYPE") = 0 Then
                CompressorTypeLabel.Add("Simulate")
                waterInTemp.Text = String.Format("N/A")
                waterOutTemp.Text = String.Format("N/A")
                oilTemp.Text = String.Format("N/A")
                lowPressure.Text = String.Format("N/A")
                highPressure.Text = String.Format("N/A")
            End If
            If CanReader.GetLastValue("COMPRESSOR_TYPE") = 1 Then
                CompressorTypeLabel.Add("CryoMech")
                waterInTemp.Text = String.Format("N/A")
                waterOutTemp.Text = String.Format("N/A")
                oilTemp.Text = String.Format("N/A")
                lowPressure.Text = String.Format("N/A")
                highPressure.Text = String.Format("N/A")
            End If
            If CanReader.GetLastValue("COMPRESSOR_TYPE") = 2 Then
                CompressorTypeLabel.Add("Sumitomo")
                waterInTemp.Text = String.Format("{0:F1} C", CanReader.GetLastValue("COMPRESSOR_SUMITOMO_WATER_IN_TEMP")) ' celsius
                waterOutTemp.Text = String.Format("{0:F1} C", CanReader.GetLastValue("COMPRESSOR_SUMITOMO_WATER_OUT_TEMP")) ' celsius
                oilTemp.Text = String.Format("{0:F1} C", CanReader.GetLastValue("COMPRESSOR_SUMITOMO_OIL_TEMP")) ' celsius
                lowPressure.Text = String.Format("{0:F1} PSI", CanReader.GetLastValue("COMPRESSOR_SUMITOMO_LOW_PRESSURE")) ' PSI
                highPressure.Text = String.Format("N/A")
            End If
            ' Type 3 is the only branch that fills highPressure, and its temperatures are labelled
            ' in Fahrenheit.
            If CanReader.GetLastValue("COMPRESSOR_TYPE") = 3 Then
                CompressorTypeLabel.Add("CryoMech RTU")
                waterInTemp.Text = String.Format("{0:F1} F", CanReader.GetLastValue("COMPRESSOR_CRYOMECHRTU_WATER_IN_TEMP"))
                waterOutTemp.Text = String.Format("{0:F1} F", CanReader.GetLastValue("COMPRESSOR_CRYOMECHRTU_WATER_OUT_TEMP"))
                oilTemp.Text = String.Format("{0:F1} F", CanReader.GetLastValue("COMPRESSOR_CRYOMECHRTU_OIL_TEMP"))
                lowPressure.Text = String.Format("{0:F1} PSI", CanReader.GetLastValue("COMPRESSOR_CRYOMECHRTU_LOW_PRESSURE")) ' PSI
                highPressure.Text = String.Format("{0:F1} PSI", CanReader.GetLastValue("COMPRESSOR_CRYOMECHRTU_HIGH_PRESSURE")) ' PSI
            End If
        Else
            ' The same "Offline" wording is reused in the node status text below.
            CompressorTypeLabel.Add("Offline")
        End If

        ' ArrayList.ToArray with a String element type gives a String() that String.Join can take.
        CompressorTypeText = CompressorTypeText & String.Join(", ", CType(CompressorTypeLabel.ToArray(Type.GetType("System.String")), String()))

        compressorType.Text = CompressorTypeText

        ' Node status information

        Dim ErrorLabelText As ArrayList = New ArrayList
        Dim ErrorLabelString As String = ""

        ' The first line of ErrorLabel covers the cryostat controller alone. Example: online with
        ' heartbeat 0 and state 0 gives "Cryostat Controller: Heartbeat Missing, Pre-operational".
        If CryoNode.Online Then
            If CanReader.GetLastValue("HEARTBEAT_TIMEOUT_SET") = 0 Then
                ErrorLabelText.Add("Heartbeat Missing")
            End If

            If CanReader.GetLastValue("HEARTBEAT_TIMEOUT_SET") = -1 Then
                ErrorLabelText.Add("Heartbeat Set To Forever")
            End If

            If CanReader.GetLastValue("CRYOSTAT_NODE_STATE") = 0 Then
                ErrorLabelText.Add("Pre-operational")
            End If
        Else
            ErrorLabelText.Add("Offline")
        End If

        ' A bare CRLF is still written when there is nothing to report, so the other nodes'
        ' messages always sit on the second line.
        If ErrorLabelText.Count <> 0 Then
            ErrorLabelString = "Cryostat Controller: " & String.Join(", ", CType(ErrorLabelText.ToArray(Type.GetType("System.String")), String())) & Chr(13) & Chr(10)
        Else
            ErrorLabelString = Chr(13) & Chr(10)
        End If

        ' The list is reused for the second line, which collects problems from the TCM, utility
        ' and high-vacuum nodes.
        ErrorLabelText.Clear()

        If TCMNode.Online Then
            If CanReader.GetLastValue("TCM_NODE_STATE") = 0 Then
                ErrorLabelText.Add("TCM Pre-operational")
            End If
        Else
            ErrorLabelText.Add("TCM Offline")
        End If

        If UtilityNode.Online Then
            If CanReader.GetLastValue("UTILITY_NODE_STATE") = 0 Then
                ErrorLabelText.Add("Utility Module Pre-operational")
            End If
        Else
            ErrorLabelText.Add("Utility Module Offline")
        End If

        If HivacNode.Online Then
            If CanReader.GetLastValue("HIVACGAUGE_NODE_STATE") = 0 Then
                ErrorLabelText.Add("HiVac Gauge Pre-operational")
            End If
        Else
            ErrorLabelText.Add("HiVac Gauge Offline")
        End If

        ' With every node healthy, the label ends up as a single blank line.
        ErrorLabelString = ErrorLabelString & String.Join(", ", CType(ErrorLabelText.ToArray(Type.GetType("System.String")), String()))
        ErrorLabel.Text = ErrorLabelString

        ' Status bits

        Try
            ' These commands require that the initial loop of readings by the
            ' background worker thread has already completed.
            LoopStatusLbl.Text = CircLoopStatuses(CanReader.GetLastValue("CIRCULATION_LOOP_STATUS") \ 16.0)
            ' The low nibble picks the preparation state and the high nibble the evacuation state.
            ' Example: 0x13 (19) gives index 3, "Sealed", and 19 \ 16 = 1, "Evacuated", shown as
            ' "Sealed, Evacuated".
            CaseStatusLbl.Text = CasePrepStatuses(CanReader.GetLastValue("CASE_STATUS") And 15) & ", " & CaseEvacStatuses(CanReader.GetLastValue("CASE_STATUS") \ 16.0)
            ' Example: 0x10 (16) \ 16 = 1 gives "Regen Done"; a value of 32 or more would index
            ' past the two entries and be swallowed by the Catch.
            RegenStatusLbl.Text = ChamberRegenStatuses(CanReader.GetLastValue("CHAMBER_REGEN_STATUS") \ 16.0)
        Catch ex As System.Exception
            ' swallow.
        End Try

        ' Valves

        SetValveImage("CRYO_HE_VENT_VALVE", Me.img_HeVent, New Object() {My.Resources.circ1_vert, My.Resources.circ1_horz})
        ' The order of images in each array maps values to pictures, so valves with the order
        ' reversed, such as the isolation valve, show the horizontal image for 0 and the vertical
        ' image for 1.
        SetValveImage("CRYO_FLUSH_VALVE", img_flush, New Object() {My.Resources.circ1_vert, My.Resources.circ1_horz})
        SetValveImage("CRYO_ISOLATION_VALVE", img_IsolationValve, New Object() {My.Resources.circ1_horz, My.Resources.circ1_vert})
        SetValveImage("CRYO_AIR_VENT_VALVE", img_AirVent, New Object() {My.Resources.circ1_vert, My.Resources.circ1_horz})
        SetValveImage("CRYO_CASE_VALVE", img_Case, New Object() {My.Resources.circ1_horz, My.Resources.circ1_vert})
        SetValveImage("CRYO_BYPASS_VALVE", img_BypassValve, New Object() {My.Resources.circ1_horz, My.Resources.circ1_vert})
        SetValveImage("CRYO_FILL_VALVE", img_FillLine, New Object() {My.Resources.circ1_horz, My.Resources.circ1_vert})
        SetValveImage("CRYO_RECIRCULATE_VALVE", img_recirc, New Object() {My.Resources.circ1_vert, My.Resources.circ3_bent})
        ' This status has four states, so four images; values 2 and 3 select the "go" variants.
        SetValveImage("CRYO_HIVAC_VALVE_STATUS", img_HiVac, New Object() {My.Resources.circ1_horz, My.Resources.circ1_vert, My.Resources.circ1_h_go, My.Resources.circ1_v_go})
        ' Pumps and motors
        SetValveImage("CIRC_PUMP_SWITCH", CircPump, New Object() {My.Resources.pump_stop, My.Resources.pump_go})
        ' Compressor status is signed; any negative value falls outside the bounds and shows the
        ' question mark.
        SetValveImage("COMPRESSOR_STATUS", img_Compressor, New Object() {My.Resources.red_circ, My.Resources.green_circ})
        SetValveImage("CHAMBER_PUMP_SWITCH", ChamberPump, New Object() {My.Resources.pump_stop, My.Resources.pump_go})

    End Sub

    ''' <summary>
    ''' The order matters: the variable list must exist before the reader, the reader before the
    ''' worker that uses it, and the timer can start at once because RefreshDisplay waits for the
    ''' first full pass.
    ''' </summary>
    Private Sub Mainfrm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Icon = My.Resources.CryoMon

        ' Sets the shared QdCan instance to make one attempt per transaction, which affects every
        ' CAN call made from this form and the worker.
        QdCan.Instance().numberOfAttempts = 1
        LoadCanVarList()
        ' The same reader object is passed to the worker as its argument and also kept in
        ' CanReader, which the worker itself uses.
        CanReader = New CanVarReader(CanList)
        CANBackgroundWorker.RunWorkerAsync(CanReader)
        DisplayTimer.Enabled = True

        ' Applies the initial locked state so the control links and menus start hidden or
        ' disabled.
        RefreshSetControlAccess()

    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub PrintToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrintToolStripMenuItem.Click
        Utils.PrintForm(Me, True, False, True)
    End Sub

    ''' <summary>
    ''' Runs when the Controls menu opens, so the Allow Control check mark matches SetPointsAllowed
    ''' even after a toggle made elsewhere.
    ''' </summary>
    Private Sub ControlsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ControlsToolStripMenuItem.Click
        AllowControlToolStripMenuItem.Checked = SetPointsAllowed
    End Sub

    ''' <summary>
    ''' The single place that maps SetPointsAllowed onto the UI; any new control entry point has to
    ''' be added here to follow the lock.
    ''' </summary>
    Private Sub RefreshSetControlAccess()
        MainFlowControlActivate.Visible = SetPointsAllowed
        CryopumpControlActivate.Visible = SetPointsAllowed
        LevelControlActivate.Visible = SetPointsAllowed
        FirstStageControlActivate.Visible = SetPointsAllowed
        SecondStageControlActivate.Visible = SetPointsAllowed
        RunForeverToolStripMenuItem.Enabled = SetPointsAllowed
        StatusControlActivate.Visible = SetPointsAllowed
        AdvancedToolStripMenuItem.Enabled = SetPointsAllowed
    End Sub

    ''' <summary>
    ''' Once True, later Allow Control clicks switch control on and off without asking again for the
    ''' rest of the session.
    ''' </summary>
    Public PasswordGiven As Boolean = False
    ''' <summary>
    ''' Sets TopMost from the menu item's check state before any toggling, so the form stays above
    ''' other windows while control is being switched on.
    ''' </summary>
    Private Sub AllowControlToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AllowControlToolStripMenuItem.Click
        ' By clicking on allow control, we want the menu to drop down and all control frames appear.
        Me.TopMost = AllowControlToolStripMenuItem.Checked  ' Want menu staying at top.
        ' After the first successful entry, each click flips SetPointsAllowed, so control can be
        ' locked again.
        If PasswordGiven Then
            SetPointsAllowed = Not SetPointsAllowed
            RefreshSetControlAccess()
        Else
            ' Not giving a password in the default call to inputbox.  This is how that code works
            ' on the QD system.
            Dim Response As String = InputBox("Enter Password", , , System.Windows.Forms.Control.MousePosition.X, System.Windows.Forms.Control.MousePosition.Y)
            ' A match unlocks control and records that the password was given. The prompt appears
            ' at the mouse position.
            If Response = "PASSWORD_PLACEHOLDER" Then
                SetPointsAllowed = True
                PasswordGiven = True
                RefreshSetControlAccess()
            ElseIf Response <> "" Then
                ' An empty response, which is what InputBox returns on Cancel, is ignored
                ' silently; only a wrong non-empty entry triggers the message.
                MsgBox("Sorry, Incorrect Password", vbOKOnly + vbDefaultButton1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Written by the worker thread and read by the timer on the UI thread. It goes from False to
    ''' True once and is never reset.
    ''' </summary>
    Public DoneWithFirstReadOfSDOs As Boolean = False

    ''' <summary>
    ''' Runs off the UI thread until cancelled. On each pass it refreshes every node's online status
    ''' and, for online nodes, offers every cached variable name to ReadIntoCache with that node's
    ''' ID, so stale data is kept for offline nodes.
    ''' </summary>
    Private Sub CANBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles CANBackgroundWorker.DoWork

        Dim ThisQdCan As QdCan = QdCan.Instance()

        ' Exit from this loop happens only through the GoTo when cancellation is pending, and that
        ' is checked once per node, so a full node poll finishes before shutdown.
        While True

            ' I have put this loop inside the uber loop for debugging purposes.  Breaks out if command is given.

            For Each node As CANNode In NodeList
                ' CancelAsync from FormClosing sets this flag; the worker itself has to notice it
                ' and leave.
                If CANBackgroundWorker.CancellationPending Then
                    GoTo Cleanup
                End If

                Try
                    ' This try surrounds the initial set operational node command, heartbeat set and node
                    ' heartbeat request.  A failure of any of these should cause to go to next node.
                    node.RefreshOnlineStatus()
                    ' An offline node is skipped entirely, and its last cached values remain what
                    ' RefreshDisplay shows.
                    If node.Online Then
                        For Each SDOName As String In CanReader.SDOKeys()
                            Try
                                ' The 20 ms pause happens only when ReadIntoCache returns True. A
                                ' CANException skips just that name, while any other exception
                                ' escapes to the outer Catch and abandons the rest of this node
                                ' for the pass.
                                If CanReader.ReadIntoCache(SDOName, node.NodeID) Then
                                    ' sleep until next sdo can variable is to be read.  Some nodes
                                    ' need this so data from node is not lost. 
                                    System.Threading.Thread.Sleep(20)
                                End If
                            Catch ex As CANException
                                ' swallow the exception and move to the next SDO.  If SDO is not available, it will not be in cache and therefore not displayed.
                                ' Do this instead of checking the SDO index.
                            End Try
                        Next
                    End If
                Catch ex As System.Exception
                    ' swallow the exception.  Do not attempt to reset any nodes that have previously has to be oeprational and tewn set preperation stage.
                End Try
            Next

            ' Set after the first pass over all nodes even if some were offline or threw, so the
            ' display starts after one pass whatever the node states were.
            DoneWithFirstReadOfSDOs = True
            ' The pause between full passes sets the refresh rate of the cache, which comes to at
            ' least 500 ms plus the per-variable delays.
            System.Threading.Thread.Sleep(500)

        End While

' Reached only by the GoTo when cancellation is pending; setting e.Cancel marks the run as
' cancelled in the completion arguments.
Cleanup:
        ' Not disabling the timer.  Doesn't appear to matter.

        e.Cancel = True

    End Sub

    ''' <summary>
    ''' The timer is stopped first so RefreshDisplay does not run during shutdown, and cancellation
    ''' is then requested from the worker.
    ''' </summary>
    Private Sub Mainfrm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        DisplayTimer.Enabled = False
        CANBackgroundWorker.CancelAsync()
        ' IsBusy clears only after the worker's completion has been delivered through the UI
        ' thread's message queue, so DoEvents must keep pumping messages or this loop would never
        ' end.
        Do
            Application.DoEvents()
        Loop While CANBackgroundWorker.IsBusy
    End Sub

    ''' <summary>
    ''' Reads the current device value through CanList, writes the opposite (0 becomes 1, anything
    ''' else becomes 0), then calls ReadIntoCache with node ID 0 and redraws at once rather than
    ''' waiting for the timer.
    ''' </summary>
    Private Sub ActuateToggleControl(ByVal SDOName As String)
        If SetPointsAllowed Then
            Try
                ' A CANException on the read or the write skips the rest, including the redraw,
                ' and the failure is swallowed without a message.
                If CanList.NamedItem(SDOName).CanValue = 0 Then
                    CanList.NamedItem(SDOName).CanValue = 1
                Else
                    CanList.NamedItem(SDOName).CanValue = 0
                End If
                ' Node ID 0 is passed here, while the worker passes each node's own ID.
                CanReader.ReadIntoCache(SDOName, 0)
                RefreshDisplay()
            Catch e As CANException
                ' swallow
            End Try
        Else
            ShowAllowControlSettingDisabledMsgBox()
        End If
    End Sub

    Private Sub img_flush_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles img_flush.DoubleClick
        ActuateToggleControl("CRYO_FLUSH_VALVE")
    End Sub

    Private Sub img_AirVent_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles img_AirVent.DoubleClick
        ActuateToggleControl("CRYO_AIR_VENT_VALVE")
    End Sub

    Private Sub img_HeVent_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles img_HeVent.DoubleClick
        ActuateToggleControl("CRYO_HE_VENT_VALVE")
    End Sub

    Private Sub img_IsolationValve_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles img_IsolationValve.DoubleClick
        ActuateToggleControl("CRYO_ISOLATION_VALVE")
    End Sub

    ''' <summary>
    ''' Same toggle pattern as ActuateToggleControl, but opening from 0 needs confirmation, with
    ''' Cancel as the default button; closing needs none.
    ''' </summary>
    Private Sub img_Case_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles img_Case.DoubleClick

        Dim theSDOKey As String = "CRYO_CASE_VALVE"
        If SetPointsAllowed Then
            Try
                ' If the user cancels, nothing is written, but the cache read and the redraw below
                ' still run.
                If CanList.NamedItem(theSDOKey).CanValue = 0 Then
                    ' Asks for confirmation only when opening the case.
                    If MsgBox("This may vent cryostat vacuum!  Continue?", vbOKCancel + vbDefaultButton2, "Open Case Valve") = vbOK Then
                        CanList.NamedItem(theSDOKey).CanValue = 1
                    End If
                Else
                    CanList.NamedItem(theSDOKey).CanValue = 0
                End If
                ' Passes node ID 0, as in ActuateToggleControl, then redraws immediately.
                CanReader.ReadIntoCache(theSDOKey, 0)
                RefreshDisplay()
            Catch he As CANException
                ' swallow
            End Try
        Else
            ShowAllowControlSettingDisabledMsgBox()
        End If
    End Sub

    Private Sub img_BypassValve_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles img_BypassValve.DoubleClick
        ActuateToggleControl("CRYO_BYPASS_VALVE")
    End Sub

    Private Sub img_recirc_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles img_recirc.DoubleClick
        ActuateToggleControl("CRYO_RECIRCULATE_VALVE")
    End Sub

    Private Sub img_FillLine_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles img_FillLine.DoubleClick
        ActuateToggleControl("CRYO_FILL_VALVE")
    End Sub

    ''' <summary>
    ''' Reads status from COMPRESSOR_STATUS but writes to the separate COMPRESSOR_CONTROL variable,
    ''' so the image only changes once the worker's next pass reads back the new status.
    ''' </summary>
    Private Sub img_Compressor_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles img_Compressor.DoubleClick
        If SetPointsAllowed Then
            Try
                ' Status 0 sends 1 and status 1 sends 0. Any other status, for example a negative
                ' value, sends nothing and shows a message instead.
                Select Case CanList.NamedItem("COMPRESSOR_STATUS").CanValue
                    Case 0
                        CanList.NamedItem("COMPRESSOR_CONTROL").CanValue = 1
                    Case 1
                        CanList.NamedItem("COMPRESSOR_CONTROL").CanValue = 0
                    ' Covers every status other than 0 and 1, including the negative range allowed
                    ' by the signed type.
                    Case Else
                        MsgBox("Compressor is disconnected or powered off.")
                End Select
            Catch he As CANException
                ' swallow
            End Try
        Else
            ShowAllowControlSettingDisabledMsgBox()
        End If
    End Sub

    ''' <summary>
    ''' Reads CRYO_HIVAC_VALVE_STATUS and writes the opposite to CRYO_HIVAC_VALVE_OPEN_CLOSE.
    ''' Statuses 2 and 3, drawn with the "go" images, fall through with no action and no message.
    ''' </summary>
    Private Sub img_HiVac_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles img_HiVac.DoubleClick
        If SetPointsAllowed Then
            Try
                ' No redraw follows the write; the worker's next pass updates the image.
                Select Case CanList.NamedItem("CRYO_HIVAC_VALVE_STATUS").CanValue
                    Case 0
                        CanList.NamedItem("CRYO_HIVAC_VALVE_OPEN_CLOSE").CanValue = 1
                    Case 1
                        CanList.NamedItem("CRYO_HIVAC_VALVE_OPEN_CLOSE").CanValue = 0
                End Select
            Catch he As CANException
                ' swallow
            End Try
        Else
            ShowAllowControlSettingDisabledMsgBox()
        End If

    End Sub

    Private Sub ChamberPump_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChamberPump.DoubleClick
        ActuateToggleControl("CHAMBER_PUMP_SWITCH")
    End Sub

    Private Sub CircPump_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles CircPump.DoubleClick
        ActuateToggleControl("CIRC_PUMP_SWITCH")
    End Sub

    ''' <summary>
    ''' Prefills the target box with a live read so the form opens showing the current value; a CAN
    ''' failure leaves the box empty and the form still opens.
    ''' </summary>
    Private Sub MainFlowControlActivate_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles MainFlowControlActivate.LinkClicked
        Try
            MainFlowControlfrm.txtMFCTarget.Text = CanList.NamedItem("CRYO_MFC_FLOW_TARGET").CanValue
        Catch se As CANException
            MainFlowControlfrm.txtMFCTarget.Text = ""
        End Try
        ShowFormAtCursor(MainFlowControlfrm)
    End Sub

    Private Sub CryopumpControlActivate_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles CryopumpControlActivate.LinkClicked
        Try
            CryopumpControlfrm.txtCryopumpVoltage.Text = CanList.NamedItem("CRYOPUMP_HEATER_VOLTS").CanValue
        Catch se As CANException
            CryopumpControlfrm.txtCryopumpVoltage.Text = ""
        End Try
        ShowFormAtCursor(CryopumpControlfrm)
    End Sub

    ''' <summary>
    ''' The four fields are read in order; a CANException on any of them blanks all four, including
    ''' any already filled.
    ''' </summary>
    Private Sub LevelControlActivate_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LevelControlActivate.LinkClicked

        ' The targets come from the read-only *_READ and *_SETPOINT variables, not from the
        ' write-only variables the same names suggest.
        Try
            LevelControlfrm.levelPctEdit.Text = CanList.NamedItem("LEVEL_CONTROL_TARGET_READ").CanValue
            LevelControlfrm.levelTotPowerEdit.Text = CanList.NamedItem("LEVEL_TOTAL_FLOW_POWER_READ").CanValue
            LevelControlfrm.PotPowerEdit.Text = CanList.NamedItem("POT_HEATER_POWER_SETPOINT").CanValue
            LevelControlfrm.ImpedancePowerEdit.Text = CanList.NamedItem("IMPEDANCE_HEATER_POWER_SETPOINT").CanValue
        Catch se As CANException
            LevelControlfrm.levelPctEdit.Text = ""
            LevelControlfrm.levelTotPowerEdit.Text = ""
            LevelControlfrm.PotPowerEdit.Text = ""
            LevelControlfrm.ImpedancePowerEdit.Text = ""
        End Try

        ShowFormAtCursor(LevelControlfrm)

    End Sub

    ''' <summary>
    ''' F2 rounds the prefilled values, e.g. 45.678 shows as "45.68"; a failed read blanks both
    ''' boxes.
    ''' </summary>
    Private Sub FirstStageControlActivate_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles FirstStageControlActivate.LinkClicked

        Try
            FirstStageControlfrm.txtFirstStageTempSet.Text = String.Format("{0:F2}", CanList.NamedItem("FIRST_STAGE_TEMP_TARGET_READ").CanValue)
            FirstStageControlfrm.txtFirstStagePwrSet.Text = String.Format("{0:F2}", CanList.NamedItem("FIRST_STAGE_HEATER_POWER_SETPOINT").CanValue)
        Catch ex As CANException
            FirstStageControlfrm.txtFirstStageTempSet.Text = ""
            FirstStageControlfrm.txtFirstStagePwrSet.Text = ""
        End Try
        ShowFormAtCursor(FirstStageControlfrm)

    End Sub

    Private Sub SecondStageControlActivate_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles SecondStageControlActivate.LinkClicked

        Try
            SecondStageControlfrm.txtSecondStageTempSet.Text = String.Format("{0:F2}", CanList.NamedItem("SECOND_STAGE_TEMP_TARGET_READ").CanValue)
            SecondStageControlfrm.txtSecondStagePwrSet.Text = String.Format("{0:F2}", CanList.NamedItem("SECOND_STAGE_HEATER_POWER_SETPOINT").CanValue)
        Catch ex As CANException
            SecondStageControlfrm.txtSecondStageTempSet.Text = ""
            SecondStageControlfrm.txtSecondStagePwrSet.Text = ""
        End Try
        ShowFormAtCursor(SecondStageControlfrm)

    End Sub

    ''' <summary>
    ''' Writes -1 to the heartbeat timeout, which RefreshDisplay then reports as "Heartbeat Set To
    ''' Forever". Unlike the toggles, this failure is shown to the user.
    ''' </summary>
    Private Sub RunForeverToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RunForeverToolStripMenuItem.Click
        Try
            CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = -1
        Catch CANEx As CANException
            MsgBox("CAN Error: " & CANEx.Message, MsgBoxStyle.OkOnly, "CryoMon Error")
        End Try
    End Sub

    ''' <summary>
    ''' Shared by every control link and menu item that opens a secondary form, so they all open as
    ''' non-maximizable child windows near the pointer.
    ''' </summary>
    Private Sub ShowFormAtCursor(ByVal TheForm As Form)
        ' Display the form so that upper left corner is 10 pixels down and to the right of
        ' the current cursor position.  Also disable the maximize button, ensure it stays on top
        ' of the menu, and do not allow it to be shown in the task bar.
        TheForm.MaximizeBox = False
        TheForm.ShowInTaskbar = False
        ' Example: with the pointer at (400, 300), the form's corner lands at (410, 310).
        TheForm.Location = New System.Drawing.Point(System.Windows.Forms.Control.MousePosition.X + 10, System.Windows.Forms.Control.MousePosition.Y + 10)
        ' Without Manual, Windows Forms would ignore the Location set above and place the form
        ' itself.
        TheForm.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        ' A form that is already open is hidden first, so clicking the link again reopens it at
        ' the new pointer position.
        TheForm.Visible = False
        ' Passing Me makes this form the owner, which keeps the child above the main window.
        TheForm.Show(Me)
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim aboutDialog As AboutBox = New AboutBox
        aboutDialog.AppDetailsButton = True
        aboutDialog.ShowDialog(Me)
    End Sub

    Private Sub StatusControlActivate_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles StatusControlActivate.LinkClicked
        ShowFormAtCursor(StatusControlfrm)
    End Sub

    ''' <summary>
    ''' Sends the set-operational command to the cryostat node only; the other nodes are not
    ''' affected here.
    ''' </summary>
    Private Sub SetOperationalToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetOperationalToolStripMenuItem.Click
        Try
            QdCan.Instance().SetOperational(CRYO_NODE_ID)
        Catch CANEx As CANException
            MsgBox("Failed to set Cryostat Controller operational. Check to make sure it is online.", MsgBoxStyle.OkOnly, "CryoMon Error")
        End Try
    End Sub

    Private Sub SetHearbeatToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetHearbeatToolStripMenuItem.Click
        ShowFormAtCursor(HeartBeatFrm)
    End Sub

    Private Sub ShowAllowControlSettingDisabledMsgBox()
        MsgBox("The 'Allow Control' setting is disabled.", , "CryoMon")
    End Sub

    ''' <summary>
    ''' Always writes 0, whatever the current status, so it can close the valve without the toggle
    ''' logic of the image double-click.
    ''' </summary>
    Private Sub toolStripMenuItemCloseHiVacValve_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles toolStripMenuItemCloseHiVacValve.Click
        If SetPointsAllowed Then
            Try
                CanList.NamedItem("CRYO_HIVAC_VALVE_OPEN_CLOSE").CanValue = 0
            Catch he As CANException
                ' swallow
            End Try
        Else
            ShowAllowControlSettingDisabledMsgBox()
        End If

    End Sub

    ''' <summary>
    ''' Shares TopMost with AllowControlToolStripMenuItem_Click, so whichever of the two was clicked
    ''' last sets it.
    ''' </summary>
    Private Sub AlwayOnTopToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AlwayOnTopToolStripMenuItem.Click
        Me.TopMost = AlwayOnTopToolStripMenuItem.Checked
    End Sub
End Class
