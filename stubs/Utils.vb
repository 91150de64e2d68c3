' Stand-in for the shared utility library (Utils): time stamps, the MultiVu object, and a form's
' image printed or saved as PDF. Real work: the image comes from the screen (Graphics.CopyFromScreen,
' since Mono's DrawToBitmap paints only the background), printing goes through PrintDocument to the
' default printer, the PDF is written with the NuGet package PDFsharp.
'
' The callers pass the three Booleans as (True, False, True) and name none of them; read here as
' (wholeWindow, landscape, fitToPage): the window with its frame rather than the client area only,
' a landscape page, and the image scaled to fit the page (otherwise at its screen size, cut at the
' page's edge).

Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows.Forms
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

''' <summary>
''' Shared utilities, called as Utils.Name.
''' </summary>
Public NotInheritable Class Utils

    ''' <summary>
    ''' The ProgId of the MultiVu COM object.
    ''' </summary>
    Public Const MultiVuProgId As String = "QDInstrument.MultiVu"

    Private Shared ReadOnly Epoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Now as a MultiVu time stamp: seconds since 1/1/1970 UTC, with fractions.
    ''' </summary>
    Public Shared Function GetTimestamp() As Double
        Return (DateTime.UtcNow - Epoch).TotalSeconds
    End Function

    ''' <summary>
    ''' The MultiVu COM object (CreateObject with MultiVuProgId; under Mono CreateObject finds the
    ''' loaded class carrying that ProgId), or Nothing when it can't be had, as when MultiVu is not
    ''' running. startIfNeeded (True at every caller) asks to start MultiVu when it isn't running;
    ''' the stand-in creates the object either way.
    ''' </summary>
    Public Shared Function MultiVu(ByVal startIfNeeded As Boolean) As Object
        Try
            Return CreateObject(MultiVuProgId)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Prints the form's image on one page of the default printer.
    ''' </summary>
    Public Shared Sub PrintForm(ByVal form As Control, ByVal wholeWindow As Boolean, ByVal landscape As Boolean, ByVal fitToPage As Boolean)
        Using image As Bitmap = CaptureImage(form, wholeWindow)
            Using doc As New PrintDocument
                doc.DocumentName = form.Text
                doc.DefaultPageSettings.Landscape = landscape
                AddHandler doc.PrintPage,
                    Sub(sender As Object, e As PrintPageEventArgs)
                        ' Page units are 1/100 inch; the screen image is taken as 96 dpi.
                        Dim area As RectangleF = e.MarginBounds
                        Dim size As SizeF = FitSize(image.Width * 100.0F / 96.0F, image.Height * 100.0F / 96.0F, area.Width, area.Height, fitToPage)
                        e.Graphics.SetClip(area)
                        e.Graphics.DrawImage(image, area.X, area.Y, size.Width, size.Height)
                        e.HasMorePages = False
                    End Sub
                doc.Print()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes the form's image as a one-page PDF (Letter, half-inch margins) to path.
    ''' </summary>
    Public Shared Sub SaveFormToPdf(ByVal form As Control, ByVal wholeWindow As Boolean, ByVal landscape As Boolean, ByVal fitToPage As Boolean, ByVal path As String)
        Using image As Bitmap = CaptureImage(form, wholeWindow)
            Using png As New MemoryStream
                image.Save(png, Imaging.ImageFormat.Png)
                png.Position = 0
                Using doc As New PdfDocument
                    doc.Info.Title = form.Text
                    Dim page As PdfPage = doc.AddPage()
                    page.Width = XUnit.FromPoint(If(landscape, 792, 612))
                    page.Height = XUnit.FromPoint(If(landscape, 612, 792))
                    Const margin As Double = 36
                    Dim areaWidth As Double = page.Width.Point - 2 * margin
                    Dim areaHeight As Double = page.Height.Point - 2 * margin
                    ' Points are 1/72 inch; the screen image is taken as 96 dpi.
                    Dim size As SizeF = FitSize(CSng(image.Width * 72.0 / 96.0), CSng(image.Height * 72.0 / 96.0), CSng(areaWidth), CSng(areaHeight), fitToPage)
                    Using picture As XImage = XImage.FromStream(png)
                        Using gfx As XGraphics = XGraphics.FromPdfPage(page)
                            gfx.IntersectClip(New XRect(margin, margin, areaWidth, areaHeight))
                            gfx.DrawImage(picture, margin, margin, size.Width, size.Height)
                        End Using
                    End Using
                    doc.Save(path)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The control's image as on the screen: the whole window (frame included) or its client area.
    ''' A control that isn't shown is drawn with DrawToBitmap instead.
    ''' </summary>
    Private Shared Function CaptureImage(ByVal form As Control, ByVal wholeWindow As Boolean) As Bitmap
        Dim area As Rectangle = form.RectangleToScreen(form.ClientRectangle)
        If wholeWindow Then
            Dim window As Rectangle = If(form.Parent Is Nothing, form.Bounds, form.Parent.RectangleToScreen(form.Bounds))
            ' Without a window manager (Xvfb) there is no frame: the client area starts at the
            ' window's corner, and the rest of Bounds on the screen is not the window's.
            If window.Location <> area.Location Then area = window
        End If
        Dim image As New Bitmap(Math.Max(1, area.Width), Math.Max(1, area.Height))
        If form.Visible AndAlso form.IsHandleCreated Then
            form.Refresh()
            Application.DoEvents()
            Using g As Graphics = Graphics.FromImage(image)
                g.CopyFromScreen(area.Location, Point.Empty, area.Size)
            End Using
        Else
            form.DrawToBitmap(image, New Rectangle(Point.Empty, area.Size))
        End If
        Return image
    End Function

    ''' <summary>
    ''' The image's size on the page: scaled to fit the area (keeping its proportions) when fit is
    ''' True, else as it is.
    ''' </summary>
    Private Shared Function FitSize(ByVal width As Single, ByVal height As Single, ByVal areaWidth As Single, ByVal areaHeight As Single, ByVal fit As Boolean) As SizeF
        If Not fit Then Return New SizeF(width, height)
        Dim scale As Single = Math.Min(areaWidth / width, areaHeight / height)
        Return New SizeF(width * scale, height * scale)
    End Function

End Class
