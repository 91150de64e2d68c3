' Defines the shared contract for instrument drivers: status and command enumerations, abstract
' set/get pairs for temperature, field, chamber and rotator position, and default bodies for PPMS
' item reads and raw commands. WaitFor blocks the calling thread and polls WaitConditionReached,
' which calls the derived Get methods until every requested quantity reports a settled status or a
' one-shot timer marks the timeout. TimeoutReached is the only state shared between WaitFor and
' the timer's Elapsed handler, and WaitFor clears it before starting the timer. Status-to-text
' helpers map the enum codes to display strings. The ReadSDO family sends every typed CAN read
' through one overridable ReadSDO that uses the QdCan instance.
Imports System.Threading
Imports VB = Microsoft.VisualBasic


Public MustInherit Class QDInstrumentBase

  ''' <summary>
  ''' Cleared at the start of each WaitFor and set by OnTimeoutTimerElapsed. The polling loop stops
  ''' on its first check after this becomes True.
  ''' </summary>
  Protected TimeoutReached As Boolean
  ''' <summary>
  ''' One timer per instance, bound to OnTimeoutTimerElapsed through Handles. WaitFor configures it
  ''' and stops it once polling ends.
  ''' </summary>
  Protected WithEvents TimeoutTimer As New System.Timers.Timer

#Region "Enumerations"
  ' Purpose: These enumerations are used for the various commands 
