''' <summary>
''' Pushes operator entries to the cryostat controller by writing named CAN items in the main form's
''' CanList. One button loads a full set of level-control parameters and then sets an execute flag.
''' The other clears that flag and writes fixed heater powers directly. Bad numbers and CAN errors
''' are shown in message boxes and are not rethrown.
''' </summary>
Public Class LevelControlfrm

    Private Sub SetLevelBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetLevelBtn.Click
        Try
            ' Both fields are parsed before any CAN write, so a non-numeric entry in either one
            ' raises InvalidCastException and nothing is sent.
            Dim setpoint As Double = CDbl(levelPctEdit.Text)
            Dim totalFlowPower As Double = CDbl(levelTotPowerEdit.Text)
            My.Forms.Mainfrm.CanList.NamedItem("LEVEL_CONTROL_COB_ID").CanValue = 398
            My.Forms.Mainfrm.CanList.NamedItem("LEVEL_CONTROL_TYPE").CanValue = 255 'selects RPN
            My.Forms.Mainfrm.CanList.NamedItem("LEVEL_CONTROL_TARGET").CanValue = setpoint
            My.Forms.Mainfrm.CanList.NamedItem("LEVEL_CONTROL_BAND").CanValue = 30
            My.Forms.Mainfrm.CanList.NamedItem("LEVEL_CONTROL_UPPER_BAND_LIM").CanValue = 0.025
            My.Forms.Mainfrm.CanList.NamedItem("LEVEL_CONTROL_LOWER_BAND_LIM").CanValue = 0.0
            My.Forms.Mainfrm.CanList.NamedItem("LEVEL_CONTROL_MODE").CanValue = 1
            My.Forms.Mainfrm.CanList.NamedItem("LEVEL_CONTROL_DONT_USE_MAX").CanValue = 1
            My.Forms.Mainfrm.CanList.NamedItem("LEVEL_CONTROL_USE_TWO_SLOPES").CanValue = 0
            My.Forms.Mainfrm.CanList.NamedItem("LEVEL_TOTAL_FLOW_POWER").CanValue = totalFlowPower
            ' Execute is written last so every parameter above is in place when control starts; if
            ' any earlier write throws, execute is never set.
            My.Forms.Mainfrm.CanList.NamedItem("LEVEL_CONTROL_EXECUTE").CanValue = 1
        Catch ex As InvalidCastException
            MsgBox("Please enter a valid number.")
        Catch ex As CANException
            MsgBox("CAN Error: " + ex.Message, , "CryoMon Error")
        End Try
    End Sub

    Private Sub SetPowerBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetPowerBtn.Click
        Try
            Dim potPower As Double = CDbl(PotPowerEdit.Text)
            ' Negative entries are clamped, so -5 becomes 0.
            potPower = Math.Max(potPower, 0)
            My.Forms.Mainfrm.CanList.NamedItem("LEVEL_CONTROL_EXECUTE").CanValue = 0
            My.Forms.Mainfrm.CanList.NamedItem("POT_HEATER_POWER").CanValue = potPower
        Catch ex As InvalidCastException
            MsgBox("Please enter a valid pot power.")
        Catch ex As CANException
            MsgBox("CAN Error: " + ex.Message, , "CryoMon Error")
        End Try
        ' A separate Try lets the impedance power still be sent when the pot entry is invalid or
        ' its write fails.
        Try
            Dim impedancePower As Double = CDbl(ImpedancePowerEdit.Text)
            impedancePower = Math.Max(impedancePower, 0)
            ' Execute is cleared here as well because the first block may have failed before it
            ' reached that write.
            My.Forms.Mainfrm.CanList.NamedItem("LEVEL_CONTROL_EXECUTE").CanValue = 0
            My.Forms.Mainfrm.CanList.NamedItem("IMPEDANCE_HEATER_POWER").CanValue = impedancePower
        Catch ex As InvalidCastException
            MsgBox("Please enter a valid impedance power.")
        Catch ex As CANException
            MsgBox("CAN Error: " + ex.Message, , "CryoMon Error")
        End Try
    End Sub
End Class
