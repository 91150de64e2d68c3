' Holds the settings, setpoint lists and collected thermometer points for a calibration run, and
' writes each measurement as a row of a MultiVu data file. CreateStateDirectory must run first,
' because it fixes CalibrationStartTime and OutputPath, and MakeAndDisplayDataFile and
' MakeAndDisplayLogFile build their file names from them. MakeAndDisplayDataFile creates DataFile,
' which AddComment and the four Add...Data methods write to, so it must be called before any of
' them. The nested procedure classes build their temperature and field lists, sort them, trim them
' to the instrument's limits, and then step the current setpoint through them. MRCalClass runs a
' full field sweep at each temperature.
Imports QDInstrumentBase
Imports LocalQDInstrumentClasses

''' <summary>
''' Contains the calibration data and stores it in output files.
''' </summary>
''' <remarks>
''' This class contains all of the values stored in the .ini files.
''' </remarks>
Public Class CalibrationData
#Region "Class members and properties"
 Public CalibrationName As String = "Cal-000"   'unit serial number
 Public CalibrationStartTime As String = ""   'date of start of calibration
 Public StartFile As String   'Original data output file
 Public OutputPath As String = ""   'path for output file
 Public SetPointTimeout_sec As Integer = 10800 '3 hours
 Public LowestTemperatureTimeout_sec As Integer = 600  '10 min
 Public TimeConstantBase_sec As Double = 30.0   'time constant=30 s at 0 K
 Public TimeConstantSlope_secPerK As Double = 0.15   '+ 0.15 s/K, at 300 K tau=75 s
 Public StabilityTimeoutAfterNumTimeConstants As Double = 20.0  ' stability timeout is this times tau.
 Public SimulateAll As Boolean = False
 Public MinTextDisplayTime_sec As Integer = 2 ' number of seconds minimum to display text.
 Public State As StateIndexes = StateIndexes.PromptForIniFile   'current process step
 Public InstrumentType As QDInstrumentBase.QDInstrumentType = QDInstrumentType.DynaCool   'instrument type (MultiVu, DynaCool, etc.)
 Public ServiceList As New List(Of String) 'List of services (e.g. QDMultiVuServer)
 Public LoggingRate_sec As Double = 3.0   'logging rate (could be different for different instrument types)
 Public MapFile As String = ""  ' filename for map file.

 'program version stored in config file, which contains all the cal data
 Public ProgramVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

 'instances to hold calibration data
 Public TCal As New TCalClass
 Public TVer As New TVerClass
 Public MRCal As New MRCalClass
 Public MRVer As New MRVerClass

 ''' <summary>
 ''' Only thermometers with Enabled set get points stored and columns filled by the Add...Data
 ''' methods.
 ''' </summary>
 Public CalTherm1 As New Thermometer
 Public CalTherm2 As New Thermometer
 Public RefTherm As New Thermometer

 Public GUISettings As New GUISettingsClass
#End Region

 ''' <summary>
 ''' All states, in order of execution.
 ''' </summary>
 Public Enum StateIndexes
  ''' <summary>
  ''' Only this value is fixed, and each later member is one greater than the one before it. Done is
  ''' therefore 37, and inserting a member renumbers every state after it.
  ''' </summary>
  PromptForIniFile = 0
  IniFileReport
  GetCFGFileNames
  GetSerialNumbers
  VerifySerialNumbers
  SetupInstructions
  SetupMultiVuConnectionAndStartOrRestart
  SetupCalibrationAndChooseStartingState
  StartReport
  RestartCalibrationAndChooseRestartState
  RestartReport
  StartTCal
  TCalSaveStateAndSetAndWait
  TCalStability
  TCalReadData
  TCalGotoNextStep
  TCalMakeTables
  StartTVer
  TVerSaveStateAndSetAndWait
  TVerStability
  TVerReadData
  TVerGotoNextStep
  TVerTestResults
  StartMRCal
  MRCalCheckThermometers
  MRCalInitialCondition
  MRCalSaveStateAndSetAndWait
  MRCalStability
  MRCalReadData
  MRCalGotoNextStep
  MRCalMakeTables
  StartMRVer
  MRVerSaveStateAndSetAndWait
  MRVerStability
  MRVerReadData
  MRVerGotoNextStep
  MRVerTestResults
  Done
 End Enum

 ' C:\QDLogs\ThermCal\ on Windows; elsewhere QDLogs/ThermCal/ in the home folder, since a path
 ' joined with "\" is one file name there.
 Friend Shared ReadOnly OUTPUT_PATH_BASE As String = If(IO.Path.DirectorySeparatorChar = "\"c, "C:\QDLogs\ThermCal\", _
  IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "QDLogs", "ThermCal") & "/")
 ''' <summary>
 ''' Stays Nothing until MakeAndDisplayDataFile assigns it, and each call of that method replaces it
 ''' with a new file object.
 ''' </summary>
 Private DataFile As MultiVuDataFile

 ' define all the data file parameters
 Private Const REFT_COL As String = "Reference T (K)"
 ''' <summary>
 ''' Each name below is used both to create a column and to set its value, so a row value lands in
 ''' the right column only while both uses share these constants.
 ''' </summary>
 Private Const FIELD_COL As String = "Field (Oe)"
 Private Const THERM1T_COL As String = "Therm1 T (K)"
 Private Const THERM2T_COL As String = "Therm2 T (K)"
 Private Const THERM1R_COL As String = "Therm 1 R (Ohms)"
 Private Const THERM2R_COL As String = "Therm 2 R (Ohms)"
 Private Const THERM1ERR_COL As String = "Therm 1 Err (%)"
 Private Const THERM2ERR_COL As String = "Therm 2 Err (%)"

 ''' <summary>
 ''' Raised when building a setpoint list fails, with the original exception kept as the inner one.
 ''' </summary>
 Friend Class CalibrationException
  Inherits ApplicationException

  Public Sub New(ByVal message As String)
   MyBase.New(message)
  End Sub

  Public Sub New(ByVal message As String, ByRef innerEx As Exception)
   MyBase.New(message, innerEx)
  End Sub
 End Class

