' Stand-in for the MultiVu control program, which on Windows is reached by COM through
' CreateObject. Here CreateObject finds this class by its ProgId. Every instance shares one
' plain instrument: a set temperature or field is reached at once and reported stable, a
' chamber command gives its settled status, and logging and graph calls are accepted.
' With MULTIVU_DOWN=1 in the environment the object can't be created, as when MultiVu is not
' running.
Imports System.Runtime.InteropServices

<ProgId("QDInstrument.MultiVu")> _
Public Class MultiVuApplication

    'State shared by every instance, as one MultiVu program serves every client
    Public Shared Temperature As Double = 300.0
    Public Shared TemperatureStatus As Integer = 1 'Stable
    Public Shared Field As Double = 0.0
    Public Shared FieldStatus As Integer = 4 'StableDriven
    Public Shared ChamberStatus As Integer = 3 'Sealed
    Public Shared Position As Double = 0.0
    ''' <summary>
    ''' A test may clear this to keep the set points from being reached: the temperature then
    ''' stays Chasing and the field Charging.
    ''' </summary>
    Public Shared Settles As Boolean = True
    Public Shared MinTemperature As Double = 1.8
    Public Shared MaxTemperature As Double = 400.0
    Public Shared MaxField As Double = 90000.0
    Public Shared UserTempRunning As Boolean = False
    Public Shared LogFile As String = ""

    Public Sub New()
        If Environment.GetEnvironmentVariable("MULTIVU_DOWN") = "1" Then
            Throw New COMException("MultiVu is not running.")
        End If
    End Sub

    Public Function SetTemperature(ByVal T As Double, ByVal Rate As Double, ByVal Approach As Integer) As Integer
        If Settles Then
            Temperature = T
            TemperatureStatus = 1 'Stable
        Else
            TemperatureStatus = 6 'Chasing
        End If
        Return 0
    End Function

    Public Function GetTemperature(ByRef T As Double, ByRef Status As Integer) As Integer
        T = Temperature
        Status = TemperatureStatus
        Return 0
    End Function

    Public Function SetField(ByVal H As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer
        If Settles Then
            Field = H
            'Persistent mode (0) ends StablePersistent, driven mode StableDriven
            FieldStatus = If(Mode = 0, 1, 4)
        Else
            FieldStatus = 6 'Charging
        End If
        Return 0
    End Function

    Public Function GetField(ByRef H As Double, ByRef Status As Integer) As Integer
        H = Field
        Status = FieldStatus
        Return 0
    End Function

    Public Function SetChamber(ByVal Code As Integer) As Integer
        'Seal, PurgeAndSeal, VentAndSeal, PumpContinuous, VentContinuous, HighVacuum
        Dim settled() As Integer = {3, 1, 2, 8, 9, 7}
        ChamberStatus = settled(Code)
        Return 0
    End Function

    Public Function GetChamber(ByRef Status As Integer) As Integer
        Status = ChamberStatus
        Return 0
    End Function

    Public Function SetPosition(ByVal Axis As String, ByVal NewPosition As Double, ByVal Speed As Double, ByVal Mode As Integer) As Integer
        Position = NewPosition
        Return 0
    End Function

    Public Function GetPosition(ByVal Axis As String, ByRef CurrentPosition As Double, ByRef Status As Integer) As Integer
        CurrentPosition = Position
        Status = 1 'AtTarget
        Return 0
    End Function

    Public Function GetTempLimits(ByRef MinT As Double, ByRef MaxT As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
        MinT = MinTemperature
        MaxT = MaxTemperature
        MinRate = 0.01
        MaxRate = 50.0
        Return 0
    End Function

    Public Function GetMagnetLimits(ByRef MaxH As Double, ByRef MaxRate As Double, ByRef MinRate As Double) As Integer
        MaxH = MaxField
        MaxRate = 200.0
        MinRate = 1.0
        Return 0
    End Function

    ''' <summary>
    ''' Every diagnostic thermometer reads the system temperature.
    ''' </summary>
    Public Function GetDiagTemp(ByVal ThermNumber As Integer, ByRef T As Double) As Integer
        T = Temperature
        Return 0
    End Function

    ''' <summary>
    ''' Seconds since 1 January 1970, UTC.
    ''' </summary>
    Public Function GetTimeStamp() As Double
        Return (DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds
    End Function

    Public Function StartLogging(ByVal Rate As Double, ByVal Action As Integer, ByVal FileName As String, ByVal Title As String, ByVal Comment As String, ByVal MapFile As String) As Integer
        LogFile = FileName
        Return 0
    End Function

    Public Function StopLogging() As Integer
        LogFile = ""
        Return 0
    End Function

    Public Function StartUserTemp(ByVal ThermometerCOBID As UInteger, ByVal PIDBank As UInteger) As Integer
        UserTempRunning = True
        Return 0
    End Function

    Public Function StopUserTemp() As Integer
        UserTempRunning = False
        Return 0
    End Function

    Public Function DisplayGraph(ByVal Graph As Integer, ByVal FileName As String) As Integer
        Return 0
    End Function

End Class

'The MultiVu type library's enums for data files
<Flags()> _
Public Enum TStartupAxisType
    mvStartupAxisNone = 0
    mvStartupAxisX = 1
    mvStartupAxisY1 = 2
    mvStartupAxisY2 = 4
    mvStartupAxisY3 = 8
    mvStartupAxisY4 = 16
End Enum

Public Enum TScaleType
    mvLinearScale = 0
    mvLogScale = 1
End Enum

Public Enum TTimeUnits
    mvSeconds = 0
    mvMinutes = 1
End Enum

Public Enum TTimeMode
    mvRelative = 0
    mvAbsolute = 1
End Enum
