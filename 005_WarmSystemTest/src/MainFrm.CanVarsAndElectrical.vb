' Defines the named CAN entries the operator interface uses and runs two bench tests: a compressor
' check and a cryostat electrical check. LoadCanVarList fills CanList with name, node, object
' index, subindex, data type and access for each entry. The electrical test then reads and writes
' those entries by name through CanList.NamedItem, so the list has to be loaded before it runs.
' The compressor test instead reads objects directly through the shared QdCan instance with
' ReadSDO. Both tests lock the other groups, call MyDoEvents between steps, record results on
' their result items and restore the controls in Finally. On a CAN error or an abort, a local flag
' keeps the error text on the label, and Finally throws TestFailedException.
Option Explicit On

Imports System.Threading
Imports System.IO.Ports
Imports BRIRIREX.CANInterface
Imports System.DateTime
Imports Microsoft.Win32.SafeHandles

Partial Public Class MainFrm
    Inherits System.Windows.Forms.Form

#Region " GUI for electrical test "

#End Region

#Region " GUI for compressor test "

#End Region

#Region "CAN Var Definitions"

    ' Here we define all the CAN variables that we want to watch or log... this is a required step for any operator interface that 
    ' receives or sends CAN messages.

    Public Const UTILITY_NODE_ID As Integer = 14 ' Node ID for cryostat utility board node

    ''' <summary>
    ''' Each Add call takes a name, node ID, object index, subindex, type and access mode. Some
    ''' objects are listed under two names: node 3 &amp;H6122 sub 2 appears as both
    ''' CHAMBER_BLOCK_TEMP and BLOCK_TEMPERATURE, and the neck and upper-neck temperatures are
    ''' listed twice in the same way.
    ''' </summary>
    Private Sub LoadCanVarList()
        ' The list is cleared first, so calling this again rebuilds it instead of adding a second
        ' copy of every name.
        CanList.Clear()

        'MCB Commands to Cryostat Controller
        CanList.Add("HEARTBEAT_TIMEOUT_SET", 5, &H6015, 2, TCanType.S32, TCanAttr.RW)

        'helium pressure regulator control
        CanList.Add("CRYO_FLOW_READBACK", 5, &H6021, 4, TCanType.F32, TCanAttr.RO)
        'MFC commands 
        CanList.Add("CRYO_MFC_ENGAGE", 5, &H6020, 4, TCanType.U8, TCanAttr.WO)
        ' These entries share index &H6020 with CRYO_MFC_ENGAGE and differ only by subindex. The
        ' direct set can only be written and the flow target can only be read.
        CanList.Add("CRYO_MFC_DIRECT_SET", 5, &H6020, 5, TCanType.F32, TCanAttr.WO)
        CanList.Add("CRYO_MFC_FLOW_TARGET", 5, &H6020, 6, TCanType.F32, TCanAttr.RO)

        'Second stage regen heater
        CanList.Add("SECOND_STAGE_HEATER_POWER", 5, &H6053, 4, TCanType.F32, TCanAttr.RW)
        ' The cryostat heaters all use one layout on their own index (&H6053, &H6063, &H6073,
        ' &H6074): sub 4 is power (read/write) and sub 8 is the setpoint (read-only). The pot and
        ' impedance heaters also take a write-only resistance at sub 7.
        CanList.Add("SECOND_STAGE_HEATER_POWER_SETPOINT", 5, &H6053, 8, TCanType.F32, TCanAttr.RO)
        'First stage regen heater
        CanList.Add("FIRST_STAGE_HEATER_POWER", 5, &H6063, 4, TCanType.F32, TCanAttr.RW)
        CanList.Add("FIRST_STAGE_HEATER_POWER_SETPOINT", 5, &H6063, 8, TCanType.F32, TCanAttr.RO)
        'Pot heater
        CanList.Add("POT_HEATER_POWER", 5, &H6073, 4, TCanType.F32, TCanAttr.RW)
        CanList.Add("POT_HEATER_POWER_SETPOINT", 5, &H6073, 8, TCanType.F32, TCanAttr.RO)
        'Impedance Heater
        CanList.Add("IMPEDANCE_HEATER_POWER", 5, &H6074, 4, TCanType.F32, TCanAttr.RW)
        CanList.Add("IMPEDANCE_HEATER_POWER_SETPOINT", 5, &H6074, 8, TCanType.F32, TCanAttr.RO)
        'Helium Vent Heater
        CanList.Add("CRYOPUMP_HEATER_VOLTS", 5, &H6093, 3, TCanType.F32, TCanAttr.RW)
        ' The electrical test writes and reads back this power entry. The volts entry on sub 3 of
        ' the same object is not used by the tests here.
        CanList.Add("CRYOPUMP_HEATER_POWER", 5, &H6093, 4, TCanType.F32, TCanAttr.RW)

        'thermometers
        CanList.Add("FIRST_STAGE_TEMP", 5, &H6112, 2, TCanType.F32, TCanAttr.RO)
        ' Each thermometer has its own index with its value at subindex 2. The TCM temperatures on
        ' node 3 use the same layout.
        CanList.Add("SECOND_STAGE_TEMP", 5, &H6113, 2, TCanType.F32, TCanAttr.RO)
        CanList.Add("MAGNET_THERM_TEMP", 5, &H6114, 2, TCanType.F32, TCanAttr.RO)

        'Versa-Valve Commands
        CanList.Add("CRYO_HE_VENT_VALVE", 5, &H6200, 1, TCanType.U8, TCanAttr.RW)
        ' All versa-valves share index &H6200, and the valve is chosen by subindex. Subindexes 7
        ' to 10 are not listed.
        CanList.Add("CRYO_FLUSH_VALVE", 5, &H6200, 2, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_BYPASS_VALVE", 5, &H6200, 3, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_FILL_VALVE", 5, &H6200, 4, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_RECIRCULATE_VALVE", 5, &H6200, 5, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_AIR_VENT_VALVE", 5, &H6200, 6, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_ISOLATION_VALVE", 5, &H6200, 11, TCanType.U8, TCanAttr.RW)
        CanList.Add("CRYO_CASE_VALVE", 5, &H6200, 12, TCanType.U8, TCanAttr.RW)

        'Circulation Loop Control
        CanList.Add("CIRCULATION_LOOP_STATE", 5, &H6040, 1, TCanType.U8, TCanAttr.RW)

        'Pressure sensors
        CanList.Add("EXHAUST_FLOW", 5, &H6300, 2, TCanType.F32, TCanAttr.RO)
        ' The pressure readings are read-only subindexes of &H6300.
        CanList.Add("DUMP_PRESSURE", 5, &H6300, 3, TCanType.F32, TCanAttr.RO)
        CanList.Add("ANNULUS_PRESSURE", 5, &H6300, 4, TCanType.F32, TCanAttr.RO)

        'Pump Switches
        CanList.Add("CIRC_PUMP_SWITCH", 5, &H6400, 1, TCanType.U8, TCanAttr.RW)
        CanList.Add("CHAMBER_PUMP_SWITCH", 5, &H6400, 2, TCanType.U8, TCanAttr.RW)

        'Compressor Commands
        CanList.Add("COMPRESSOR_STATUS", 5, &H6600, 2, TCanType.S8, TCanAttr.RO)
        ' On &H6600, sub 1 takes control commands and sub 2 returns a signed status byte.
        ' RunCompressorTest reads that same index, subindex and type directly with ReadSDO instead
        ' of going through this entry.
        CanList.Add("COMPRESSOR_CONTROL", 5, &H6600, 1, TCanType.U8, TCanAttr.WO)

        'Versa valve hivac switch
        CanList.Add("CRYO_HIVAC_VALVE_STATUS", 5, &H6500, 2, TCanType.U8, TCanAttr.RO)
        CanList.Add("CRYO_HIVAC_VALVE_OPEN_CLOSE", 5, &H6500, 1, TCanType.U8, TCanAttr.WO)

        ' On &H6040, the loop state at sub 1 is read/write, the status at sub 2 is read-only and
        ' the high-nibble byte at sub 3 is write-only.
        CanList.Add("CIRCULATION_LOOP_STATUS", 5, &H6040, 2, TCanType.U8, TCanAttr.RO)
        CanList.Add("CIRCULATION_LOOP_STATUS_HIGH_NIBBLE", 5, &H6040, 3, TCanType.U8, TCanAttr.WO)
        CanList.Add("CASE_STATUS", 5, &H6030, 2, TCanType.U8, TCanAttr.RW)
        'Fridge Status
        CanList.Add("CHAMBER_REGEN_STATUS", 5, &H6010, 2, TCanType.U8, TCanAttr.RO)
        CanList.Add("CHAMBER_STATUS_HIGH_NIBBLE", 5, &H6010, 4, TCanType.U8, TCanAttr.WO)
        CanList.Add("CHAMBER_COMMAND", 5, &H6010, 1, TCanType.U8, TCanAttr.RW)

        ' These gauge entries take their node from HIVACGAUGE_NODE_ID instead of a literal. The
        ' firmware version is read as a string.
        CanList.Add("HIVAC_FW_VERSION", HIVACGAUGE_NODE_ID, &H100A, 0, TCanType.STR, TCanAttr.RO)
        CanList.Add("HIVAC_PRESSURE", HIVACGAUGE_NODE_ID, &H6000, 1, TCanType.F32, TCanAttr.RO)
        CanList.Add("HIVAC_ATM_CALC_THRESHOLD", HIVACGAUGE_NODE_ID, &H6000, 10, TCanType.F32, TCanAttr.RW)
        CanList.Add("HIVAC_ATM_CALC_GATE", HIVACGAUGE_NODE_ID, &H6000, 11, TCanType.U32, TCanAttr.RW)


        '''''''''TCM Commands''''''''
        CanList.Add("CHAMBER_BLOCK_TEMP", 3, &H6122, 2, TCanType.F32, TCanAttr.RO)
        CanList.Add("CHAMBER_NECK_TEMP", 3, &H6121, 2, TCanType.F32, TCanAttr.RO)
        CanList.Add("CHAMBER_UPPER_NECK_TEMP", 3, &H6123, 2, TCanType.F32, TCanAttr.RO)

        ' Level Sensor
        CanList.Add("LEVEL_SENSOR_EXCITATION_CODE", UTILITY_NODE_ID, &H6000, 2, TCanType.U8, TCanAttr.RW)
        CanList.Add("LEVEL_SENSOR_RATE_CODE", UTILITY_NODE_ID, &H6000, 3, TCanType.U8, TCanAttr.RW)
        CanList.Add("LEVEL_SENSOR_RUN", UTILITY_NODE_ID, &H6000, 1, TCanType.U8, TCanAttr.RW)
        CanList.Add("LEVEL_SENSOR_CAPDAC_OUTPUT", UTILITY_NODE_ID, &H6000, 5, TCanType.F32, TCanAttr.RW)
        CanList.Add("LEVEL_SENSOR_CAPDAC_ENABLE", UTILITY_NODE_ID, &H6000, 4, TCanType.U8, TCanAttr.RW)
        CanList.Add("LEVEL_SENSOR_NUMAVG", UTILITY_NODE_ID, &H6000, 12, TCanType.S16, TCanAttr.RW)
        CanList.Add("LEVEL_READBACK_PCT", UTILITY_NODE_ID, &H6000, 9, TCanType.F32, TCanAttr.RO)
        CanList.Add("LEVEL_READBACK_PICOFARADS", UTILITY_NODE_ID, &H6000, 7, TCanType.F32, TCanAttr.RO)

        ' Level Control
        CanList.Add("LEVEL_CONTROL_COB_ID", 5, &H1401, 1, TCanType.U32, TCanAttr.WO)
        CanList.Add("LEVEL_CONTROL_TYPE", 5, &H1401, 2, TCanType.U8, TCanAttr.WO)
        ' The level target is written at &H6070 but read back at &H6071. The first-stage
        ' (&H6060/&H6061) and second-stage (&H6050/&H6051) targets split write and readback in the
        ' same way.
        CanList.Add("LEVEL_CONTROL_TARGET", 5, &H6070, 1, TCanType.F32, TCanAttr.WO)
        CanList.Add("LEVEL_CONTROL_TARGET_READ", 5, &H6071, 1, TCanType.F32, TCanAttr.RO)
        CanList.Add("LEVEL_CONTROL_BAND", 5, &H6070, 2, TCanType.F32, TCanAttr.WO)

        CanList.Add("LEVEL_CONTROL_UPPER_BAND_LIM", 5, &H6070, 3, TCanType.F32, TCanAttr.WO)
        CanList.Add("LEVEL_CONTROL_LOWER_BAND_LIM", 5, &H6070, 4, TCanType.F32, TCanAttr.WO)
        CanList.Add("LEVEL_CONTROL_MODE", 5, &H6070, 5, TCanType.U8, TCanAttr.WO)
        CanList.Add("LEVEL_CONTROL_DONT_USE_MAX", 5, &H6070, 7, TCanType.U8, TCanAttr.WO)
        CanList.Add("LEVEL_CONTROL_USE_TWO_SLOPES", 5, &H6070, 9, TCanType.U8, TCanAttr.WO)
        CanList.Add("LEVEL_TOTAL_FLOW_POWER", 5, &H6070, 10, TCanType.F32, TCanAttr.WO)
        CanList.Add("LEVEL_TOTAL_FLOW_POWER_READ", 5, &H6071, 13, TCanType.F32, TCanAttr.RO)
        ' The electrical test writes 0 here before it drives the pot heater directly.
        CanList.Add("LEVEL_CONTROL_EXECUTE", 5, &H6070, 6, TCanType.U8, TCanAttr.WO)

        CanList.Add("POT_HEATER_RESISTANCE", 5, &H6073, 7, TCanType.F32, TCanAttr.WO)
        CanList.Add("IMPEDANCE_HEATER_RESISTANCE", 5, &H6074, 7, TCanType.F32, TCanAttr.WO)

        ' First Stage Temperature Control
        CanList.Add("FIRST_STAGE_TEMP_EXECUTE", 5, &H6060, 6, TCanType.U8, TCanAttr.WO)
        ' Both stages' heater percentages share &H6080: the first stage is sub 3 and the second
        ' stage is sub 1.
        CanList.Add("FIRST_STAGE_HEATER_PCT", 5, &H6080, 3, TCanType.F32, TCanAttr.WO)
        CanList.Add("FIRST_STAGE_TEMP_TARGET", 5, &H6060, 1, TCanType.F32, TCanAttr.WO)
        CanList.Add("FIRST_STAGE_TEMP_BAND", 5, &H6060, 2, TCanType.F32, TCanAttr.WO)
        CanList.Add("FIRST_STAGE_UPPER_BAND_LIM", 5, &H6060, 3, TCanType.F32, TCanAttr.WO)
        CanList.Add("FIRST_STAGE_LOWER_BAND_LIM", 5, &H6060, 4, TCanType.F32, TCanAttr.WO)
        CanList.Add("FIRST_STAGE_CONTROL_MODE", 5, &H6060, 5, TCanType.U8, TCanAttr.WO)
        CanList.Add("FIRST_STAGE_TEMP_TARGET_READ", 5, &H6061, 1, TCanType.F32, TCanAttr.RO)

        ' Second Stage Temperature Control    
        CanList.Add("SECOND_STAGE_TEMP_EXECUTE", 5, &H6050, 6, TCanType.U8, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_HEATER_PCT", 5, &H6080, 1, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_TEMP_TARGET", 5, &H6050, 1, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_TEMP_BAND", 5, &H6050, 2, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_UPPER_BAND_LIM", 5, &H6050, 3, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_LOWER_BAND_LIM", 5, &H6050, 4, TCanType.F32, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_CONTROL_MODE", 5, &H6050, 5, TCanType.U8, TCanAttr.WO)
        CanList.Add("SECOND_STAGE_TEMP_TARGET_READ", 5, &H6051, 1, TCanType.F32, TCanAttr.RO)

        ' Node State CAN Messages
        CanList.Add("CRYOSTAT_NODE_STATE", 5, &H2001, 6, TCanType.U8, TCanAttr.RO)
        CanList.Add("TCM_NODE_STATE", 3, &H2001, 6, TCanType.U8, TCanAttr.RO)

        CanList.Add("HIVACGAUGE_NODE_STATE", HIVACGAUGE_NODE_ID, &H2001, 6, TCanType.U8, TCanAttr.RO)
        CanList.Add("UTILITY_NODE_STATE", UTILITY_NODE_ID, &H2001, 6, TCanType.U8, TCanAttr.RO)

        ' This entry uses the same index and subindex as SECOND_STAGE_TEMP_TARGET, but on node 3,
        ' so it addresses a different device.
        CanList.Add("INITIALIZE_TEMPERATURE_CONTROL", 3, &H6050, 1, TCanType.U8, TCanAttr.RW)
        CanList.Add("TCM_HEARTBEAT_TIMEOUT", 3, &H6004, 2, TCanType.U32, TCanAttr.RW)

        ' The TCM heartbeat (sub 1, write-only) and its timeout (sub 2) share &H6004.
        CanList.Add("TCM_HEARTBEAT", 3, &H6004, 1, TCanType.U8, TCanAttr.WO)

        '''''TCM Commands''''''
        '********* If we stop using the SX5 then we can eliminate the lower nibble of each byte)

        '********* Base Block
        '" Measured Temperature
        CanList.Add("BLOCK_TEMPERATURE", 3, &H6122, 2, TCanType.F32, TCanAttr.RO)
        '" Excitation and Bridge for Block

        CanList.Add("BLOCK_EXCITATION_MODE", 3, &H6102, 1, TCanType.U8, TCanAttr.RW)
        ' Each TCM sensor has its own index (&H6101 to &H6103) with excitation mode, bridge mode
        ' and excitation microvolts at subs 1 to 3.
        CanList.Add("BLOCK_BRIDGE_MODE", 3, &H6102, 2, TCanType.U8, TCanAttr.RW)
        CanList.Add("BLOCK_EXCITATION_UVOLTS", 3, &H6102, 3, TCanType.F32, TCanAttr.RW)

        '********* Base Neck
        '" Measured Temperature
        CanList.Add("NECK_TEMPERATURE", 3, &H6121, 2, TCanType.F32, TCanAttr.RO)
        '" Excitation and Bridge for Neck

        CanList.Add("NECK_EXCITATION_MODE", 3, &H6101, 1, TCanType.U8, TCanAttr.RW)
        CanList.Add("NECK_BRIDGE_MODE", 3, &H6101, 2, TCanType.U8, TCanAttr.RW)
        CanList.Add("NECK_EXCITATION_UVOLTS", 3, &H6101, 3, TCanType.F32, TCanAttr.RW)

        '********* Upper Neck
        '" Measured Temperature
        CanList.Add("UPPER_NECK_TEMPERATURE", 3, &H6123, 2, TCanType.F32, TCanAttr.RO)
        '" Excitation and Bridge for Upper Neck

        CanList.Add("UPPER_NECK_EXCITATION_MODE", 3, &H6103, 1, TCanType.U8, TCanAttr.RW)
        CanList.Add("UPPER_NECK_BRIDGE_MODE", 3, &H6103, 2, TCanType.U8, TCanAttr.RW)
        CanList.Add("UPPER_NECK_EXCITATION_UVOLTS", 3, &H6103, 3, TCanType.F32, TCanAttr.RW)

        '**********Block**********
        '********* Base Heater:
        CanList.Add("BLOCK_HEATER_MODE", 3, &H6012, 1, TCanType.U8, TCanAttr.RW)
        ' TCM heaters differ from the cryostat heaters: sub 1 is mode, sub 4 power is read-only,
        ' and sub 5 holds the writable setpoint.
        CanList.Add("BLOCK_HEATER_POWER", 3, &H6012, 4, TCanType.F32, TCanAttr.RO)
        CanList.Add("BLOCK_HEATER_POWER_SETPOINT", 3, &H6012, 5, TCanType.F32, TCanAttr.RW)

        '********* Neck Heater
        CanList.Add("NECK_HEATER_MODE", 3, &H6002, 1, TCanType.U8, TCanAttr.RW)
        CanList.Add("NECK_HEATER_POWER", 3, &H6002, 4, TCanType.F32, TCanAttr.RO)
        CanList.Add("NECK_HEATER_POWER_SETPOINT", 3, &H6002, 5, TCanType.F32, TCanAttr.RW)

        '********* Upper Neck Heater
        CanList.Add("UPPER_NECK_HEATER_MODE", 3, &H6022, 1, TCanType.U8, TCanAttr.RW)
        CanList.Add("UPPER_NECK_HEATER_POWER", 3, &H6022, 4, TCanType.F32, TCanAttr.RO)
        CanList.Add("UPPER_NECK_HEATER_POWER_SETPOINT", 3, &H6022, 5, TCanType.F32, TCanAttr.RW)

    End Sub

#End Region

    Private Const VentUpPressureTorr As Double = 1000.0# 'pressure we expect when vent heaters


#Region "Utility Functions"

    ''' <summary>
    ''' Both ends use the same format string. For example, (239, 247, "0") gives "239 to 247", which
    ''' is the compressor charge test's Expected text.
    ''' </summary>
    Public Function ExpectedTextUsingRange(ByVal min As Double, ByVal max As Double, ByVal sFormat As String) As String

        Return Format(min, sFormat) & " to " & Format(max, sFormat)

    End Function

#End Region

    ' handles the 'X' click for closing the form
    Private Sub MainFrm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) _
    Handles Me.FormClosing
        ' Only the flag is set. e.Cancel is not touched, so the form still closes.
        requestExit = True
    End Sub