#Region "State procedures"

 ''' <summary>
 ''' Creates output directory, typically at c:\qdlogs\thermcal
 ''' </summary>
 Friend Sub CreateStateDirectory()
  ' The stamp has minute resolution, in the form yyyyMMdd-HHmm. Through DataFileName it names the
  ' folder and also the data and log files. Two runs with the same CalibrationName started in the
  ' same minute share one folder.
  CalibrationStartTime = Now.ToString("yyyyMMdd-HHmm")
  ' OutputPath always ends with a separator so that later code can append file names directly; for
  ' example, Cal-000 gives OUTPUT_PATH_BASE + Cal-000_<stamp> + separator.
  OutputPath = OUTPUT_PATH_BASE + CalibrationName + "_" + CalibrationStartTime + IO.Path.DirectorySeparatorChar

  ' CreateDirectory also creates OUTPUT_PATH_BASE itself if it is missing.
  If (Not System.IO.Directory.Exists(OutputPath)) Then
   System.IO.Directory.CreateDirectory(OutputPath)
  End If

  ' copy the XSL style sheet to a folder in the output directory.
  Dim StyleSheetPath As String = OutputPath + "Style" + IO.Path.DirectorySeparatorChar

  If (Not System.IO.Directory.Exists(StyleSheetPath)) Then
   System.IO.Directory.CreateDirectory(StyleSheetPath)
  End If

  ' The style sheet is written from the embedded resource on every call, replacing any copy
  ' already there.
  IO.File.WriteAllText(StyleSheetPath + "ThermCal.xsl", My.Resources.ThermCalStyleSheet)
 End Sub

 ''' <summary>
 ''' Each procedure builds its lists only when its RunProcedure flag is set. Trimming then runs on
 ''' all four and skips any whose list stayed empty. Lists must be built first, because trimming
 ''' only sorts and clips what is already in them.
 ''' </summary>
 Friend Sub SetupProceduresForNewCalibration()
  TCal.SetupNewCalibration()
  TVer.SetupNewCalibration()
  MRCal.SetupNewCalibration()
  MRVer.SetupNewCalibration()

  TCal.GetLimitsAndSortAndTrimSetpointArrays()
  TVer.GetLimitsAndSortAndTrimSetpointArrays()
  MRCal.GetLimitsAndSortAndTrimSetpointArrays()
  MRVer.GetLimitsAndSortAndTrimSetpointArrays()
 End Sub

 ''' <summary>
 ''' Lists are not rebuilt here. Whatever they already hold is re-sorted and clipped to the limits
 ''' the instrument reports now.
 ''' </summary>
 Friend Sub SetupProceduresForRestartCalibration()
  TCal.GetLimitsAndSortAndTrimSetpointArrays()
  TVer.GetLimitsAndSortAndTrimSetpointArrays()
  MRCal.GetLimitsAndSortAndTrimSetpointArrays()
  MRVer.GetLimitsAndSortAndTrimSetpointArrays()
 End Sub

 Friend Sub SetInternalVariables()
  RefTherm.SetInternalVariables()
  CalTherm1.SetInternalVariables()
  CalTherm2.SetInternalVariables()
 End Sub

