' Stand-in for iTextSharp 5 (iTextSharp.text.pdf.parser), which no registry here serves.
' Only the members AssinadorLivre calls: the images of a page, read by PdfPig.
Imports System.Drawing
Imports System.IO
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Tokens
Imports iTextSharp.text.pdf

Namespace iTextSharp.text.pdf.parser

    Public Interface IRenderListener
        Sub BeginTextBlock()
        Sub EndTextBlock()
        Sub RenderImage(renderInfo As ImageRenderInfo)
        Sub RenderText(renderInfo As TextRenderInfo)
    End Interface

    Public Class TextRenderInfo
    End Class

    Public Class ImageRenderInfo
        Private ReadOnly imagem As IPdfImage

        Friend Sub New(imagem As IPdfImage)
            Me.imagem = imagem
        End Sub

        Public Function GetImage() As PdfImageObject
            Return New PdfImageObject(imagem)
        End Function
    End Class

    Public Class PdfImageObject
        Private ReadOnly imagem As IPdfImage

        Friend Sub New(imagem As IPdfImage)
            Me.imagem = imagem
        End Sub

        ' A JPEG keeps its own bytes, so the resolution it carries is read; other images are
        ' decoded to PNG.
        Public Function GetDrawingImage() As Image
            Dim filtro As IToken = Nothing
            Dim bytes As Byte() = Nothing
            If imagem.ImageDictionary.TryGet(NameToken.Filter, filtro) AndAlso filtro.ToString().Contains("DCTDecode") Then
                bytes = imagem.RawMemory.ToArray()
            ElseIf Not imagem.TryGetPng(bytes) Then
                Return Nothing
            End If
            Return Image.FromStream(New MemoryStream(bytes))
        End Function
    End Class

    Public Class PdfReaderContentParser
        Private ReadOnly leitor As PdfReader

        Public Sub New(reader As PdfReader)
            leitor = reader
        End Sub

        Public Sub ProcessContent(pageNumber As Integer, listener As IRenderListener)
            For Each imagem In leitor.Documento.GetPage(pageNumber).GetImages()
                listener.RenderImage(New ImageRenderInfo(imagem))
            Next
        End Sub
    End Class

End Namespace
