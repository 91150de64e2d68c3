''' <summary>
''' Controls > Allow Control, the double-click toggles of the diagram and the Advanced menu.
''' </summary>
Public Class ControlTests

    <Fact>
    Public Sub AlwaysOnTopAndAllowControlAsksForThePasswordOnceThenToggles()
        Using c As New CryoMonRun()
            Dim f As Mainfrm = c.F
            ' Allow Control shows or hides these six links and both menu items together;
            ' controlShown needs every part on and controlHidden every part off, so a
            ' half-switched state passes neither check.
            Dim links() As LinkLabel = {f.MainFlowControlActivate, f.CryopumpControlActivate, f.LevelControlActivate, f.FirstStageControlActivate, f.SecondStageControlActivate, f.StatusControlActivate}
            Dim controlShown As Func(Of Boolean) = Function() links.All(Function(l) l.Visible) AndAlso f.AdvancedToolStripMenuItem.Enabled AndAlso f.RunForeverToolStripMenuItem.Enabled
            Dim controlHidden As Func(Of Boolean) = Function() links.All(Function(l) Not l.Visible) AndAlso Not f.AdvancedToolStripMenuItem.Enabled AndAlso Not f.RunForeverToolStripMenuItem.Enabled
            ' Control must already be hidden right after startup, before any click.
            Assert.True(c.R.Read(controlHidden))
            ' Always On Top asks for no password; each click flips TopMost, so two clicks leave it
            ' off again.
            c.Click(f.AlwayOnTopToolStripMenuItem)
            c.R.WaitFor(Function() f.TopMost, "always on top")
            c.Click(f.AlwayOnTopToolStripMenuItem)
            c.R.WaitFor(Function() Not f.TopMost, "not on top")

            ' A wrong password brings a message box and leaves every link and menu item hidden.
            c.Click(f.AllowControlToolStripMenuItem)
            c.EnterPassword("password")
            c.Answer("CryoMon", "Sorry, Incorrect Password", "OK")
            Assert.True(c.R.Read(controlHidden))

            ' AllowControl types the expected password and waits for SetPointsAllowed.
            c.AllowControl()
            Assert.True(c.R.Read(controlShown))
            ' Opening the Controls menu lets the check mark be read; it follows the allowed state.
            c.Click(f.ControlsToolStripMenuItem)
            c.R.WaitFor(Function() f.AllowControlToolStripMenuItem.Checked, "the check mark")

            ' Later clicks toggle without asking.
            c.Click(f.AllowControlToolStripMenuItem)
            ' If a prompt appeared instead, the state would not change and this wait would fail.
            c.R.WaitFor(controlHidden, "control taken away")
            c.Click(f.AllowControlToolStripMenuItem)
            c.R.WaitFor(controlShown, "control given back")
            ' Exiting inside the Using means Dispose finds the program closed and only deletes the
            ' device and log files.
            c.ExitProgram()
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClicksToggleValvesAndPumpsOnlyWithControlAllowed()
        ' The air vent reads 2, which counts as open.
        Using c As New CryoMonRun("5 6200 6 2")
            Dim f As Mainfrm = c.F
            c.DoubleClick(f.img_flush)
            c.Answer("CryoMon", "The 'Allow Control' setting is disabled.", "OK")
            ' Writes moves its mark to the log's end, so an empty result means nothing was written
            ' since startup, and AssertWrites below sees only the clicks that follow.
            Assert.Empty(c.Writes())

            c.AllowControl()
            ' Each picture is double-clicked once in this order, and the expected writes follow it
            ' one for one; the air vent's write is 0 because its reading of 2 counts as open.
            For Each p As PictureBox In {f.img_flush, f.img_AirVent, f.img_HeVent, f.img_IsolationValve, f.img_BypassValve, f.img_recirc, f.img_FillLine, f.ChamberPump, f.CircPump}
                c.DoubleClick(p)
            Next
            ' AssertWrites waits up to ten seconds for nine new lines, then compares them in
            ' order.
            c.AssertWrites("write 5 6200 2 1", "write 5 6200 6 0", "write 5 6200 1 1", "write 5 6200 11 0", "write 5 6200 3 1",
                           "write 5 6200 5 0", "write 5 6200 4 0", "write 5 6400 2 1", "write 5 6400 1 0")
            ' The pictures follow at once.
            Assert.Equal("circ1_horz", c.Picture(f.img_flush))
            ' Picture gives the resource name that TaggingResources put on the image's Tag, so
            ' these compare names, not pixels.
            Assert.Equal("circ1_vert", c.Picture(f.img_recirc))
            Assert.Equal("pump_go", c.Picture(f.ChamberPump))

            ' The case valve asks before it opens, not before it closes.
            c.DoubleClick(f.img_Case)
            ' Cancel leaves the valve shut with no write; OK opens it (12 1), and the third
            ' double-click closes it without asking (12 0).
            c.Answer("Open Case Valve", "This may vent cryostat vacuum!  Continue?", "Cancel")
            c.DoubleClick(f.img_Case)
            c.Answer("Open Case Valve", "This may vent cryostat vacuum!  Continue?", "OK")
            c.DoubleClick(f.img_Case)
            c.AssertWrites("write 5 6200 12 1", "write 5 6200 12 0")
            c.ExitProgram()
        End Using
    End Sub

    <Fact>
    Public Sub CompressorAndHiVacValveFollowTheirStatus()
        Using c As New CryoMonRun()
            Dim f As Mainfrm = c.F
            c.AllowControl()
            ' On (1) turns off, and the device's status then says off (0), which turns on.
            c.DoubleClick(f.img_Compressor)
            c.DoubleClick(f.img_Compressor)
            ' Open (1) closes, closed (0) opens.
            c.DoubleClick(f.img_HiVac)
            c.DoubleClick(f.img_HiVac)
            c.AssertWrites("write 5 6600 1 0", "write 5 6600 1 1", "write 5 6500 1 0", "write 5 6500 1 1")

            ' A closing valve (2) ignores double-clicks; Close of its context menu still closes it.
            ' A compressor status past on and off means it is not there.
            CryoMonRun.UseDevice("5 6500 2 2", "5 6600 2 5")
            ' UseDevice points at a new file that the worker reads only on its next pass, so the
            ' test waits for the closing valve's picture before double-clicking.
            c.R.WaitFor(Function() CStr(f.img_HiVac.Image.Tag) = "circ1_h_go", "the closing HiVac valve")
            c.DoubleClick(f.img_HiVac)
            c.Refresh()
            Assert.Empty(c.Writes())
            c.Click(f.toolStripMenuItemCloseHiVacValve)
            ' With status 5 the double-click brings a message instead of a write, leaving only the
            ' context menu's close in the log.
            c.DoubleClick(f.img_Compressor)
            c.Answer("CryoMon", "Compressor is disconnected or powered off.", "OK")
            c.AssertWrites("write 5 6500 1 0")
            c.ExitProgram()
        End Using
    End Sub

    <Fact>
    Public Sub AdvancedMenuSetsTheHeartbeatAndTheNodeOperational()
        Using c As New CryoMonRun()
            Dim f As Mainfrm = c.F
            c.AllowControl()
            c.Click(f.RunForeverToolStripMenuItem)
            c.WaitText(f.ErrorLabel, "Cryostat Controller: Heartbeat Set To Forever" & vbCrLf)
            ' Run Forever writes -1, which the heartbeat dialog then shows as its current value.
            c.AssertWrites("write 5 6015 2 -1")

            c.Click(f.SetHearbeatToolStripMenuItem)
            Dim h As HeartBeatFrm = CType(c.WaitForm(Function(x) TypeOf x Is HeartBeatFrm, "the heartbeat dialog"), HeartBeatFrm)
            Assert.Equal("-1", c.Text(h.txtHeartbeatTimeout))
            ' A value that isn't a number is refused with a message and writes nothing; only 30
            ' reaches the log.
            c.SetText(h.txtHeartbeatTimeout, "soon")
            c.Click(h.SetButton)
            c.Answer("CryoMon", "Please enter a valid number.", "OK")
            c.SetText(h.txtHeartbeatTimeout, "30")
            c.Click(h.SetButton)
            c.Click(f.SetOperationalToolStripMenuItem)
            ' Set Operational logs an NMT command, which Writes returns together with the writes.
            c.AssertWrites("write 5 6015 2 30", "operational 5")

            ' With the cryostat controller off the bus both say so.
            CryoMonRun.UseDevice("absent 5")
            c.WaitText(f.ErrorLabel, "Cryostat Controller: Offline" & vbCrLf)
            c.Click(f.SetOperationalToolStripMenuItem)
            c.Answer("CryoMon Error", "Failed to set Cryostat Controller operational. Check to make sure it is online.", "OK")
            c.Click(f.RunForeverToolStripMenuItem)
            c.Answer("CryoMon Error", "CAN Error: CAN node 5 does not answer.", "OK")
            ' Neither failed action logged a write or NMT command.
            Assert.Empty(c.Writes())
            c.ExitProgram()
        End Using
    End Sub

End Class
