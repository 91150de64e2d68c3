''' <summary>
''' Help > ThermCal Help: how the wizard is used.
''' </summary>
Public Class frmHelp

    Private Sub frmHelp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Built once on Load. The output folder comes from CalibrationData.OUTPUT_PATH_BASE, so
        ' the help shows whatever that constant holds.
        tbHelp.Text = "ThermCal guides you through the calibration of thermometers, one screen at a time." & vbNewLine & vbNewLine _
            & "Starting: press 'Browse...' and choose a ThermCal xml initialization file, or start ThermCal with -IniFile:<file>.xml. " _
            & "The file sets the thermometers, the procedures to run (temperature calibration, temperature verification, " _
            & "magneto-resistance calibration and verification) and their set points." & vbNewLine & vbNewLine _
            & "Next goes on to the following step, Back returns to the previous one where that is allowed, and Abort " _
            & "stops the calibration after a confirmation." & vbNewLine & vbNewLine _
            & "Output: each calibration writes a folder in " & CalibrationData.OUTPUT_PATH_BASE & " with the data file, the log, the tables and " _
            & "an xml state file for every set point." & vbNewLine & vbNewLine _
            & "Resuming: to continue an aborted calibration, press 'Browse...' and choose one of its xml state files."
        ' Clears any selection and puts the caret at the start, so the help text doesn't open
        ' highlighted and shows from its first line.
        tbHelp.Select(0, 0)
    End Sub

End Class
