''' <summary>
''' This is a report row whose column widths are widened on load.
''' </summary>
Public Class CompressorTestReporter
    Inherits TestReporter

    Private Sub CompressorTestReporter_Load(sender As Object, e As EventArgs) Handles Me.Load

        '+25 because this has two expected values.
        SetWidthsAndMove(25)

    End Sub
End Class