#Region "Enumerations used for normal temperature control, field control and chamber control"
  ' Enumerations used for normal temperature control, field control and chamber control
  Public Enum TemperatureApproach
    FastSettle = 0
    NoOvershoot = 1
  End Enum
  ''' <summary>
  ''' The status enums keep reserved numbers as UnusedN, so each named code stays at a fixed value
  ''' from 0 to 15, with failure at 15. WaitConditionReached compares a raw Integer status against
  ''' these values, so renumbering would change which states count as settled.
  ''' </summary>
  Public Enum TemperatureStatus
    TemperatureUnknown = 0
    Stable = 1
    Tracking = 2
    Unused3 = 3 ' Status reservation
    Unused4 = 4 ' Status reservation
    Near = 5
    Chasing = 6
    Filling = 7
    Unused8 = 8 ' Status reservation
    Unused9 = 9 ' Status reservation
    Standby = 10
    Unused11 = 11 ' Status reservation
    Unused12 = 12 ' Status reservation
    Disabled = 13
    ImpedanceNotFunction = 14
    TempFailure = 15
  End Enum
  ' End of normal temperature control section.
  ' 
  Public Enum FieldApproach
    Linear = 0
    NoOvershoot = 1
    Oscillate = 2
  End Enum
  Public Enum FieldMode
    Persistent = 0
    Driven = 1
  End Enum
  Public Enum FieldStatus
    MagnetUnknown = 0
    StablePersistent = 1
    WarmingSwitch = 2
    CoolingSwitch = 3
    StableDriven = 4
    Iterating = 5
    Charging = 6
    Discharging = 7
    CurrentError = 8
    Unused9 = 9 ' Status reservation
    Unused10 = 10 ' Status reservation
    Unused11 = 11 ' Status reservation
    Unused12 = 12 ' Status reservation
    Unused13 = 13 ' Status reservation
    Unused14 = 14 ' Status reservation
    MagnetFailure = 15
  End Enum
  ' End of normal field control section
  ' 
  Public Enum ChamberCommand
    Seal = 0
    PurgeAndSeal = 1
    VentAndSeal = 2
    PumpContinuous = 3
    VentContinuous = 4
    HighVacuum = 5
  End Enum
  ''' <summary>
  ''' Uses the same 0 to 15 scheme, written in hex. ChamberCommand values do not line up with these
  ''' status values: PumpContinuous is command 3 but status 8.
  ''' </summary>
  Public Enum ChamberStatus
    ChamberUnknown = &H0
    PurgedAndSealed = &H1
    VentedAndSealed = &H2
    Sealed = &H3
    Purging = &H4
    Venting = &H5
    PreHiVac = &H6
    HighVac = &H7
    PumpContinuous = &H8
    VentContinuous = &H9
    Unused10 = &HA ' Status reservation
    Unused11 = &HB ' Status reservation
    Unused12 = &HC ' Status reservation
    Unused13 = &HD ' Status reservation
    Unused14 = &HE ' Status reservation
    ChamberFailure = &HF
  End Enum
  ' end of normal chamber control section
  '
  ' Enumerations used for positioning (horizontal rotator at least initially)
  Public Enum PositionMode
    MoveToPosition = 0
    MoveToLimitAndDefinePosition = 1
    DefinePosition = 2
  End Enum
  Public Enum PositionStatus
    PositionUnknown = &H0
    AtTarget = &H1
    Unused2 = &H2 ' Status reservation
    Unused3 = &H3 ' Status reservation
    Unused4 = &H4 ' Status reservation
    Moving = &H5
    Unused6 = &H6 ' Status reservation
    Unused7 = &H7 ' Status reservation
    AtLimitSwitch = &H8
    AtIndexSwitch = &H9
    Unused10 = &HA ' Status reservation
    Unused11 = &HB ' Status reservation
    Unused12 = &HC ' Status reservation
    Unused13 = &HD ' Status reservation
    Unused14 = &HE ' Status reservation
    PositionFailure = &HF
  End Enum
  ' end of positioning section
#End Region

  Public Enum QDInstrumentType
    PPMS = 0
    VersaLab = 1
    DynaCool = 2
    SVSM = 3
  End Enum

#End Region

#Region "Temperature Methods"
  ''' <summary>
  ''' Derived classes implement each set/get pair. The Get methods are what WaitConditionReached
  ''' polls, so they must report a current status code through the ByRef Status parameter.
  ''' </summary>
  Public MustOverride Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As TemperatureApproach) As Integer
  Public MustOverride Function GetTemperature(ByRef Temperature As Double, ByRef Status As TemperatureStatus) As Integer
#End Region
#Region "Override Magnetic Field Methods"
  Public MustOverride Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
  Public MustOverride Function GetField(ByRef Field As Double, ByRef Status As FieldStatus) As Integer
#End Region
#Region "Override Chamber Control Methods"
  Public MustOverride Function SetChamber(ByVal Code As ChamberCommand) As Integer
  Public MustOverride Function GetChamber(ByRef Status As ChamberStatus) As Integer
#End Region
#Region "Horizontal Rotator"
  ''' <summary>
  ''' WaitConditionReached asks GetPosition for the axis named "Horizontal Rotator", so an
  ''' implementation must accept that exact name for position waits to work.
  ''' </summary>
  Public MustOverride Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As PositionMode) As Integer
  Public MustOverride Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As PositionStatus) As Integer
#End Region
#Region "PPMS Sensor Data Acquisition"
  ''' <summary>
  ''' Base behavior for instruments that do not override this: Result becomes NaN and the return is
  ''' 1, so callers get no number.
  ''' </summary>
  Public Overridable Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As Double, ByVal Fast As Boolean) As Integer
    Result = Double.NaN
    Return 1
  End Function

#End Region
#Region "Send command to PPMS - For firmware updates, must be overridden in derived classes to support firmware updates"
  ''' <summary>
  ''' Both ByRef replies are overwritten with empty strings before returning 1, so a caller's
  ''' variables never keep text from an earlier call.
  ''' </summary>
  Public Overridable Function SendPPMSCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, ByVal Device As Integer, ByVal timeout As Double) As Integer
    PpmsReply = ""
    ErrorReply = ""
    Return 1
  End Function
#End Region

#Region "Addenda used to redefine the polling of the instrument and timeouts,manage a wait until complete method and pass the timeout to the remote call"
  ' Wait for one or more parameters to be reached, with optional timeout
  Overridable Function WaitFor(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, _
                       ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean, _
                               ByVal Delay As Double, ByVal Timeout As Double) As Integer
    ' Cleared before the timer starts, so a flag left from an earlier timed-out wait cannot end
    ' this one at once.
    TimeoutReached = False
    ' A Timeout of 0 starts no timer, so the loop below runs until the condition is met, with no
    ' upper bound.
    If (Timeout <> 0) Then
      TimeoutTimer.AutoReset = False
      ' Timeout is in seconds and Interval takes milliseconds, so 90 s becomes 90000 ms. AutoReset
      ' False makes the timer fire only once. A negative Timeout gives a non-positive Interval,
      ' which the timer rejects with an exception.
      TimeoutTimer.Interval = Timeout * 1000
      TimeoutTimer.Start()
    End If
    ' Initial wait
    Thread.Sleep(2000)
    ' The fixed 2 s pause always comes before the first check, and status is then re-polled every
    ' 100 ms. With Timeout 1 s, the timer fires during that pause, and the loop exits after one
    ' check unless the condition already holds.
    While ((Not WaitConditionReached(WaitForTemperature, WaitForField, WaitForPosition, WaitForChamber)))
      If TimeoutReached Then
        ' If we reached a timeout, exit
        Exit While
      End If
      Thread.Sleep(100)
    End While
    ' Stopping is harmless when no timer was started. It keeps a pending Elapsed from setting
    ' TimeoutReached after the wait is over.
    TimeoutTimer.Stop()
    ' Do the delay
    Thread.Sleep(CInt(Delay * 1000))


    ' The Delay, in seconds (1.5 gives 1500 ms), runs after both outcomes. The method returns 0
    ' whether the condition was met or the timeout fired; TimeoutReached still shows which one
    ' happened.
    Return 0
  End Function
  ''' <summary>
  ''' Returns True only when every requested quantity is settled. With all four flags False, it
  ''' returns True at once.
  ''' </summary>
  Overridable Function WaitConditionReached(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, _
                                            ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean
    ' WaitConditionReached returns the current state of what we are waiting for
    ' i.e. returns True if we can exit the wait
    ' Separated out to allow derived class to override if need be.
    Dim Temperature As Double

    Dim Field As Double

    Dim Position As Double

    ' One Integer receives each status in turn. VB converts it to and from each method's enum
    ' ByRef parameter, and each check reads it right after its own Get call.
    Dim Status As Integer

    Dim KeepWaiting As Boolean = False

    If WaitForTemperature Then
      ' The temperature value is not used. Only Stable ends the wait, so Near, Tracking or Chasing
      ' keep it going.
      GetTemperature(Temperature, Status)
      If Status <> TemperatureStatus.Stable Then KeepWaiting = True
    End If

    If WaitForField Then
      ' Either stable field state ends the wait, persistent or driven. Charging, Iterating and
      ' switch warming or cooling keep it going.
      GetField(Field, Status)
      If Status <> FieldStatus.StablePersistent And Status <> FieldStatus.StableDriven _
        Then KeepWaiting = True
    End If

    If WaitForPosition Then
      GetPosition("Horizontal Rotator", Position, Status)
      If Status <> PositionStatus.AtTarget Then KeepWaiting = True
    End If

    If WaitForChamber Then
      GetChamber(Status)
      ' Settled chamber states are PurgedAndSealed, VentedAndSealed, Sealed, HighVac and the two
      ' continuous modes. Unknown, Purging, Venting, PreHiVac, failure and reserved codes keep the
      ' wait going.
      If Status <> ChamberStatus.PurgedAndSealed _
           And Status <> ChamberStatus.VentedAndSealed _
           And Status <> ChamberStatus.Sealed _
           And Status <> ChamberStatus.HighVac _
           And Status <> ChamberStatus.PumpContinuous _
           And Status <> ChamberStatus.VentContinuous _
      Then
        KeepWaiting = True
      End If
    End If

    Return Not KeepWaiting
  End Function
  ' end of TimeoutReached variable and associated code 
#End Region

  Protected Sub OnTimeoutTimerElapsed(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs) _
    Handles TimeoutTimer.Elapsed
    ' Runs on a timer thread, not on the waiting thread. WaitFor notices the change on its next
    ' 100 ms check.
    TimeoutReached = True
  End Sub

#Region " Methods for string output formatting "

  ''' <summary>
  ''' Codes without a case, including the reserved UnusedN values, fall through to "Other".
  ''' </summary>
  Overridable Function TemperatureStatusString(ByVal status As TemperatureStatus) As String
    Select Case status
      Case TemperatureStatus.TemperatureUnknown
        Return "Unknown"
      Case TemperatureStatus.Stable
        Return "Stable"
      Case TemperatureStatus.Tracking
        Return "Tracking"
      Case TemperatureStatus.Near
        Return "Near"
      Case TemperatureStatus.Chasing
        Return "Chasing"
      Case TemperatureStatus.Filling
        Return ("Filling Pot")
      Case TemperatureStatus.Standby
        Return "Standby"
      Case TemperatureStatus.Disabled
        Return "Disabled"
      Case TemperatureStatus.ImpedanceNotFunction
        Return "Impedance Failure"
      Case TemperatureStatus.TempFailure
        Return "Failure"
      Case Else
        Return "Other"
    End Select

  End Function

  ''' <summary>
  ''' StableDriven is shown as "Holding", not by its enum name.
  ''' </summary>
  Overridable Function FieldStatusString(ByVal status As FieldStatus) As String
    Select Case status
      Case FieldStatus.MagnetUnknown
        Return "Unknown"
      Case FieldStatus.StablePersistent
        Return "Stable/Persistent"
      Case FieldStatus.WarmingSwitch
        Return "Switch Warming"
      Case FieldStatus.CoolingSwitch
        Return "Switch Cooling"
      Case FieldStatus.StableDriven
        Return "Holding"
      Case FieldStatus.Iterating
        Return "Iterating"
      Case FieldStatus.Charging
        Return "Charging"
      Case FieldStatus.Discharging
        Return "Discharging"
      Case FieldStatus.CurrentError
        Return "Current Error"
      Case FieldStatus.MagnetFailure
        Return "Failure"
      Case Else
        Return "Other"
    End Select

  End Function
  ''' <summary>
  ''' VentContinuous is shown as "Flooding" and PumpContinuous as "Pumping". Reserved codes give
  ''' "Other".
  ''' </summary>
  Overridable Function ChamberStatusString(ByVal status As ChamberStatus) As String
    Select Case status
      Case ChamberStatus.ChamberUnknown
        Return "Unknown"
      Case ChamberStatus.PurgedAndSealed
        Return "Purged"
      Case ChamberStatus.VentedAndSealed
        Return "Vented"
      Case ChamberStatus.Sealed
        Return "Sealed"
      Case ChamberStatus.Purging
        Return "Purging"
      Case ChamberStatus.Venting
        Return "Venting"
      Case ChamberStatus.PreHiVac
        Return "Pre-High Vacuum"
      Case ChamberStatus.HighVac
        Return "High Vacuum"
      Case ChamberStatus.PumpContinuous
        Return "Pumping"
      Case ChamberStatus.VentContinuous
        Return "Flooding"
      Case ChamberStatus.ChamberFailure
        Return "Failure"
      Case Else
        Return "Other"
    End Select

  End Function

#End Region

#Region "CAN methods"

  ''' <summary>
  ''' Every typed wrapper below calls this Overridable method, so a derived override changes all of
  ''' them at once.
  ''' </summary>
  Overridable Function ReadSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal valType As TCanType) As Object
    Dim can As QdCan = QdCan.Instance(False)              'do not reset immediatelly if already initialized
    can.numberOfAttempts = 3                           'try 3 times reading
    Return can.ReadSDO(nodeID, sdIndex, sdSubIndex, valType, 0)   'Ok, here we go
  End Function


  ''' <summary>
  ''' Each wrapper converts the returned Object to its declared type through VB's implicit
  ''' conversion. A value out of range for that type, such as 300 for ReadSDO_U8, raises
  ''' OverflowException.
  ''' </summary>
  Function ReadSDO_S8(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As SByte
    Return ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.S8)
  End Function

  Function ReadSDO_U8(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As Byte
    Return ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.U8)
  End Function

  Function ReadSDO_S16(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As Int16
    Return ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.S16)
  End Function

  Function ReadSDO_U16(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As UInt16
    Return ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.U16)
  End Function

  Function ReadSDO_S32(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As Int32
    Return ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.S32)
  End Function

  Function ReadSDO_U32(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As UInt32
    Return ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.U32)
  End Function

  Function ReadSDO_S64(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As Int64
    Return ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.S64)
  End Function

  Function ReadSDO_U64(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As UInt64
    Return ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.U64)
  End Function

  Function ReadSDO_F32(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As Single
    Return ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.F32)
  End Function

  Function ReadSDO_F64(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As Double
    Return ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.F64)
  End Function

  Function ReadSDO_String(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As String
    Return ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.STR)
  End Function

  ''' <summary>
  ''' Unlike the other wrappers, the binary read returns the raw Object with no conversion.
  ''' </summary>
  Function ReadSDO_BIN(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As Object
    Return ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.Bin)
  End Function

#End Region

End Class
