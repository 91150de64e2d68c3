''' <summary>
''' Plain record of public mutable fields, with no logic or validation of its own.
''' </summary>
Friend Class DataColumn
    Public index As Integer
    Public Label As String
    Public Value As Object
    Public ScaleType As Integer
    Public StartupAxis As Integer
    ''' <summary>
    ''' The only initialized field; the others start at 0, Nothing or False.
    ''' </summary>
    Public FieldGroup As String = ""
    Public Persistent As Boolean
    Public IsFresh As Boolean
End Class
