''' <summary>
''' Two buttons drive the first stage through named CAN list entries, and both raise negative input
''' to 0. The temperature button writes the target first, then writes 1 to the control mode and then
''' 1 to execute. The power button writes 0 to execute before it writes the heater power. A failing
''' write skips the writes after it. Unparsable text or a CAN error is reported in a message box.
''' </summary>
Public Class FirstStageControlfrm

    Private Sub TSetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSetButton.Click
        Try
            Dim setpoint As Double = CDbl(txtFirstStageTempSet.Text)

            setpoint = Math.Max(setpoint, 0.0)

            Mainfrm.CanList.NamedItem("FIRST_STAGE_TEMP_TARGET").CanValue = setpoint
            Mainfrm.CanList.NamedItem("FIRST_STAGE_CONTROL_MODE").CanValue = 1
            Mainfrm.CanList.NamedItem("FIRST_STAGE_TEMP_EXECUTE").CanValue = 1
        Catch ex As InvalidCastException
            MsgBox("Please enter a valid number.")
        Catch ex As CANException
            MsgBox("CAN Error: " & ex.Message, MsgBoxStyle.OkOnly, "CryoMon Error")
        End Try
    End Sub

    Private Sub PSetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PSetButton.Click
        Try
            Dim setpoint As Double = CDbl(txtFirstStagePwrSet.Text)

            setpoint = Math.Max(setpoint, 0.0)

            Mainfrm.CanList.NamedItem("FIRST_STAGE_TEMP_EXECUTE").CanValue = 0
            Mainfrm.CanList.NamedItem("FIRST_STAGE_HEATER_POWER").CanValue = setpoint
        Catch ex As InvalidCastException
            MsgBox("Please enter a valid number.")
        Catch ex As CANException
            MsgBox("CAN Error: " & ex.Message, MsgBoxStyle.OkOnly, "CryoMon Error")
        End Try
    End Sub
End Class
