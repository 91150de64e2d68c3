''' <summary>
''' The live display: what the worker reads from the four nodes, drawn by the display timer.
''' </summary>
Public Class DisplayTests

    ''' <summary>
    ''' The expected texts are what the program shows for the device the runner starts with when it
    ''' is given no device lines. Each reading is checked against its label, including the three
    ''' status labels and the error label.
    ''' </summary>
    <Fact>
    Public Sub ShowsTheDevicesReadingsPicturesAndStatuses()
        Using c As New CryoMonRun()
            Dim f As Mainfrm = c.F
            ' ErrorLabel is expected to hold only vbCrLf. The second test shows the label as the
            ' cryostat controller's part, a line break, then the other nodes' part, so here both
            ' parts are empty.
            Dim shown As New Dictionary(Of Control, String) From {
                {f.lblStage1Temp, "42.37 K"}, {f.lblStage1Pwr, "2.10 W"}, {f.lblStage2Temp, "3.96 K"}, {f.lblStage2Pwr, "0.35 W"},
                {f.PotPower, "0.0125 W"}, {f.ImpedancePower, "0.0031 W"}, {f.LevelPct, "62.5 %"}, {f.CryopumpV, "0.00 V"},
                {f.MagnetTemp, "4.21 K"}, {f.ChamberBlockTemp, "1.85 K"}, {f.ChamberUpperNeckPower, "0.150 W"},
                {f.ChamberPressure, "2.3E-06"}, {f.mfcReadback, "120 cc/m"}, {f.exhaustFlow, "118 cc/m"},
                {f.annulusPressure, "798.6"}, {f.bucketPressure, "812.4"},
                {f.compressorType, "CryoMech RTU"}, {f.waterInTemp, "68.5 F"}, {f.highPressure, "261.7 PSI"},
                {f.LoopStatusLbl, "Liquid Full"}, {f.CaseStatusLbl, "Purged, Evacuated"}, {f.RegenStatusLbl, "Regen Done"},
                {f.ErrorLabel, vbCrLf}}
            For Each pair As KeyValuePair(Of Control, String) In shown
                ' The control's name is put in front of both sides so that a failed assertion
                ' names the control that differs, not just two bare strings.
                Assert.Equal(pair.Key.Name & " " & pair.Value, pair.Key.Name & " " & c.Text(pair.Key))
            Next
            ' Closed and open valves by their own picture order, the pumps and the compressor.
            Dim pictures As New Dictionary(Of PictureBox, String) From {
                {f.img_HeVent, "circ1_vert"}, {f.img_Case, "circ1_horz"}, {f.img_FillLine, "circ1_vert"},
                {f.img_IsolationValve, "circ1_vert"}, {f.img_recirc, "circ3_bent"}, {f.img_HiVac, "circ1_vert"},
                {f.CircPump, "pump_go"}, {f.ChamberPump, "pump_stop"}, {f.img_Compressor, "green_circ"}}
            For Each pair As KeyValuePair(Of PictureBox, String) In pictures
                Assert.Equal(pair.Key.Name & " " & pair.Value, pair.Key.Name & " " & c.Picture(pair.Key))
            Next
            c.ExitProgram()
        End Using
    End Sub

    <Fact>
    Public Sub ReportsOfflineNodesPreOperationalNodesAndTheHeartbeat()
        ' Each device line names a node and then three numbers. "absent N" takes node N off the
        ' bus. With a 0 in "5 6015 2", the controller's heartbeat is reported missing. "13 2001 6
        ' 0" makes node 13 report pre-operational.
        Using c As New CryoMonRun("absent 3", "absent 14", "5 6015 2 0", "13 2001 6 0")
            ' Nodes 3 and 14 are absent, and node 13 is the pre-operational one. Their states are
            ' joined with ", " on the second line.
            Assert.Equal("Cryostat Controller: Heartbeat Missing" & vbCrLf & "TCM Offline, Utility Module Offline, HiVac Gauge Pre-operational", c.Text(c.F.ErrorLabel))

            ' The device lines are swapped while the program runs. WaitText polls because the
            ' worker and the display timer pick up the change later. With -1 the heartbeat reads
            ' "Forever". Nodes 3 and 14 are no longer listed, so the second part goes empty.
            CryoMonRun.UseDevice("5 6015 2 -1", "5 2001 6 0")
            c.WaitText(c.F.ErrorLabel, "Cryostat Controller: Heartbeat Set To Forever, Pre-operational" & vbCrLf)

            CryoMonRun.UseDevice("absent 5")
            ' With node 5 absent, the controller's part shrinks to "Offline".
            c.WaitText(c.F.ErrorLabel, "Cryostat Controller: Offline" & vbCrLf)
            ' The compressor type follows node 5 as well.
            c.WaitText(c.F.compressorType, "Offline")
            c.ExitProgram()
        End Using
    End Sub

    <Fact>
    Public Sub CompressorTypesAndValuesWithoutAPictureOrText()
        Using c As New CryoMonRun()
            Dim f As Mainfrm = c.F
            ' Sumitomo readings in C; a valve value past its pictures, a HiVac valve opening and an
            ' unknown compressor status; a case nibble past its texts keeps the old text.
            CryoMonRun.UseDevice("5 6600 4 2", "5 6200 1 7", "5 6500 2 3", "5 6600 2 -1", "5 6030 2 12")
            ' The value in "5 6600 4" picks the compressor type: 2 shows Sumitomo and, at 67, 0
            ' shows Simulate.
            c.WaitText(f.compressorType, "Sumitomo")
            c.WaitText(f.waterInTemp, "24.0 C")
            c.WaitText(f.lowPressure, "92.0 PSI")
            ' For Sumitomo the low pressure is shown while the high pressure reads N/A.
            c.WaitText(f.highPressure, "N/A")
            ' Pictures are matched by their Image.Tag. WaitFor polls because the display timer
            ' redraws them later.
            c.R.WaitFor(Function() CStr(f.img_HeVent.Image.Tag) = "question_mark", "the question mark for He vent 7")
            c.R.WaitFor(Function() CStr(f.img_HiVac.Image.Tag) = "circ1_v_go", "the opening HiVac valve")
            c.R.WaitFor(Function() CStr(f.img_Compressor.Image.Tag) = "question_mark", "the question mark for compressor -1")
            Assert.Equal("Purged, Evacuated", c.Text(f.CaseStatusLbl))

            CryoMonRun.UseDevice("5 6600 4 0")
            c.WaitText(f.compressorType, "Simulate")
            ' In Simulate the water temperature has no reading and shows N/A.
            c.WaitText(f.waterInTemp, "N/A")
            c.ExitProgram()
        End Using
    End Sub

End Class
