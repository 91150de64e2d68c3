Public Class MainFlowControlfrm

    ''' <summary>
    ''' Disengages the mass flow controller's own regulation and sets its flow directly.
    ''' </summary>
    Private Sub SetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetButton.Click
        Try
            Dim setpoint As Double = CDbl(txtMFCTarget.Text)

            ' Negative entries are sent as 0 rather than rejected.
            setpoint = Math.Max(setpoint, 0.0)

            ' The MFC is disengaged before the direct setpoint is written.
            Mainfrm.CanList.NamedItem("CRYO_MFC_ENGAGE").CanValue = 0
            Mainfrm.CanList.NamedItem("CRYO_MFC_DIRECT_SET").CanValue = setpoint
        Catch ex As InvalidCastException
            MsgBox("Please enter a valid number.")
        Catch ex As CANException
            MsgBox("CAN Error: " & ex.Message, MsgBoxStyle.OkOnly, "CryoMon Error")
        End Try
    End Sub
End Class
