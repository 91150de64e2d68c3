''' <summary>
''' Application exception that passes a caller-supplied message unchanged to its base class.
''' </summary>
Public Class CANException
    Inherits System.ApplicationException
    Public Sub New(ByVal messageValue As String)
        MyBase.New(messageValue)
    End Sub
End Class
