Namespace LocalQDInstrumentClasses

  ''' <summary>
  ''' Raised when the MultiVu object can't be created, for example when MultiVu is not running.
  ''' </summary>
  Public Class OLEException
    Inherits System.ApplicationException
    ''' <summary>
    ''' The inner exception keeps the COM error raised by CreateObject.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal innerEx As Exception)
      MyBase.New(message, innerEx)
    End Sub
  End Class

  ''' <summary>
  ''' The MultiVu client. Every call goes to the MultiVu object made by CreateObject, which stays
  ''' alive until Release.
  ''' </summary>
  Public Class LocalQDInstrument
    Inherits QDInstrumentBase

    ''' <summary>
    ''' CreateObject looks up the COM class registered under this ProgId.
    ''' </summary>
    Public Const MULTIVU_PROGID As String = "QDInstrument.MultiVu"

    Public Enum LogFileAction
      AppendToFile = 0
      CreateNewFileVersion = 1
    End Enum

    ''' <summary>
    ''' Late-bound object: every MultiVu call below is resolved by name at run time, and its return
    ''' value is converted implicitly. After Release it is Nothing, so any further call throws
    ''' NullReferenceException.
    ''' </summary>
    Protected MultiVu As Object
    ''' <summary>
    ''' Set only here; QDInstSingleton compares it to decide whether the existing connection can be
    ''' reused.
    ''' </summary>
    Public ReadOnly InstrumentType As QDInstrumentType

    Public Sub New(ByVal type As QDInstrumentType)
      InstrumentType = type
      Try
        MultiVu = CreateObject(MULTIVU_PROGID)
      Catch ex As Exception
        ' Any failure, whatever its type, reaches the caller as OLEException with the instrument
        ' type in the message.
        Throw New OLEException("Unable to connect to " & type.ToString & " MultiVu.", ex)
      End Try
    End Sub

    Public Sub Release()
      ' Only drops this object's reference. QDInstSingleton still holds this instance, so
      ' Instance() goes on returning it, now without a MultiVu object.
      MultiVu = Nothing
    End Sub

    Public Overrides Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As TemperatureApproach) As Integer
      ' Enums go to MultiVu as their Integer codes, and MultiVu's return code is passed back
      ' unchanged.
      Return MultiVu.SetTemperature(Temperature, Rate, CInt(Approach))
    End Function

    Public Overrides Function GetTemperature(ByRef Temperature As Double, ByRef Status As TemperatureStatus) As Integer
      Dim code As Integer
      ' Assigning to the function name sets the return code and lets the method go on to convert
      ' the status. CType does not check the code, so a value the enum doesn't name is kept as it
      ' is.
      GetTemperature = MultiVu.GetTemperature(Temperature, code)
      Status = CType(code, TemperatureStatus)
    End Function

    Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
      Return MultiVu.SetField(Field, Rate, CInt(Approach), CInt(Mode))
    End Function

    Public Overrides Function GetField(ByRef Field As Double, ByRef Status As FieldStatus) As Integer
      Dim code As Integer
      GetField = MultiVu.GetField(Field, code)
      Status = CType(code, FieldStatus)
    End Function

    Public Overrides Function SetChamber(ByVal Code As ChamberCommand) As Integer
      Return MultiVu.SetChamber(CInt(Code))
    End Function

    Public Overrides Function GetChamber(ByRef Status As ChamberStatus) As Integer
      Dim code As Integer
      GetChamber = MultiVu.GetChamber(code)
      Status = CType(code, ChamberStatus)
    End Function

    Public Overrides Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As PositionMode) As Integer
      Return MultiVu.SetPosition(Axis, Position, Speed, CInt(Mode))
    End Function

    Public Overrides Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As PositionStatus) As Integer
      Dim code As Integer
      GetPosition = MultiVu.GetPosition(Axis, Position, code)
      Status = CType(code, PositionStatus)
    End Function

    ''' <summary>
    ''' Seconds, on MultiVu's clock.
    ''' </summary>
    Public Function GetTimeStamp() As Double
      Return MultiVu.GetTimeStamp()
    End Function

    Public Function GetTempLimits(ByRef MinTemperature As Double, ByRef MaxTemperature As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
      Return MultiVu.GetTempLimits(MinTemperature, MaxTemperature, MinRate, MaxRate)
    End Function

    Public Function GetMagnetLimits(ByRef MaxField As Double, ByRef MaxRate As Double, ByRef MinRate As Double) As Integer
      Return MultiVu.GetMagnetLimits(MaxField, MaxRate, MinRate)
    End Function

    Public Function GetDiagTemp(ByVal ThermNumber As Integer, ByRef Temperature As Double) As Integer
      Return MultiVu.GetDiagTemp(ThermNumber, Temperature)
    End Function

    Public Function StartLogging(ByVal Rate_sec As Double, ByVal Action As LogFileAction, ByVal FileName As String, ByVal Title As String, ByVal Comment As String, ByVal MapFile As String) As Integer
      ' Action reaches MultiVu as 0 to append to the file or 1 to start a new file version.
      Return MultiVu.StartLogging(Rate_sec, CInt(Action), FileName, Title, Comment, MapFile)
    End Function

    Public Function StopLogging() As Integer
      Return MultiVu.StopLogging()
    End Function

    ''' <summary>
    ''' Temperature control from a user thermometer, read from the PDO with the given COB-ID.
    ''' </summary>
    Public Function StartUserTemp(ByVal ThermometerCOBID As UInt32, ByVal PIDBank As UInt32) As Integer
      Return MultiVu.StartUserTemp(ThermometerCOBID, PIDBank)
    End Function

    Public Function StopUserTemp() As Integer
      Return MultiVu.StopUserTemp()
    End Function

    Public Function DisplayGraph(ByVal Graph As Integer, ByVal FileName As String) As Integer
      Return MultiVu.DisplayGraph(Graph, FileName)
    End Function

  End Class

  Public Class DynaCool
    Inherits LocalQDInstrument

    Public Sub New()
      ' Differs from the base class only in passing DynaCool as its type.
      MyBase.New(QDInstrumentType.DynaCool)
    End Sub
  End Class

  ''' <summary>
  ''' Holds the one connection that the calibration uses. Instance is Nothing until InstanceOfType
  ''' has connected.
  ''' </summary>
  Public Class QDInstSingleton
    Private Shared inst As LocalQDInstrument = Nothing

    Public Shared Function Instance() As LocalQDInstrument
      ' Callers such as Thermometer.PerformSetup use this, so InstanceOfType must have connected
      ' first.
      Return inst
    End Function

    Public Shared Function InstanceOfType(ByVal type As QDInstrumentBase.QDInstrumentType) As LocalQDInstrument
      ' Connects when there is no connection yet or when another type is asked for. The same type
      ' returns the existing object without calling CreateObject again. The old instance is
      ' replaced without calling Release.
      If inst Is Nothing OrElse inst.InstrumentType <> type Then
        If type = QDInstrumentBase.QDInstrumentType.DynaCool Then
          inst = New DynaCool
        Else
          ' If the constructor throws OLEException, the assignment does not happen and inst keeps
          ' its previous value.
          inst = New LocalQDInstrument(type)
        End If
      End If
      Return inst
    End Function
  End Class

End Namespace
