''' <summary>
''' Lets the user run the second stage either by a temperature target or by a fixed heater power,
''' writing each setting as a CanValue on a named entry of Mainfrm.CanList. Input is parsed with
''' CDbl and raised to at least zero. A failed parse or a CANException shows a message box and skips
''' every write after the failing one. On load, the mode box is set to its first entry.
''' </summary>
Public Class SecondStageControlfrm

    Private Sub TSetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSetButton.Click
        Try
            ' Non-numeric text makes CDbl throw InvalidCastException, which is caught below before
            ' anything is sent.
            Dim setoint As Double = CDbl(txtSecondStageTempSet.Text)

            setoint = Math.Max(setoint, 0.0)

            Mainfrm.CanList.NamedItem("SECOND_STAGE_TEMP_TARGET").CanValue = setoint
            If cbMode.SelectedIndex = 0 Then
                Mainfrm.CanList.NamedItem("SECOND_STAGE_IGNORE_MAX_VALUE").CanValue = 0
                ' The upper limit sits 0.08 above the target, so a target of 4.0 sends 4.08.
                Mainfrm.CanList.NamedItem("SECOND_STAGE_MAX_VALUE").CanValue = setoint + 0.08
                Mainfrm.CanList.NamedItem("SECOND_STAGE_FLOW_POWER").CanValue = 50000.0
                Mainfrm.CanList.NamedItem("SECOND_STAGE_USE_TWO_SLOPES").CanValue = 1
                Mainfrm.CanList.NamedItem("SECOND_STAGE_TEMP_BAND").CanValue = 0.05
                Mainfrm.CanList.NamedItem("SECOND_STAGE_UPPER_BAND_LIM").CanValue = 0.6
                Mainfrm.CanList.NamedItem("SECOND_STAGE_LOWER_BAND_LIM").CanValue = 1.2
            Else
                ' In 20 W mode the max-value limit of 1.2 W mode is switched off and three values
                ' are written; the others keep their last sent values.
                Mainfrm.CanList.NamedItem("SECOND_STAGE_IGNORE_MAX_VALUE").CanValue = 1
                Mainfrm.CanList.NamedItem("SECOND_STAGE_UPPER_BAND_LIM").CanValue = 0.0
                Mainfrm.CanList.NamedItem("SECOND_STAGE_LOWER_BAND_LIM").CanValue = 20.0
                Mainfrm.CanList.NamedItem("SECOND_STAGE_TEMP_BAND").CanValue = 10.0
            End If
            ' The mode and execute flags are written only after every parameter of the chosen
            ' branch has been written without error.
            Mainfrm.CanList.NamedItem("SECOND_STAGE_CONTROL_MODE").CanValue = 1
            Mainfrm.CanList.NamedItem("SECOND_STAGE_TEMP_EXECUTE").CanValue = 1
        Catch ex As InvalidCastException
            MsgBox("Please enter a valid number.")
        Catch ex As CANException
            MsgBox("CAN Error: " & ex.Message, MsgBoxStyle.OkOnly, "CryoMon Error")
        End Try
    End Sub

    Private Sub PSetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PSetButton.Click
        Try
            Dim setpoint As Double = CDbl(txtSecondStagePwrSet.Text)

            setpoint = Math.Max(setpoint, 0.0)

            ' Temperature control is switched off before the power is sent, so if that write
            ' fails, no power value goes out.
            Mainfrm.CanList.NamedItem("SECOND_STAGE_TEMP_EXECUTE").CanValue = 0
            Mainfrm.CanList.NamedItem("SECOND_STAGE_HEATER_POWER").CanValue = setpoint
        Catch ex As InvalidCastException
            MsgBox("Please enter a valid number.")
        Catch ex As CANException
            MsgBox("CAN Error: " & ex.Message, MsgBoxStyle.OkOnly, "CryoMon Error")
        End Try
    End Sub

    Private Sub SecondStageControlfrm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' With index 0 selected, the temperature button uses its first branch until the user picks
        ' another mode.
        cbMode.SelectedIndex = 0
    End Sub
End Class
