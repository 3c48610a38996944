' Replacement for PDFTech's TIFF to PDF conversion (namespace PDFTech), see README.md: the members
' that Engine calls, handing the work on to System.Drawing, which decodes each TIFF page, and
' PDFsharp, which writes the PDF.

Namespace PDFTech

    Public Class PDFDocument
        Public Shared License As String
        Private ReadOnly Path As String
        Private ReadOnly Document As New PdfSharp.Pdf.PdfDocument

        ''' <summary>
        ''' A new PDF that Save writes to that path.
        ''' </summary>
        Public Sub New(ByVal Path As String)
            Me.Path = Path
        End Sub

        ''' <summary>
        ''' Adds one page for each page of the TIFF, at the image's size; the flag changes nothing.
        ''' </summary>
        Public Sub TiffToPDF(ByVal TiffFile As String, Optional ByVal Flag As Boolean = False)
            Using Input As IO.Stream = IO.File.OpenRead(TiffFile), Tiff As Drawing.Image = Drawing.Image.FromStream(Input)
                For Page As Integer = 0 To Tiff.GetFrameCount(Drawing.Imaging.FrameDimension.Page) - 1
                    Tiff.SelectActiveFrame(Drawing.Imaging.FrameDimension.Page, Page)
                    Dim Png As New IO.MemoryStream
                    Tiff.Save(Png, Drawing.Imaging.ImageFormat.Png)
                    Png.Position = 0
                    Dim PdfPage As PdfSharp.Pdf.PdfPage = Document.AddPage()
                    PdfPage.Width = PdfSharp.Drawing.XUnit.FromInch(Tiff.Width / Tiff.HorizontalResolution)
                    PdfPage.Height = PdfSharp.Drawing.XUnit.FromInch(Tiff.Height / Tiff.VerticalResolution)
                    Using Image As PdfSharp.Drawing.XImage = PdfSharp.Drawing.XImage.FromStream(Png), Graphics As PdfSharp.Drawing.XGraphics = PdfSharp.Drawing.XGraphics.FromPdfPage(PdfPage)
                        Graphics.DrawImage(Image, 0, 0, PdfPage.Width.Point, PdfPage.Height.Point)
                    End Using
                Next
            End Using
        End Sub

        Public Sub Save()
            Using Output As IO.Stream = IO.File.Create(Path)
                Document.Save(Output)
            End Using
        End Sub
    End Class

End Namespace
