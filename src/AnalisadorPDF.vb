Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.parser


Public Class AnalisadorPDF

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Render listener that keeps the largest horizontal and vertical resolution of every image it
    ''' receives; both maxima start at 0, so a document whose images cannot be read reports 0 for
    ''' each.
    ''' </summary>
    Private Class ImageReaderListener
        Implements IRenderListener


        Public MaxResHorizontal As Single = 0
        Public MaxResVertical As Single = 0
        Public Sub BeginTextBlock() Implements IRenderListener.BeginTextBlock

        End Sub

        Public Sub EndTextBlock() Implements IRenderListener.EndTextBlock

        End Sub

        ''' <summary>
        ''' The resolution comes from the decoded image's metadata (dots per inch), not its pixel
        ''' size. If an image fails to decode or convert, the empty Catch skips it and the maxima
        ''' stay as they were.
        ''' </summary>
        Public Sub RenderImage(ByVal renderInfo As ImageRenderInfo) Implements IRenderListener.RenderImage
            Try
                Dim encapsulatedImage As PdfImageObject = renderInfo.GetImage()
                Dim img As System.Drawing.Image = encapsulatedImage.GetDrawingImage()

                If img.HorizontalResolution > MaxResHorizontal Then MaxResHorizontal = img.HorizontalResolution
                If img.VerticalResolution > MaxResVertical Then MaxResVertical = img.VerticalResolution
                ' Releases the GDI+ image once both resolutions have been compared.
                img.Dispose()

            Catch : End Try

        End Sub

        Public Sub RenderText(ByVal renderInfo As TextRenderInfo) Implements IRenderListener.RenderText
            ' Nao se aplica a esta classe
        End Sub

    End Class

    ''' <summary>
    ''' Opens the file, delegates to the reader overload, and closes the reader in Finally so the
    ''' file is released even if parsing throws.
    ''' </summary>
    Public Shared Sub ObtemMaiorResolucaoImagem(ByVal ArquivoPDF As String, ByRef MaxResHorizontal As Single, ByRef MaxResVertical As Single)
        Dim pdfr As New PdfReader(ArquivoPDF)
        Try
            ObtemMaiorResolucaoImagem(pdfr, MaxResHorizontal, MaxResVertical)
        Finally
            pdfr.Close()
        End Try
    End Sub

    ''' <summary>
    ''' iText pages are numbered from 1, so the loop runs from 1 to NumberOfPages. One listener is
    ''' shared by all pages, so the maxima cover the whole document; a document with no images
    ''' yields 0 and 0. The caller keeps ownership of the reader and must close it.
    ''' </summary>
    Public Shared Sub ObtemMaiorResolucaoImagem(ByVal pdfr As PdfReader, ByRef MaxResHorizontal As Single, ByRef MaxResVertical As Single)

        Dim li As New ImageReaderListener()
        Dim pr As New PdfReaderContentParser(pdfr)
        For i As Integer = 1 To pdfr.NumberOfPages
            pr.ProcessContent(i, li)
        Next

        MaxResHorizontal = li.MaxResHorizontal
        MaxResVertical = li.MaxResVertical

    End Sub

End Class