#Region "Data and data file processing"

 ''' <summary>
 ''' The comment is written in the file's comment column as a row of its own.
 ''' </summary>
 Friend Sub AddComment(ByVal comment As String)
  DataFile.SetValue(DataFile.GetCommentCol, comment)
  DataFile.WriteData(True)
 End Sub

 ''' <summary>
 ''' Writes one row per call. Only enabled thermometers get a resistance point stored against the
 ''' reference temperature and their resistance column filled. Reference temperature, field and time
 ''' are written every time.
 ''' </summary>
 Friend Sub AddTCalData(ByVal timeStamp As Double, ByVal RefT As Double, ByVal Cal1R As Double, ByVal Cal2R As Double, ByVal field As Double)
  If (CalTherm1.Enabled) Then
   CalTherm1.TCalData.Add(New Thermometer.TCalPt(RefT, Cal1R))
   DataFile.SetValue(THERM1R_COL, Cal1R)
  End If
  If (CalTherm2.Enabled) Then
   CalTherm2.TCalData.Add(New Thermometer.TCalPt(RefT, Cal2R))
   DataFile.SetValue(THERM2R_COL, Cal2R)
  End If

  ' add data common to all thermometers.
  DataFile.SetValue(REFT_COL, RefT)
  DataFile.SetValue(FIELD_COL, field)
  DataFile.SetValue(DataFile.GetTimeCol(), timeStamp)
  DataFile.WriteData(True)
 End Sub

 ''' <summary>
 ''' The error is (1 - measured/reference) x 100, so it is positive when the thermometer reads low;
 ''' for example, RefT 10 K and Cal1T 9.9 K give 1 %. A RefT of 0 gives an infinite or NaN
 ''' percentage, since Double division does not throw.
 ''' </summary>
 Friend Sub AddTVerData(ByVal timeStamp As Double, ByVal RefT As Double, ByVal Cal1T As Double, ByVal Cal2T As Double, ByVal field As Double)
  Dim errPct As Double
  If (CalTherm1.Enabled) Then
   errPct = (1 - Cal1T / RefT) * 100
   CalTherm1.TVerData.Add(New Thermometer.TVerPt(RefT, errPct))
   DataFile.SetValue(THERM1T_COL, Cal1T)
   DataFile.SetValue(THERM1ERR_COL, errPct)
  End If
  If (CalTherm2.Enabled) Then
   errPct = (1 - Cal2T / RefT) * 100
   CalTherm2.TVerData.Add(New Thermometer.TVerPt(RefT, errPct))
   DataFile.SetValue(THERM2T_COL, Cal2T)
   DataFile.SetValue(THERM2ERR_COL, errPct)
  End If
  DataFile.SetValue(REFT_COL, RefT)
  DataFile.SetValue(FIELD_COL, field)
  DataFile.SetValue(DataFile.GetTimeCol(), timeStamp)
  DataFile.WriteData(True)
 End Sub

 ''' <summary>
 ''' Unlike the verification methods, the stored point keeps the measured temperature and the field
 ''' rather than the error. The error is computed only for the file columns.
 ''' </summary>
 Friend Sub AddMRCalData(ByVal timeStamp As Double, ByVal RefT As Double, ByVal Cal1T As Double, ByVal Cal2T As Double, ByVal Field As Double)
  If (CalTherm1.Enabled) Then
   CalTherm1.MRCalData.Add(New Thermometer.MRCalPt(RefT, Cal1T, Field))
   DataFile.SetValue(THERM1T_COL, Cal1T)
   DataFile.SetValue(THERM1ERR_COL, (1 - Cal1T / RefT) * 100)
  End If
  If (CalTherm2.Enabled) Then
   CalTherm2.MRCalData.Add(New Thermometer.MRCalPt(RefT, Cal2T, Field))
   DataFile.SetValue(THERM2T_COL, Cal2T)
   DataFile.SetValue(THERM2ERR_COL, (1 - Cal2T / RefT) * 100)
  End If
  DataFile.SetValue(REFT_COL, RefT)
  DataFile.SetValue(FIELD_COL, Field)
  DataFile.SetValue(DataFile.GetTimeCol(), timeStamp)
  DataFile.WriteData(True)
 End Sub
 ''' <summary>
 ''' Works like AddTVerData, except that each stored point also records the field, in the order
 ''' reference temperature, field, error.
 ''' </summary>
 Friend Sub AddMRVerData(ByVal timeStamp As Double, ByVal RefT As Double, ByVal Cal1T As Double, ByVal Cal2T As Double, ByVal Field As Double)
  Dim errorPct As Double
  If (CalTherm1.Enabled) Then
   errorPct = (1 - Cal1T / RefT) * 100
   CalTherm1.MRVerData.Add(New Thermometer.MRVerPt(RefT, Field, errorPct))
   DataFile.SetValue(THERM1T_COL, Cal1T)
   DataFile.SetValue(THERM1ERR_COL, errorPct)
  End If
  If (CalTherm2.Enabled) Then
   errorPct = (1 - Cal2T / RefT) * 100
   CalTherm2.MRVerData.Add(New Thermometer.MRVerPt(RefT, Field, errorPct))
   DataFile.SetValue(THERM2T_COL, Cal2T)
   DataFile.SetValue(THERM2ERR_COL, errorPct)
  End If
  DataFile.SetValue(REFT_COL, RefT)
  DataFile.SetValue(FIELD_COL, Field)
  DataFile.SetValue(DataFile.GetTimeCol(), timeStamp)
  DataFile.WriteData(True)
 End Sub

 ''' <summary>
 ''' OutputPath and CalibrationStartTime must already have been set by CreateStateDirectory, since
 ''' the file path is built from them.
 ''' </summary>
 Friend Sub MakeAndDisplayDataFile()
  DataFile = New MultiVuDataFile()
  DataFile.AddColumn(REFT_COL, TStartupAxisType.mvStartupAxisY1, TScaleType.mvLinearScale, False, "")

  ' When the temperature calibration runs, the graph opens with resistance on Y3 and no field
  ' axis. Otherwise the field goes to Y4 and resistance is not plotted. The Therm2 columns never
  ' start on an axis.
  Dim axisChoice As TStartupAxisType
  If TCal.RunProcedure Then
   axisChoice = TStartupAxisType.mvStartupAxisNone
  Else
   axisChoice = TStartupAxisType.mvStartupAxisY4
  End If
  DataFile.AddColumn(FIELD_COL, axisChoice, TScaleType.mvLinearScale, False, "")
  DataFile.AddColumn(THERM1T_COL, TStartupAxisType.mvStartupAxisY1, TScaleType.mvLinearScale, False, "")
  DataFile.AddColumn(THERM2T_COL, TStartupAxisType.mvStartupAxisNone, TScaleType.mvLinearScale, False, "")

  If TCal.RunProcedure Then
   axisChoice = TStartupAxisType.mvStartupAxisY3
  Else
   axisChoice = TStartupAxisType.mvStartupAxisNone
  End If

  DataFile.AddColumn(THERM1R_COL, axisChoice, TScaleType.mvLinearScale, False, "")
  DataFile.AddColumn(THERM2R_COL, TStartupAxisType.mvStartupAxisNone, TScaleType.mvLinearScale, False, "")
  DataFile.AddColumn(THERM1ERR_COL, TStartupAxisType.mvStartupAxisY2, TScaleType.mvLinearScale, False, "")
  DataFile.AddColumn(THERM2ERR_COL, TStartupAxisType.mvStartupAxisNone, TScaleType.mvLinearScale, False, "")


  DataFile.CreateFileAndWriteHeader(OutputPath + DataFileName(), CalibrationName, TTimeUnits.mvMinutes, TTimeMode.mvRelative)
  With QDInstSingleton.Instance()
   .DisplayGraph(0, DataFile.FileName)
  End With
 End Sub
 ''' <summary>
 ''' Uses the same folder and name as the data file, with a log- prefix. A restart appends to the
 ''' existing log, while a new run asks for a new file version.
 ''' </summary>
 Friend Sub MakeAndDisplayLogFile(ByVal restarting As Boolean)
  With QDInstSingleton.Instance()
   Dim logFileMode As LocalQDInstrument.LogFileAction
   Dim logFileName As String = OutputPath + "log-" + DataFileName()

   If restarting Then
    logFileMode = LocalQDInstrument.LogFileAction.AppendToFile
   Else
    logFileMode = LocalQDInstrument.LogFileAction.CreateNewFileVersion
   End If

   .StartLogging(LoggingRate_sec, logFileMode, logFileName, CalibrationName, "", MapFile)
   .DisplayGraph(0, logFileName)
  End With
 End Sub

 ''' <summary>
 ''' For example, Cal-000 with stamp S gives Cal-000_S.dat. Before CreateStateDirectory sets the
 ''' stamp, the result is Cal-000_.dat.
 ''' </summary>
 Private Function DataFileName() As String
  Return CalibrationName + "_" + CalibrationStartTime + ".dat"
 End Function
#End Region

#End Region

 ''' <summary>
 ''' Thermometer dwell time.
 ''' </summary>
 ''' <param name="Temperature">in Kelvin</param>
 ''' <returns>dwell time in seconds.</returns>
 Friend Function tau_sec(ByVal Temperature As Double) As Double
  ' Rises linearly with temperature: the defaults give 30 + 0.15 x 1.6 = 30.24 s at 1.6 K and 30 +
  ' 0.15 x 300 = 75 s at 300 K.
  Return (TimeConstantBase_sec + TimeConstantSlope_secPerK * Temperature)
 End Function

