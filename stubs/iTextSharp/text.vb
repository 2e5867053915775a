' Stand-in for iTextSharp 5 (iTextSharp.text, iTextSharp.text.pdf), which no registry here serves.
' Only the members AssinadorLivre calls; PdfPig does the parsing, this file writes the signed update.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Tokens
Imports UglyToad.PdfPig.Writer

Namespace iTextSharp.text

    Public Class Rectangle
        Public ReadOnly Left, Bottom, Right, Top As Single
        Public Sub New(llx As Single, lly As Single, urx As Single, ury As Single)
            Left = llx : Bottom = lly : Right = urx : Top = ury
        End Sub
    End Class

    Public Class DocumentException
        Inherits Exception
    End Class

End Namespace

Namespace iTextSharp.text.pdf

    Public Class PdfReader
        Friend ReadOnly Bytes As Byte()
        Friend ReadOnly Documento As PdfDocument

        Public Sub New(filename As String)
            Bytes = File.ReadAllBytes(filename)
            Documento = PdfDocument.Open(Bytes, New ParsingOptions() With {.SkipMissingFonts = True})
        End Sub

        Public ReadOnly Property NumberOfPages As Integer
            Get
                Return Documento.NumberOfPages
            End Get
        End Property

        ' Opened without the owner password, an encrypted file never has full permissions.
        Public ReadOnly Property IsOpenedWithFullPermissions As Boolean
            Get
                Return Not Documento.IsEncrypted
            End Get
        End Property

        Public ReadOnly Property AcroFields As AcroFields
            Get
                Return New AcroFields(Me)
            End Get
        End Property

        ' The P of the DocMDP signature named by the catalog's Perms (2 when absent).
        Public Function GetCertificationLevel() As Integer
            ' iTextSharp reads only the first Reference and returns NOT_CERTIFIED when P or any
            ' step before it is missing. This instead searches the references for a DocMDP one and
            ' gives 2 for a missing P.
            Dim assinatura = Dicionario(Item(Dicionario(Item(Catalogo, "Perms")), "DocMDP"))
            Dim referencias = TryCast(Item(assinatura, "Reference"), ArrayToken)
            If referencias IsNot Nothing Then
                For Each referencia In referencias.Data
                    Dim d = Dicionario(referencia)
                    If TryCast(Item(d, "TransformMethod"), NameToken)?.Data = "DocMDP" Then
                        Dim p = TryCast(Item(Dicionario(Item(d, "TransformParams")), "P"), NumericToken)
                        Return If(p Is Nothing, 2, p.Int)
                    End If
                Next
            End If
            Return PdfSignatureAppearance.NOT_CERTIFIED
        End Function

        Public Sub Close()
            Documento.Dispose()
        End Sub

        Friend ReadOnly Property Catalogo As DictionaryToken
            Get
                Return Documento.Structure.Catalog.CatalogDictionary
            End Get
        End Property

        Friend Function Resolve(token As IToken) As IToken
            Dim referencia = TryCast(token, IndirectReferenceToken)
            If referencia Is Nothing Then Return token
            Return Documento.Structure.GetObject(referencia.Data).Data
        End Function

        Friend Function Dicionario(token As IToken) As DictionaryToken
            Return TryCast(Resolve(token), DictionaryToken)
        End Function

        ' The entry, followed if it is a reference; Nothing for a missing key or dictionary.
        Friend Function Item(dicionario As DictionaryToken, chave As String) As IToken
            Dim valor As IToken = Nothing
            If dicionario Is Nothing OrElse Not dicionario.Data.TryGetValue(chave, valor) Then Return Nothing
            Return Resolve(valor)
        End Function

        ' The reference of page n (from 1), walking the page tree in order.
        Friend Function Pagina(no As IndirectReference, ByRef restantes As Integer, ByRef encontrada As IndirectReference) As Boolean
            Dim d = Dicionario(New IndirectReferenceToken(no))
            Dim filhos = TryCast(Item(d, "Kids"), ArrayToken)
            If filhos Is Nothing Then
                restantes -= 1
                encontrada = no
                Return restantes = 0
            End If
            For Each filho In filhos.Data
                If Pagina(CType(filho, IndirectReferenceToken).Data, restantes, encontrada) Then Return True
            Next
            Return False
        End Function
    End Class

    Public Class AcroFields
        Private ReadOnly leitor As PdfReader

        Friend Sub New(leitor As PdfReader)
            Me.leitor = leitor
        End Sub

        ' The full names of the signature fields that hold a signature.
        Public Function GetSignatureNames() As List(Of String)
            Dim nomes As New List(Of String)
            Dim campos = TryCast(leitor.Item(leitor.Dicionario(leitor.Item(leitor.Catalogo, "AcroForm")), "Fields"), ArrayToken)
            If campos IsNot Nothing Then
                For Each campo In campos.Data
                    ProcuraAssinaturas(leitor.Dicionario(campo), "", Nothing, nomes)
                Next
            End If
            Return nomes
        End Function

        Private Sub ProcuraAssinaturas(campo As DictionaryToken, prefixo As String, tipo As String, nomes As List(Of String))
            If campo Is Nothing Then Return
            Dim nome = leitor.Item(campo, "T")
            If TypeOf nome Is StringToken OrElse TypeOf nome Is HexToken Then prefixo = If(prefixo = "", "", prefixo & ".") & CObj(nome).Data
            Dim ft = TryCast(leitor.Item(campo, "FT"), NameToken)
            If ft IsNot Nothing Then tipo = ft.Data
            ' Any V counts here, and names come in field-tree order. iTextSharp also needs
            ' Contents and a ByteRange in V, and sorts the names by how much of the file each
            ' signature covers.
            If tipo = "Sig" AndAlso campo.Data.ContainsKey("V") Then nomes.Add(prefixo)
            Dim filhos = TryCast(leitor.Item(campo, "Kids"), ArrayToken)
            If filhos IsNot Nothing Then
                For Each filho In filhos.Data
                    ProcuraAssinaturas(leitor.Dicionario(filho), prefixo, tipo, nomes)
                Next
            End If
        End Sub
    End Class

    Public Class PdfSignatureAppearance
        Public Const NOT_CERTIFIED As Integer = 0
        Public Property Reason As String = ""
        Public Property Location As String = ""
        Public Property SignDate As DateTime = DateTime.Now
        Public Property CertificationLevel As Integer = NOT_CERTIFIED
        Friend Retangulo As New Rectangle(0, 0, 0, 0)
        Friend NumeroPagina As Integer = 1
        Friend NomeCampo As String = "Signature1"
        Friend ReadOnly Stamper As PdfStamper

        Friend Sub New(stamper As PdfStamper)
            Me.Stamper = stamper
        End Sub

        Public Sub SetVisibleSignature(pageRect As Rectangle, page As Integer, fieldName As String)
            Retangulo = pageRect
            NumeroPagina = page
            ' A name with a dot, or one already in the form, is accepted here. iTextSharp throws
            ' ArgumentException for both, and for a null name picks an unused SignatureN instead
            ' of keeping Signature1.
            If fieldName IsNot Nothing Then NomeCampo = fieldName
        End Sub
    End Class

    Public Class PdfStamper
        Friend ReadOnly Leitor As PdfReader
        Friend ReadOnly Saida As Stream
        Public ReadOnly Property SignatureAppearance As PdfSignatureAppearance

        Private Sub New(reader As PdfReader, os As Stream)
            Leitor = reader
            Saida = os
            SignatureAppearance = New PdfSignatureAppearance(Me)
        End Sub

        ' The signature is always written as an incremental update, whatever append says.
        Public Shared Function CreateSignature(reader As PdfReader, os As Stream, pdfVersion As Char, tempFile As String, append As Boolean) As PdfStamper
            ' pdfVersion and tempFile are ignored too.
            Return New PdfStamper(reader, os)
        End Function

        ' The input followed by one update that adds the signature field, its widget on the page
        ' and its signature dictionary, whose Contents is a placeholder of tamanho bytes and whose
        ' ByteRange covers all but it. inicioContents and fimContents delimit that hex string,
        ' brackets included.
        Friend Function Atualizacao(tamanho As Integer, ByRef inicioContents As Integer, ByRef fimContents As Integer) As Byte()
            Dim sap = SignatureAppearance
            Dim trailer = Leitor.Documento.Structure.Trailer
            Dim saida As New MemoryStream()
            saida.Write(Leitor.Bytes, 0, Leitor.Bytes.Length)
            If Leitor.Bytes(Leitor.Bytes.Length - 1) <> 10 Then Escreve(saida, vbLf)
            Dim deslocamentos As New SortedDictionary(Of Long, String)
            Dim numAssinatura = trailer.Size, numCampo = trailer.Size + 1, numForm = trailer.Size + 2
            Dim restantes = sap.NumeroPagina
            Dim refPagina As IndirectReference
            If Not Leitor.Pagina(CType(Leitor.Catalogo.Data("Pages"), IndirectReferenceToken).Data, restantes, refPagina) Then
                Throw New ArgumentException("Página inexistente: " & sap.NumeroPagina)
            End If

            Dim assinatura As New StringBuilder("<< /Type /Sig /Filter /Adobe.PPKLite /SubFilter /adbe.pkcs7.detached")
            assinatura.Append(" /Reason " & TextoPdf(sap.Reason) & " /Location " & TextoPdf(sap.Location))
            Dim fuso = TimeZoneInfo.Local.GetUtcOffset(sap.SignDate)
            assinatura.Append(" /M (D:" & sap.SignDate.ToString("yyyyMMddHHmmss") & If(fuso < TimeSpan.Zero, "-", "+") & fuso.ToString("hh\'mm") & "')")
            If sap.CertificationLevel <> PdfSignatureAppearance.NOT_CERTIFIED Then
                assinatura.Append(" /Reference [<< /Type /SigRef /TransformMethod /DocMDP /TransformParams << /Type /TransformParams /P " & sap.CertificationLevel & " /V /1.2 >> >>]")
            End If
            assinatura.Append(" /ByteRange ")
            deslocamentos(numAssinatura) = saida.Position.ToString("0000000000") & " 00000"
            Escreve(saida, numAssinatura & " 0 obj" & vbLf & assinatura.ToString())
            Dim posicaoFaixa = CInt(saida.Position)
            Escreve(saida, Space(40) & " /Contents ")
            inicioContents = CInt(saida.Position)
            Escreve(saida, "<" & New String("0"c, tamanho * 2) & ">")
            fimContents = CInt(saida.Position)
            Escreve(saida, " >>" & vbLf & "endobj" & vbLf)

            Dim r = sap.Retangulo
            deslocamentos(numCampo) = saida.Position.ToString("0000000000") & " 00000"
            ' The widget gets no /AP appearance stream, so a visible signature shows nothing in
            ' its rectangle, whereas iTextSharp draws the signer, date, reason and location there.
            Escreve(saida, numCampo & " 0 obj" & vbLf & "<< /Type /Annot /Subtype /Widget /FT /Sig /F 132 /T " & TextoPdf(sap.NomeCampo) &
                    " /V " & numAssinatura & " 0 R /P " & refPagina.ObjectNumber & " " & refPagina.Generation & " R /Rect [" &
                    String.Join(" ", {r.Left, r.Bottom, r.Right, r.Top}.Select(Function(v) v.ToString(Globalization.CultureInfo.InvariantCulture))) & "] >>" & vbLf & "endobj" & vbLf)

            Dim campoRef As New IndirectReferenceToken(New IndirectReference(numCampo, 0))
            Dim pagina = Leitor.Dicionario(New IndirectReferenceToken(refPagina))
            EscreveObjeto(saida, deslocamentos, refPagina, pagina.With("Annots", Acrescenta(Leitor.Item(pagina, "Annots"), campoRef)))

            Dim form = If(Leitor.Dicionario(Leitor.Item(Leitor.Catalogo, "AcroForm")), DictionaryToken.Empty)
            form = form.With("Fields", Acrescenta(Leitor.Item(form, "Fields"), campoRef)).With("SigFlags", New NumericToken(3))
            EscreveObjeto(saida, deslocamentos, New IndirectReference(numForm, 0), form)
            Dim catalogo = Leitor.Catalogo.With("AcroForm", New IndirectReferenceToken(New IndirectReference(numForm, 0)))
            If sap.CertificationLevel <> PdfSignatureAppearance.NOT_CERTIFIED Then
                catalogo = catalogo.With("Perms", New DictionaryToken(New Dictionary(Of NameToken, IToken) From {{NameToken.Create("DocMDP"), New IndirectReferenceToken(New IndirectReference(numAssinatura, 0))}}))
            End If
            EscreveObjeto(saida, deslocamentos, trailer.Root, catalogo)

            Dim inicioXref = saida.Position
            Dim xref As New StringBuilder("xref" & vbLf)
            For Each d In deslocamentos
                xref.Append(d.Key & " 1" & vbLf & d.Value & " n" & vbCrLf)
            Next
            xref.Append("trailer" & vbLf & "<< /Size " & (numForm + 1) & " /Root " & trailer.Root.ObjectNumber & " " & trailer.Root.Generation & " R")
            Escreve(saida, xref.ToString())
            If trailer.Info IsNot Nothing Then
                Escreve(saida, " /Info ")
                TokenWriter.Instance.WriteToken(trailer.Info, saida)
            End If
            If trailer.Identifier IsNot Nothing AndAlso trailer.Identifier.Count > 0 Then
                Escreve(saida, " /ID ")
                TokenWriter.Instance.WriteToken(New ArrayToken(trailer.Identifier), saida)
            End If
            Dim texto = Encoding.ASCII.GetString(Leitor.Bytes)
            Dim anterior = Regex.Match(texto.Substring(texto.LastIndexOf("startxref")), "\d+").Value
            Escreve(saida, " /Prev " & anterior & " >>" & vbLf & "startxref" & vbLf & inicioXref & vbLf & "%%EOF" & vbLf)
            saida.Position = posicaoFaixa
            Escreve(saida, String.Format("[0 {0} {1} {2}]", inicioContents, fimContents, saida.Length - fimContents))
            Return saida.ToArray()
        End Function

        Private Function Acrescenta(lista As IToken, item As IToken) As ArrayToken
            Dim itens As New List(Of IToken)
            If TypeOf lista Is ArrayToken Then itens.AddRange(CType(lista, ArrayToken).Data)
            itens.Add(item)
            Return New ArrayToken(itens)
        End Function

        Private Shared Sub EscreveObjeto(saida As Stream, deslocamentos As SortedDictionary(Of Long, String), referencia As IndirectReference, valor As IToken)
            deslocamentos(referencia.ObjectNumber) = saida.Position.ToString("0000000000 ") & referencia.Generation.ToString("00000")
            Escreve(saida, referencia.ObjectNumber & " " & referencia.Generation & " obj" & vbLf)
            TokenWriter.Instance.WriteToken(valor, saida)
            Escreve(saida, vbLf & "endobj" & vbLf)
        End Sub

        Friend Shared Sub Escreve(saida As Stream, texto As String)
            Dim bytes = Encoding.ASCII.GetBytes(texto)
            saida.Write(bytes, 0, bytes.Length)
        End Sub

        ' A PDF text string in UTF-16BE with its byte order mark, as a hex string.
        Private Shared Function TextoPdf(texto As String) As String
            Return "<FEFF" & BitConverter.ToString(Encoding.BigEndianUnicode.GetBytes(If(texto, ""))).Replace("-", "") & ">"
        End Function
    End Class

End Namespace
