''' <summary>
''' The "set" links: each dialog opens filled from the device, and its Set writes the entries the
''' code names, in its order.
''' </summary>
Public Class SetLinkTests

    ''' <summary>
    ''' Clicks a link and returns the dialog it shows.
    ''' </summary>
    Private Shared Function Open(Of T As Form)(ByVal c As CryoMonRun, ByVal link As LinkLabel) As T
        ' Waits for an open form of type T and uses the type's name as the description of what is
        ' awaited.
        c.Click(link)
        Return CType(c.WaitForm(Function(x) TypeOf x Is T, GetType(T).Name), T)
    End Function

    ''' <summary>
    ''' The fields are pairs of a control and the text to type into it, so their count must be even.
    ''' The button is clicked only after every field is filled.
    ''' </summary>
    Private Shared Sub SetAndClick(ByVal c As CryoMonRun, ByVal button As Button, ByVal ParamArray fields() As Object)
        For i As Integer = 0 To fields.Length - 1 Step 2
            c.SetText(CType(fields(i), Control), CStr(fields(i + 1)))
        Next
        c.Click(button)
    End Sub

    <Fact>
    Public Sub MainFlowCryopumpAndFirstStage()
        Using c As New CryoMonRun()
            c.AllowControl()
            Dim mfc As MainFlowControlfrm = Open(Of MainFlowControlfrm)(c, c.F.MainFlowControlActivate)
            Assert.Equal("120", c.Text(mfc.txtMFCTarget))
            ' "lots" is not a number, so Set shows the message answered below. The AssertWrites
            ' that follows lists only the writes of the valid 150.
            SetAndClick(c, mfc.SetButton, mfc.txtMFCTarget, "lots")
            c.Answer("CryoMon", "Please enter a valid number.", "OK")
            SetAndClick(c, mfc.SetButton, mfc.txtMFCTarget, "150")
            ' Two writes are made, in this order: entry 4 is set to 0 before the target goes to
            ' entry 5.
            c.AssertWrites("write 5 6020 4 0", "write 5 6020 5 150")

            Dim pump As CryopumpControlfrm = Open(Of CryopumpControlfrm)(c, c.F.CryopumpControlActivate)
            ' The dialog opens with 0, matching the 0.00 V the display shows for the cryopump.
            Assert.Equal("0", c.Text(pump.txtCryopumpVoltage))
            SetAndClick(c, pump.SetButton, pump.txtCryopumpVoltage, "12.5")
            c.AssertWrites("write 5 6093 3 12.5")

            Dim first As FirstStageControlfrm = Open(Of FirstStageControlfrm)(c, c.F.FirstStageControlActivate)
            ' The temperature field opens with 40.00, not the 42.37 K reading on the display,
            ' while the power field shows the same 2.10 as the display.
            Assert.Equal("40.00", c.Text(first.txtFirstStageTempSet))
            Assert.Equal("2.10", c.Text(first.txtFirstStagePwrSet))
            SetAndClick(c, first.TSetButton, first.txtFirstStageTempSet, "45")
            ' A negative power is sent as 0.
            SetAndClick(c, first.PSetButton, first.txtFirstStagePwrSet, "-1")
            ' The writes from both Set buttons are checked together, in order. The temperature
            ' Set's 45 comes first, and the last write carries the power, with -1 sent as 0.
            c.AssertWrites("write 5 6060 1 45", "write 5 6060 5 1", "write 5 6060 6 1", "write 5 6060 6 0", "write 5 6063 4 0")
            c.ExitProgram()
        End Using
    End Sub

    <Fact>
    Public Sub LevelSetLevelAndSetPower()
        Using c As New CryoMonRun()
            c.AllowControl()
            Dim lvl As LevelControlfrm = Open(Of LevelControlfrm)(c, c.F.LevelControlActivate)
            ' The pot and impedance powers open with the values the display shows, 0.0125 and
            ' 0.0031.
            Assert.Equal({"60", "0.03", "0.0125", "0.0031"}, {c.Text(lvl.levelPctEdit), c.Text(lvl.levelTotPowerEdit), c.Text(lvl.PotPowerEdit), c.Text(lvl.ImpedancePowerEdit)})
            SetAndClick(c, lvl.SetLevelBtn, lvl.levelPctEdit, "55", lvl.levelTotPowerEdit, "0.04")
            ' Set Level writes eleven entries, checked in full order. Among them, 55 goes to entry
            ' 1 and 0.04 to entry 10 of 6070.
            c.AssertWrites("write 5 1401 1 398", "write 5 1401 2 255", "write 5 6070 1 55", "write 5 6070 2 30", "write 5 6070 3 0.025",
                           "write 5 6070 4 0", "write 5 6070 5 1", "write 5 6070 7 1", "write 5 6070 9 0", "write 5 6070 10 0.04",
                           "write 5 6070 6 1")

            ' A bad pot power is reported and the impedance power is still sent.
            SetAndClick(c, lvl.SetPowerBtn, lvl.PotPowerEdit, "warm", lvl.ImpedancePowerEdit, "0.002")
            c.Answer("CryoMon", "Please enter a valid pot power.", "OK")
            ' After the message, "6070 6 0" and the impedance power 0.002 are still written.
            c.AssertWrites("write 5 6070 6 0", "write 5 6074 4 0.002")
            c.ExitProgram()
        End Using
    End Sub

    <Fact>
    Public Sub SecondStageInBothModesAndPower()
        Using c As New CryoMonRun()
            c.AllowControl()
            Dim second As SecondStageControlfrm = Open(Of SecondStageControlfrm)(c, c.F.SecondStageControlActivate)
            Assert.Equal("4.00", c.Text(second.txtSecondStageTempSet))
            Assert.Equal("0.35", c.Text(second.txtSecondStagePwrSet))
            ' The dialog opens in the 1.2 W mode. In that mode, Set writes 1.2 to entry 4 of 6050
            ' and the 4.58 limit to entry 8.
            Assert.Equal("1.2 W", c.Text(second.cbMode))
            SetAndClick(c, second.TSetButton, second.txtSecondStageTempSet, "4.5")
            c.AssertWrites("write 5 6050 1 4.5", "write 5 6050 7 0", "write 5 6050 8 4.58", "write 5 6050 10 50000", "write 5 6050 9 1",
                           "write 5 6050 2 0.05", "write 5 6050 3 0.6", "write 5 6050 4 1.2", "write 5 6050 5 1", "write 5 6050 6 1")

            ' The mode is changed inside R.Read so that it runs on the form's thread. The function
            ' returns True only because Read needs a value.
            c.R.Read(Function()
                         second.cbMode.SelectedIndex = 1
                         Return True
                     End Function)
            ' A higher target in 20 W mode is not capped by the 1.2 W mode's limit of 4.58.
            SetAndClick(c, second.TSetButton, second.txtSecondStageTempSet, "10")
            SetAndClick(c, second.PSetButton, second.txtSecondStagePwrSet, "1.5")
            ' In 20 W mode, Set writes 20 to entry 4 and 0 to entry 3, and no 4.58 limit appears.
            ' The power Set then writes "6050 6 0" before sending 1.5.
            c.AssertWrites("write 5 6050 1 10", "write 5 6050 7 1", "write 5 6050 3 0", "write 5 6050 4 20", "write 5 6050 2 10", "write 5 6050 5 1", "write 5 6050 6 1",
                           "write 5 6050 6 0", "write 5 6053 4 1.5")
            c.ExitProgram()
        End Using
    End Sub

    <Fact>
    Public Sub StatusSetAndSetCold()
        Using c As New CryoMonRun()
            c.AllowControl()
            Dim status As StatusControlfrm = Open(Of StatusControlfrm)(c, c.F.StatusControlActivate)
            ' Each combo shows the device's value as "n: text", so these read loop 3, case 11 and
            ' regen 1.
            Assert.Equal("3: Liquid Full", c.Text(status.comboLoopStatus))
            Assert.Equal("11: Purged & Evacuated", c.Text(status.comboCaseStatus))
            Assert.Equal("1: Regen Done", c.Text(status.comboStartupRegen))
            c.R.Read(Function()
                         status.comboLoopStatus.SelectedIndex = 1
                         status.comboCaseStatus.SelectedIndex = 1
                         status.comboStartupRegen.SelectedIndex = 0
                         Return True
                     End Function)
            c.Click(status.btnSet)
            c.Click(status.btnSetCold)
            ' Set writes the three chosen statuses. Set Cold writes the same three entries again,
            ' in the same order, each with a different value.
            c.AssertWrites("write 5 6040 3 16", "write 5 6010 4 0", "write 5 6030 2 1", "write 5 6040 3 48", "write 5 6010 4 16", "write 5 6030 2 17")
            c.ExitProgram()
        End Using
    End Sub

End Class
