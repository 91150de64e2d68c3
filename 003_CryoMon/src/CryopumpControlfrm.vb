''' <summary>
''' Writes the cryopump heater voltage typed by the user to the CAN list entry
''' CRYOPUMP_HEATER_VOLTS, with negatives raised to 0 (so -2.5 sends 0.0). Unparsable text or a CAN
''' error shows a message box instead.
''' </summary>
Public Class CryopumpControlfrm

    ''' <summary>
    ''' Sets the cryopump heater voltage.
    ''' </summary>
    Private Sub SetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetButton.Click
        Try
            Dim setpoint As Double = CDbl(txtCryopumpVoltage.Text)

            setpoint = Math.Max(setpoint, 0.0)

            Mainfrm.CanList.NamedItem("CRYOPUMP_HEATER_VOLTS").CanValue = setpoint
        Catch ex As InvalidCastException
            MsgBox("Please enter a valid number.")
        Catch ex As CANException
            MsgBox("CAN Error: " & ex.Message, MsgBoxStyle.OkOnly, "CryoMon Error")
        End Try
    End Sub
End Class