#Region "Timers for starting and 'waiting during tests"

    Public Sub StartTimerForStartingTest()
        ' A 1 ms interval makes the first tick arrive at the earliest moment the timer allows
        ' after Start.
        timerForStartingTests.Interval = 1 ' use the smallest value
        timerForStartingTests.Start()
    End Sub

    Public Sub StartTimerForWaitingDuringTest(ByVal timeOutSeconds As Integer)
        ' timedOut is cleared before the timer starts, so an earlier expiry cannot count against
        ' this wait.
        timedOut = False
        ' For example, 5 seconds becomes an interval of 5000. The multiplication is done in
        ' Integer, so inputs above 2,147,483 overflow.
        timerForWaitingDuringTest.Interval = timeOutSeconds * 1000 ' convert into milliseconds 
        timerForWaitingDuringTest.Start()
    End Sub
    Public Sub StopTimerForWaitingDuringTest()
        ' This only stops the timer. timedOut keeps whatever value it already had.
        timerForWaitingDuringTest.Stop()
    End Sub

#End Region

#Region "Compressor Test"


    ''' <summary>
    ''' The status check does not end the test when it fails. Its message stays in lastStatus unless
    ''' the charge check fails and replaces it, so a passing charge reading still reports the
    ''' earlier compressor fault.
    ''' </summary>
    Private Sub RunCompressorTest()

        DisableAllGroupsExcept(grpCompressor)
        btnStartCompressorTest.Enabled = False
        ClearResultsInGroup(grpCompressor)
        ' Both tests use the single shared QdCan instance.
        Dim canUtility As QdCan = QdCan.Instance()
        ' Set only by the CAN error handler. It makes Finally keep the error text on the label and
        ' throw instead of showing lastStatus.
        Dim preventFinallyStatus As Boolean = False
        Dim lastStatus As String = ""

        Try


            lblCompressorStatus.Text = "Testing compressor communication..."
            MyDoEvents()
            Dim compressorState As TCompressorStatus
            ' The signed byte read from &H6600 sub 2 is cast straight to TCompressorStatus. Only
            ' OffNoError counts as a pass.
            compressorState = CType(canUtility.ReadSDO(CRYO_NODE_ID, &H6600, 2, TCanType.S8), TCompressorStatus)

            trCompressor.Measured = CompressorStatusString(compressorState)
            ' NoComm and every other non-OffNoError state fail. They differ only in the hint
            ' written to lastStatus.
            If compressorState = TCompressorStatus.OffNoError Then
                trCompressor.Success = TriState.True
                lastStatus = "Compressor test successful."
            ElseIf compressorState = TCompressorStatus.NoComm Then
                trCompressor.Success = TriState.False
                lastStatus = "Failed to communicate with compressor. Check serial cable and compressor power."
            Else
                trCompressor.Success = TriState.False
                lastStatus = "Compressor in wrong state. Check compressor display."
            End If

            lblCompressorStatus.Text = "Testing compressor charge pressure..."
            MyDoEvents()
            Dim lowBoundPSI As Double
            Dim highBoundPSI As Double

            ' Both branches set the same bounds. The charge test passes only for a reading
            ' strictly above 239 and strictly below 247.
            If CType(canUtility.ReadSDO(TCM_NODE_ID, &H6A00, 1, TCanType.S16), Int16) > 55 Then
                'The function polls a thermometer in the TCM
                'if block temp is over 55 degrees C 
                lowBoundPSI = 239.0
                highBoundPSI = 247.0
            Else
                'In March of 09 it was decided that we don't need to worry about these changes.
                lowBoundPSI = 239.0
                highBoundPSI = 247.0
            End If

            ' With both branches giving 239 and 247, Expected always reads "239 to 247".
            trCompressorCharge.Expected = ExpectedTextUsingRange(lowBoundPSI, highBoundPSI, "0") ' format as PSI unit

            Dim chargePressure As Single
            ' The unsigned 16-bit reading is stored as Single and shown with the "0" format. For
            ' example, 243 passes, while 239 and 247 both fail because the bounds are exclusive.
            chargePressure = canUtility.ReadSDO(CRYO_NODE_ID, &H6700, 5, TCanType.U16)
            trCompressorCharge.Measured = Format(chargePressure, "0") ' format as PSI unit


            ' Check if pressure is within the desired range
            If chargePressure < highBoundPSI And chargePressure > lowBoundPSI Then
                trCompressorCharge.Success = TriState.True
            Else
                trCompressorCharge.Success = TriState.False
                ' This replaces any message left by the status check.
                lastStatus = "Compressor charge pressure incorrect."
                ' The item is marked failed before this is thrown. Nothing here catches it, so it
                ' leaves the method after Finally has re-enabled the controls and shown lastStatus.
                Throw New TestFailedException()
            End If

        Catch appExit As ApplicationExitException
            ' After SetSafeState, Finally still re-enables the controls and shows lastStatus. This
            ' exception is not rethrown.
            SetSafeState()

        Catch ex As CANException
            ' The message box appears before Finally runs. Finally then unlocks the groups and
            ' throws TestFailedException, and the CAN error text stays on the label.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "CAN Error")
            lblCompressorStatus.Text = "CAN error. Please verify that the Cryostat Controller is turned on and connected to CAN, then try again."
            preventFinallyStatus = True

        Finally
            EnableAllGroups()
            btnStartCompressorTest.Enabled = True
            If Not preventFinallyStatus Then
                lblCompressorStatus.Text = lastStatus
            Else
                ' An exception thrown from Finally replaces any exception still leaving the Try
                ' block.
                Throw New TestFailedException()

            End If
        End Try

    End Sub

#End Region


#Region "Electrical Test"

    ''' <summary>
    ''' Every check adds to errorCount on failure and the test carries on, so one run reports all
    ''' failures together. The abort button is enabled only while the test runs.
    ''' </summary>
    Private Sub RunElectricalTest()

        DisableAllGroupsExcept(grpElectrical)
        btnAbortElectrical.Enabled = True
        btnElectricalTest.Enabled = False
        ClearResultsInGroup(grpElectrical)
        ' errorCount is a field reset at the start of each run, and Finally reads it to build the
        ' summary.
        errorCount = 0

        Dim canUtility As QdCan = QdCan.Instance()
        Dim preventFinallyStatus As Boolean = False

        Try

            '--- First the temperature sensors ---
            lblElectricalStatus.Text = "Testing thermometers..."
            Dim temperature As Double

            ' First Stage and Second Stage
            temperature = CanList.NamedItem("FIRST_STAGE_TEMP").CanValue
            ' The temperature comes from the cached CAN entry, and ProcessThermometerResult fills
            ' trT1 and returns False on a failure.
            If Not ProcessThermometerResult(temperature, trT1) Then errorCount += 1

            ' Pending UI events, such as a click on the enabled abort button, are handled between
            ' steps.
            MyDoEvents()
            temperature = CanList.NamedItem("SECOND_STAGE_TEMP").CanValue
            If Not ProcessThermometerResult(temperature, trT2) Then errorCount += 1

            MyDoEvents()
            temperature = CanList.NamedItem("MAGNET_THERM_TEMP").CanValue
            If Not ProcessThermometerResult(temperature, trMagnetT) Then errorCount += 1
            MyDoEvents()

            '--- Second the heaters ---
            lblElectricalStatus.Text = "Testing heaters..."


            ' The 60 is restored only at the end of the normal path, so a caught exception leaves
            ' this method's last write at -1.
            CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = -1 'disable blanket 60 sec timeout until circulation starts
            ' The controller is put into operational mode before any heater power is written.
            canUtility.SetOperational(CRYO_NODE_ID) ' -- Put the CRYO Cryostat Controller into operational mode. 

            ' Each heater follows the same steps: write the setpoint, wait, read back the reported
            ' power, write 0, then judge. The heater is already off before the result is judged.
            CanList.NamedItem("FIRST_STAGE_TEMP_EXECUTE").CanValue = 0
            CanList.NamedItem("FIRST_STAGE_HEATER_POWER").CanValue = HeaterSetpointWatts
            WaitAndDoEvents(HeaterStabilizationWaitSec)
            Dim heaterPower As Double
            heaterPower = CanList.NamedItem("FIRST_STAGE_HEATER_POWER").CanValue
            CanList.NamedItem("FIRST_STAGE_HEATER_POWER").CanValue = 0
            ' We don't need to do sum-of-squares adding based on the stats done in March of 09.
            ' 2.0 watts is above the zero point
            If Not ProcessHeaterResult(heaterPower, HeaterSetpointWatts, trHtr1) Then errorCount += 1

            CanList.NamedItem("SECOND_STAGE_TEMP_EXECUTE").CanValue = 0
            CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = HeaterSetpointWatts
            WaitAndDoEvents(HeaterStabilizationWaitSec)
            heaterPower = CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue
            CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = 0
            ' We don't need to do sum-of-squares adding based on the stats done in March of 09.
            ' 2.0 watts is above the zero point 
            If Not ProcessHeaterResult(heaterPower, HeaterSetpointWatts, trHtr2) Then errorCount += 1

            ' The cryopump heater has no execute entry to clear before it is driven.
            CanList.NamedItem("CRYOPUMP_HEATER_POWER").CanValue = HeaterSetpointWatts
            WaitAndDoEvents(HeaterStabilizationWaitSec)
            heaterPower = CanList.NamedItem("CRYOPUMP_HEATER_POWER").CanValue
            CanList.NamedItem("CRYOPUMP_HEATER_POWER").CanValue = 0

            'light weight regen heater for recirc chamber
            If Not ProcessHeaterResult(heaterPower, HeaterSetpointWatts, trRegenHeat) Then errorCount += 1
            CanList.NamedItem("LEVEL_CONTROL_EXECUTE").CanValue = 0
            'level sensor (recirc vol heater) and pot heater 
            CanList.NamedItem("POT_HEATER_POWER").CanValue = LowHeaterSetpointWatts
            WaitAndDoEvents(HeaterStabilizationWaitSec)
            heaterPower = CanList.NamedItem("POT_HEATER_POWER").CanValue
            CanList.NamedItem("POT_HEATER_POWER").CanValue = 0
            ' Both values are scaled to milliwatts and the expected value is fixed at 1000/50 =
            ' 20, whatever LowHeaterSetpointWatts is. For example, a readback of 0.021 W is
            ' compared as 21 against 20.
            If Not ProcessHeaterResult(heaterPower * 1000, 1000 / 50.0, trPotHtr) Then errorCount += 1

            'The impedance heater on the recirc cart is only supposed to be on at low power during vent and is removed from rails
            CanList.NamedItem("IMPEDANCE_HEATER_POWER").CanValue = LowHeaterSetpointWatts
            WaitAndDoEvents(HeaterStabilizationWaitSec)
            heaterPower = CanList.NamedItem("IMPEDANCE_HEATER_POWER").CanValue
            CanList.NamedItem("IMPEDANCE_HEATER_POWER").CanValue = 0
            ' Same scaling as the pot heater: a readback of 0.019 W is compared as 19 against an
            ' expected 20.
            If Not ProcessHeaterResult(heaterPower * 1000, 1000 / 50.0, trImpedanceHtr) Then errorCount += 1

            '--- Third the level sensor ---
            lblElectricalStatus.Text = "Testing level sensor..."

            ' send the required can messages to configure the level sensor
            CanList.NamedItem("LEVEL_SENSOR_EXCITATION_CODE").CanValue = 2
            ' The excitation and rate codes are written before the run command, so the conversion
            ' starts with the new settings.
            CanList.NamedItem("LEVEL_SENSOR_RATE_CODE").CanValue = 4

            ' Start an conversion.
            CanList.NamedItem("LEVEL_SENSOR_RUN").CanValue = 1

            ' Set the cap dac so that we can read the level sensor values
            CanList.NamedItem("LEVEL_SENSOR_CAPDAC_OUTPUT").CanValue = 0
            ' The CapDAC output is set to 0 before it is enabled.
            CanList.NamedItem("LEVEL_SENSOR_CAPDAC_ENABLE").CanValue = 1

            'set number of averages to 8 - more than enough to get past garbage
            CanList.NamedItem("LEVEL_SENSOR_NUMAVG").CanValue = 8

            ' Wait for a capacitance value to know that we are reading the CANTT spec.
            WaitAndDoEvents(3)

            Dim levelSensorCapacitance As Double
            ' This reading is taken only after the 3 s wait, so conversions using the new settings
            ' and averaging have had time to produce a value.
            levelSensorCapacitance = CanList.NamedItem("LEVEL_READBACK_PICOFARADS").CanValue
            trLevelSensor.Measured = Format(levelSensorCapacitance, "0.00")

            ' The pass window is exclusive on both sides. If the typical value were 100 pF with
            ' 10% tolerance, the reading would have to lie strictly between 90 and 110.
            If levelSensorCapacitance > LevelSensorTypicalCapacitancepF * (1 - LevelSensorTolerancePct / 100) And levelSensorCapacitance < LevelSensorTypicalCapacitancepF * (1 + LevelSensorTolerancePct / 100) Then
                trLevelSensor.Success = TriState.True
            Else
                trLevelSensor.Success = TriState.False
                errorCount += 1
            End If

            ' Reached only when no exception is thrown. It replaces the -1 written before the
            ' heater steps.
            CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = 60 'timeoout circulation if no can message from cart for 1 min

        Catch appExit As ApplicationExitException
            ' No flag is set here, so Finally still reports the errors counted up to that point
            ' and does not throw.
            SetSafeState()

        Catch abortException As AbortException
            ' The abort text is kept on the label because the flag stops Finally from writing the
            ' summary.
            lblElectricalStatus.Text = "Cryostat electrical test aborted."
            preventFinallyStatus = True
            SetSafeState()


        Catch ex As CANException
            ' Unlike the compressor test, this handler calls SetSafeState before the message box,
            ' because heaters may have been driven.
            SetSafeState()
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "CAN Error")
            lblElectricalStatus.Text = "CAN error." & vbNewLine & "Please verify that the Cryostat Controller and Cryostat Utility Module are turned on and connected to CAN, then try again"
            preventFinallyStatus = True

        Finally
            ' Finally restores the controls on every path. For example, errorCount = 3 gives
            ' "There were 3 failures…", and exactly 1 uses the singular wording.
            EnableAllGroups()
            btnAbortElectrical.Enabled = False
            btnElectricalTest.Enabled = True
            If Not preventFinallyStatus Then
                If errorCount = 0 Then
                    lblElectricalStatus.Text = "Cryostat electrical test successful."
                ElseIf errorCount = 1 Then
                    lblElectricalStatus.Text = "There was 1 failure during the cryostat electrical test." & vbNewLine & "Correct the problem and then test again."
                Else
                    lblElectricalStatus.Text = "There were " & CStr(errorCount) & " failures during the cryostat electrical test." & vbNewLine & "Correct the problems and then test again."
                End If
            Else
                ' Reached after an abort or a CAN error, once the controls have been re-enabled.
                Throw New TestFailedException()
            End If
        End Try

    End Sub


#End Region


End Class