#Region "Inner classes"

 ''' <summary>
 ''' Temperature procedure: holds a temperature setpoint list kept in descending order and a current
 ''' setpoint that the stepping methods move through it. The subclasses change the defaults or add a
 ''' field sweep.
 ''' </summary>
 Public Class TCalClass
  Public RunProcedure As Boolean = False
  Public ProcedureComplete As Boolean = False
  Public CurrentTemperature_K As Double
  Public PerformInitialConditioning As Boolean = False   'by default, only true for the temperature calibration.
  Public InitialConditionTemperature_K As Double = 9.0
  Public InitialConditionWaitTime_sec As Double = 1800.0   'length of time to hold the field at zero
  Public NumTemperatures As Int16 = 55   'number of temperatures in temperature array
  Public MaxTemperature_K As Double = 400.0 'starting temperature (hottest)
  Public MinTemperature_K As Double = 1.6  'ending temperature (coolest)
  Public TableMaxTemperature_K As Double = 410.0  'array header uses these temperatures
  Public TableMinTemperature_K As Double = 1.5
  Public HighTemperatureToLowTemperature As Boolean = True
  ''' <summary>
  ''' Holds the hottest value first after building or sorting. The scan direction is chosen by
  ''' reading from the front or the back, not by reordering the list.
  ''' </summary>
  Public Temperatures_K As New List(Of Double)
  Public CurrentField_Oe As Double = 0.0
  Public StabilityCriterion_pct As Double = 0.01
  Public NumAverages As Int16 = 300  'number of averages per temperature
  Public WaitBetweenReadings_sec As Double = 0.1

  ''' <summary>
  ''' These limits are filled only by GetLimitsAndSortAndTrimSetpointArrays, and only when the list
  ''' is non-empty. maxTRate is the rate passed by every SetTemperature call in this class.
  ''' </summary>
  Private minT_MultiVuLimit As Double
  Private maxT_MultiVuLimit As Double
  Private minTRate As Double
  Private maxTRate As Double

  Private dataFile As MultiVuDataFile

  Friend Overridable Sub SetupNewCalibration()
   If (RunProcedure) Then
    MakeTemperatureArray()
   End If
  End Sub

  Private Sub MakeTemperatureArray()
   Dim tempIter As Int16

   Try
    Dim dT As Double
    Dim tempOld As Double
    ' Spaces the points geometrically, so each point is the previous one times dT and the points
    ' crowd together at low temperature. The defaults of 400 K, 1.6 K and 55 points give dT =
    ' 0.004^(1/54) ≈ 0.903, producing 400, 361.1, 326.0 and so on down to 1.6. The loop adds
    ' NumTemperatures - 2 points between the fixed first and last entries.
    dT = (MinTemperature_K / MaxTemperature_K) ^ (1.0 / (NumTemperatures - 1))

    tempOld = MaxTemperature_K
    Temperatures_K.Add(tempOld)
    For tempIter = 2 To NumTemperatures - 1
     tempOld = tempOld * dT
     Temperatures_K.Add(tempOld)
    Next tempIter
    ' The last entry is set to MinTemperature_K exactly rather than to the last product, so
    ' rounding cannot leave it slightly off. A NumTemperatures below 2 still gives the two end
    ' points.
    Temperatures_K.Add(MinTemperature_K)
   Catch ex As Exception
    Throw New CalibrationException("Error generating temperature array.", ex)
   End Try
  End Sub

  ''' <summary>
  ''' Sets current temperature to hottest or coolest depending on which way the hysteresis scan is going.
  ''' </summary>
  Protected Sub SetCurrentTemperatureToFirstTemperatre()
   ' Because the list is descending, First is the hottest value and Last the coolest, so each scan
   ' direction starts at its own end.
   If HighTemperatureToLowTemperature Then
    CurrentTemperature_K = Temperatures_K.First()
   Else
    CurrentTemperature_K = Temperatures_K.Last()
   End If
  End Sub

  ''' <summary>
  ''' Temperature-only procedures run at zero field.
  ''' </summary>
  Friend Overridable Sub SetCurrentFieldAndTemperatureToInitialValues()
   CurrentField_Oe = 0.0
   SetCurrentTemperatureToFirstTemperatre()
  End Sub

  ''' <summary>
  ''' Sets CurrentField and CurrentTemperature to next values
  ''' </summary>
  ''' <returns>true if the next step is past the lowest (or highest, if direction is low->high) temperature.</returns>
  Friend Overridable Function SetCurrentFieldAndTemperatureToNextFieldAndTemperatureAndReportDoneCondition() As Boolean
   ' When the end is reached, the current temperature is left unchanged, so the caller sees True
   ' with the last setpoint still current.
   If OnLastTemperature() Then
    Return True
   Else
    SetCurrentTemperatureToNextTemperature()
    Return False
   End If
  End Function

  ''' <summary>
  ''' This relies on the descending order. Find returns the first value below the current one, which
  ''' is the next cooler, and FindLast returns the last value above it, which is the next warmer.
  ''' For 400, 361.1, 326.0 with current 361.1, these give 326.0 and 400. With no match both return
  ''' 0, which callers avoid by checking OnLastTemperature first.
  ''' </summary>
  Protected Sub SetCurrentTemperatureToNextTemperature()
   Dim T As Double
   If HighTemperatureToLowTemperature Then
    T = Temperatures_K.Find(AddressOf IsLessThanLastTemperature)
   Else
    T = Temperatures_K.FindLast(AddressOf IsGreaterThanLastTemperature)
   End If
   CurrentTemperature_K = T
  End Sub

  Friend Function OnLowestTemperature() As Boolean
   ' IndexOf matches exact values, so CurrentTemperature_K must be a value taken from the list. An
   ' empty list makes both sides -1 and returns True.
   If Temperatures_K.IndexOf(CurrentTemperature_K) = Temperatures_K.Count - 1 Then
    Return True
   Else
    Return False
   End If
  End Function

  ''' <summary>
  ''' The end depends on the direction: index Count - 1 (the coolest) for a downward scan, and index
  ''' 0 (the hottest) for an upward one.
  ''' </summary>
  Friend Function OnLastTemperature() As Boolean
   If HighTemperatureToLowTemperature Then
    If Temperatures_K.IndexOf(CurrentTemperature_K) = Temperatures_K.Count - 1 Then
     Return True
    Else
     Return False
    End If
   Else  '  going up in T
    If Temperatures_K.IndexOf(CurrentTemperature_K) = 0 Then
     Return True
    Else
     Return False
    End If
   End If
  End Function

  Private Function IsLessThanLastTemperature(ByVal T As Double) As Boolean
   If T < CurrentTemperature_K Then
    Return True
   Else
    Return False
   End If
  End Function

  Private Function IsGreaterThanLastTemperature(ByVal T As Double) As Boolean
   If T > CurrentTemperature_K Then
    Return True
   Else
    Return False
   End If
  End Function

  Friend Sub SendCurrentTemperatureAndFieldToMultiVu()
   Dim deltaT As Double
   With QDInstSingleton.Instance
    Dim currentT_K As Double
    Dim currentTempStatus As TemperatureStatus
    Dim currentHysStatus As FieldStatus
    Dim measuredField_Oe As Double

    .GetTemperature(currentT_K, currentTempStatus)

    deltaT = 0
    ' The tolerance is relative to the measured value: 0.1 % above 20 K and 0.5 % at or below it,
    ' for example 0.3 K at 300 K and 0.05 K at 10 K. The setpoint is sent only when the reading
    ' falls outside the tolerance, so a setpoint already reached is not sent again.
    If currentT_K > 20.0 Then
     deltaT = currentT_K * 0.001
    Else
     deltaT = currentT_K * 0.005
    End If

    If Math.Abs(currentT_K - CurrentTemperature_K) > deltaT Then
     .SetTemperature(CurrentTemperature_K, maxTRate, TemperatureApproach.FastSettle)
    End If

    .GetField(measuredField_Oe, currentHysStatus)

    ' The field is re-sent only when it is more than 1 Oe off, with rate 200, a linear approach
    ' and persistent mode.
    If Math.Abs(measuredField_Oe - CurrentField_Oe) > 1 Then
     .SetField(CurrentField_Oe, 200, FieldApproach.Linear, FieldMode.Persistent)
    End If
   End With
  End Sub

  ''' <summary>
  ''' This method and SetTemperatureAndField send their setpoints every time they are called, unlike
  ''' SendCurrentTemperatureAndFieldToMultiVu.
  ''' </summary>
  Friend Sub SetTemperature(ByVal T As Double)
   With QDInstSingleton.Instance
    .SetTemperature(T, maxTRate, TemperatureApproach.FastSettle)
   End With
  End Sub

  Friend Sub SetTemperatureAndField(ByVal T As Double, ByVal H As Double)
   With QDInstSingleton.Instance
    .SetTemperature(T, maxTRate, TemperatureApproach.FastSettle)
    .SetField(H, 200, FieldApproach.Linear, FieldMode.Persistent)
   End With
  End Sub

  ''' <summary>
  ''' Gets temperature limits from MultiVu.
  ''' </summary>
  Friend Overridable Sub GetLimitsAndSortAndTrimSetpointArrays()
   ' The trimming below needs the descending order, so that Last is the coolest value and First
   ' the hottest when they are compared with the limits.
   If (Me.Temperatures_K.Count > 0) Then
    SortTemperatureArray()

    With QDInstSingleton.Instance()
     .GetTempLimits(minT_MultiVuLimit, maxT_MultiVuLimit, minTRate, maxTRate)

     ' Points below the instrument minimum are replaced by the minimum itself, and
     ' MinTemperature_K is updated to match. For example, a lower limit of 1.8 K turns a final 1.6
     ' K into 1.8 K.
     If (Me.Temperatures_K.Last() < minT_MultiVuLimit) Then
      Temperatures_K.RemoveAll(AddressOf Me.IsLessThanMinTemperature)
      Temperatures_K.Add(minT_MultiVuLimit)
      MinTemperature_K = minT_MultiVuLimit
      SortTemperatureArray()
     End If

     ' The hot end is handled the same way, using the instrument maximum.
     If (Me.Temperatures_K.First() > maxT_MultiVuLimit) Then
      Temperatures_K.RemoveAll(AddressOf Me.IsGreaterThanMaxTemperature)
      Temperatures_K.Add(maxT_MultiVuLimit)
      MaxTemperature_K = maxT_MultiVuLimit
      SortTemperatureArray()
     End If
    End With
   End If
  End Sub

  Private Sub SortTemperatureArray()
   ' An ascending sort followed by Reverse gives descending order, and every navigation method
   ' relies on it whatever the scan direction.
   Temperatures_K.Sort()
   Temperatures_K.Reverse()  ' init. condition goes high-to-low only.
  End Sub

  Private Function IsLessThanMinTemperature(ByVal T As Double) As Boolean
   If T < minT_MultiVuLimit Then
    Return True
   Else
    Return False
   End If
  End Function

  Private Function IsGreaterThanMaxTemperature(ByVal T As Double) As Boolean
   If T > maxT_MultiVuLimit Then
    Return True
   Else
    Return False
   End If
  End Function

  Public Overridable Function LimitsReport() As String
   Dim Thi As Double
   Dim Tlow As Double

   ' Reports in scan order, so an upward scan names the coolest value first. With TVerClass
   ' defaults, before trimming, it reads from 1.80 to 400.00 K in 30 steps. First and Last throw
   ' on an empty list.
   If HighTemperatureToLowTemperature Then
    Thi = Temperatures_K.First()
    Tlow = Temperatures_K.Last()
   Else
    Thi = Temperatures_K.Last()
    Tlow = Temperatures_K.First()
   End If

   Return ("from " & Format(Thi, "0.00") & " to " & Format(Tlow, "0.00") & " K in " _
      & Temperatures_K.Count & " steps")
  End Function
 End Class

