Public Class HeartBeatFrm

    ''' <summary>
    ''' Sets the cryostat controller's heartbeat timeout in seconds. 0 means the heartbeat is
    ''' missing and -1 runs forever, as the main display reports them.
    ''' </summary>
    Private Sub SetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetButton.Click
        Try
            Dim timeout As Integer = CInt(txtHeartbeatTimeout.Text)

            Mainfrm.CanList.NamedItem("HEARTBEAT_TIMEOUT_SET").CanValue = timeout
        Catch ex As InvalidCastException
            MsgBox("Please enter a valid number.")
        Catch ex As CANException
            MsgBox("CAN Error: " & ex.Message, MsgBoxStyle.OkOnly, "CryoMon Error")
        End Try
    End Sub

    Private Sub HeartBeatFrm_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        If Me.Visible Then
            ' sync to the last value read when the form is displayed
            txtHeartbeatTimeout.Text = Mainfrm.CanReader.GetLastValue("HEARTBEAT_TIMEOUT_SET")
        End If
    End Sub
End Class
