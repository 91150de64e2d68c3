''' <summary>
''' Help > About, File > Print... and File > Exit.
''' </summary>
Public Class MenuTests

    <Fact>
    Public Sub AboutPrintAndExit()
        ' cups-pdf, the default printer here, writes each job into ~/PDF.
        Dim pdfDir As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        ' The PDFs already in the directory are listed before printing, so Except(before) finds
        ' only the job printed by this test. If the directory does not exist yet, an empty array
        ' is used.
        Dim before() As String = If(Directory.Exists(pdfDir), Directory.GetFiles(pdfDir, "*.pdf"), New String() {})
        Using c As New CryoMonRun()
            Dim f As Mainfrm = c.F
            c.Click(f.AboutToolStripMenuItem)
            Dim about As Form = c.WaitForm(Function(x) TypeOf x Is AboutBox, "the About box")
            c.ClickButton(about, "OK")
            c.WaitIdle()

            c.Click(f.PrintToolStripMenuItem)
            Dim printed As String = Nothing
            Dim limit As Date = Now.AddSeconds(60)
            ' Printing finishes out of step with the click, so the directory is polled every 200
            ' ms for up to 60 s.
            Do While printed Is Nothing AndAlso Now < limit
                Threading.Thread.Sleep(200)
                If Directory.Exists(pdfDir) Then printed = Directory.GetFiles(pdfDir, "*.pdf").Except(before).FirstOrDefault()
            Loop
            Assert.True(printed IsNot Nothing, "No PDF appeared in " & pdfDir & ".")
            File.Delete(printed)

            ' The worker is taken before exit so that IsBusy can still be checked after the form
            ' has gone. This asserts that File > Exit leaves the background worker stopped.
            Dim worker As ComponentModel.BackgroundWorker = f.CANBackgroundWorker
            c.ExitProgram()
            Assert.False(worker.IsBusy)
        End Using
    End Sub

End Class