#Region "Temperature Verification Data Structures"
 ''' <summary>
 ''' Temperature verification: uses the same stepping as TCalClass but scans upward, with fewer
 ''' points, a looser stability criterion and a 1.8 K lowest temperature.
 ''' </summary>
 Public Class TVerClass
  Inherits TCalClass

  Public StopServicesForPostVerificationOperations As Boolean = False

  Public Sub New()
   ' change default values to suit the T verification
   Me.HighTemperatureToLowTemperature = False ' ramp up in T verification, this seems more stable, and verifies that the used K1000 resistor is not self-heating.
   Me.StabilityCriterion_pct = 0.02
   Me.NumTemperatures = 30
   Me.MinTemperature_K = 1.8
  End Sub
 End Class
#End Region

#Region "Magnetoresistance Calibration"
 ''' <summary>
 ''' Magnetoresistance procedure: adds an ascending field list and steps through every field at each
 ''' temperature before moving to the next temperature. The defaults give 11 temperatures from 16 K
 ''' down to the inherited 1.6 K.
 ''' </summary>
 Public Class MRCalClass
  Inherits TCalClass
  Public SetupFieldsByReadingMaxField As Boolean = True
  Public NumFields As Int16 = 11
  Public MaxField_Oe As Double = 90000.0
  Public TableMaxField_Oe As Double = 95000.0
  Public Fields_Oe As New List(Of Double)

  Private maxH_MultiVu_Limit As Double
  Public InitialComparisonTolerance_pct As Double = 2.0
  ''' <summary>
  ''' 0.0366... is 11/300, so a 90000 Oe magnet, whose square root is 300, gets 11 fields.
  ''' </summary>
  Protected NumberOfFields_Per_SqrtMaxFieldOe As Double = 0.03666666666666667

  Public Sub New()
   MyBase.New()
   Me.MaxTemperature_K = 16
   Me.NumTemperatures = 11
   Me.TableMaxTemperature_K = 20
  End Sub

  Friend Overrides Sub SetupNewCalibration()
   ' The base method builds the temperatures first, then the fields are built.
   MyBase.SetupNewCalibration()
   If (RunProcedure) Then
    MakeFieldArray()
   End If
  End Sub

  ''' <summary>
  ''' Makes the array of fields.
  ''' </summary>
  ''' <remarks>
  ''' This method maps the array such that Fields_Oe[i] = H[i] ^ 2
  ''' so that there are a larger number of points at lower fields.
  ''' This mapping works if sqrt(dH) goes as 1/H, although
  ''' this is empirical.
  '''
  ''' For magnetoresistance, MagReader will have the inverse mapping.
  ''' </remarks>
  Private Sub MakeFieldArray()
   Dim fieldIter As Int16
   ' When this flag is set, the maximum field and the field count come from the magnet limits,
   ' overwriting MaxField_Oe and NumFields. Assigning the product to the Int16 NumFields rounds it
   ' to a whole number.
   If (SetupFieldsByReadingMaxField) Then
    Dim rate As Double
    Dim rate2 As Double
    With QDInstSingleton.Instance()
     .GetMagnetLimits(MaxField_Oe, rate, rate2)
     NumFields = Math.Sqrt(MaxField_Oe) * NumberOfFields_Per_SqrtMaxFieldOe
    End With
   End If
   ' Points are spaced evenly in the square root of the field and then squared. For 90000 Oe and
   ' 11 fields, dH = 300/10 = 30, giving fields of 0, 900, 3600 and so on up to 72900, then
   ' finally 90000.
   Dim dH As Double = Math.Sqrt(MaxField_Oe) / (NumFields - 1)
   Dim field_linear As Double = 0

   Fields_Oe.Add(field_linear ^ 2)
   For fieldIter = 2 To NumFields - 1
    field_linear += dH
    Fields_Oe.Add(field_linear ^ 2)  ' public Fields_Oe field array is parabolically spaced.
   Next fieldIter
   ' The top point is exactly MaxField_Oe, and the table range is set 5000 Oe above it.
   Fields_Oe.Add(MaxField_Oe)
   TableMaxField_Oe = MaxField_Oe + 5000
  End Sub

  ''' <summary>
  ''' Fields_Oe is ascending, so First is the lowest field.
  ''' </summary>
  Private Sub SetCurrentFieldToFirstField()
   CurrentField_Oe = Fields_Oe.First()
  End Sub

  Private Sub SetCurrentFieldToNextField()
   ' In the ascending list, Find returns the first value above the current one, which is the next
   ' higher field.
   Dim H As Double = Fields_Oe.Find(AddressOf IsGreaterThanLastField)
   CurrentField_Oe = H
  End Sub

  Friend Function OnLastField() As Boolean
   ' IndexOf matches exact values, so CurrentField_Oe must be a value taken from the list.
   If Fields_Oe.IndexOf(CurrentField_Oe) = Fields_Oe.Count - 1 Then
    Return True
   Else
    Return False
   End If
  End Function

  Friend Overrides Sub SetCurrentFieldAndTemperatureToInitialValues()
   SetCurrentFieldToFirstField()
   SetCurrentTemperatureToFirstTemperatre()
  End Sub

  Friend Overrides Function SetCurrentFieldAndTemperatureToNextFieldAndTemperatureAndReportDoneCondition() As Boolean
   ' Fields form the inner loop: at the last field, the field resets to the first and the
   ' temperature advances. The method returns True only once both are at their last values, so 11
   ' fields and 11 temperatures give 121 setpoints.
   If OnLastField() Then
    If OnLastTemperature() Then
     Return True
    Else
     SetCurrentFieldToFirstField()
     SetCurrentTemperatureToNextTemperature()
     Return False
    End If
   Else
    SetCurrentFieldToNextField()
    Return False
   End If
  End Function

  Private Function IsGreaterThanLastField(ByVal H As Double) As Boolean
   If H > CurrentField_Oe Then
    Return True
   Else
    Return False
   End If
  End Function

  Friend Overrides Sub GetLimitsAndSortAndTrimSetpointArrays()
   MyBase.GetLimitsAndSortAndTrimSetpointArrays()

   If (Me.Fields_Oe.Count > 0) Then
    Dim rate As Double
    Dim rate2 As Double
    ' Fields are kept ascending, the opposite order to temperatures, so Last is the highest field.
    Fields_Oe.Sort()

    With QDInstSingleton.Instance()
     .GetMagnetLimits(maxH_MultiVu_Limit, rate, rate2)

     ' Fields above the magnet limit are replaced by the limit itself, and MaxField_Oe is updated
     ' to match.
     If (Me.Fields_Oe.Last() > maxH_MultiVu_Limit) Then
      Fields_Oe.RemoveAll(AddressOf Me.IsGreaterThanMaxField)
      Fields_Oe.Add(maxH_MultiVu_Limit)
      MaxField_Oe = maxH_MultiVu_Limit
      Fields_Oe.Sort()
     End If
    End With
   End If
  End Sub

  Private Function IsGreaterThanMaxField(ByVal H As Double) As Boolean
   If H > maxH_MultiVu_Limit Then
    Return True
   Else
    Return False
   End If
  End Function

  Public Overrides Function LimitsReport() As String
   ' Last is the highest field because the list is ascending. Both lists must be non-empty, since
   ' First and Last throw otherwise.
   Return (MyBase.LimitsReport() _
      & " and from 0 to " & Format(Fields_Oe.Last(), "0") _
      & " Oe in " & Fields_Oe.Count & " steps")
  End Function
 End Class

 ''' <summary>
 ''' Field verification: scans temperature upward over 7 points from 20 K to 1.8 K (about 20, 13.4,
 ''' 9.0, 6.0, 4.0, 2.7, 1.8). It uses 0.02 fields per square root of Oe, so a 90000 Oe magnet gets
 ''' 6 fields: 0, 3600, 14400, 32400, 57600 and 90000.
 ''' </summary>
 Public Class MRVerClass
  Inherits MRCalClass

  Public StopServicesForPostVerificationOperations As Boolean = False

  Public Sub New()
   ' change default values to suit the H verification
   HighTemperatureToLowTemperature = False ' ramp up in T verification, this seems more stable, and verifies that the used K1000 resistor is not self-heating.
   StabilityCriterion_pct = 0.02
   MaxTemperature_K = 20
   MinTemperature_K = 1.8
   NumTemperatures = 7

   ' arrays should be coarser with fewer temperatures
   NumberOfFields_Per_SqrtMaxFieldOe = 0.02
  End Sub
 End Class
#End Region

#End Region

 ''' <summary>
 ''' Default texts for the user interface, kept until other values are assigned.
 ''' </summary>
 Public Class GUISettingsClass
  Public InitialInstructions As String = ""
  Public SerialNumberInputInstructions As String = "Default serial number instructions"
  Public SetupInstructions As String = "Default setup instructions"
  Public WindowTitle As String = "Thermometer Calibration Utility"
  Public CFGFileInputInstructions As String = "Default CFG file instructions"
 End Class
End Class
