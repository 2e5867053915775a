Imports System.Reflection
Imports System.Security.Cryptography.Pkcs
Imports System.Text.RegularExpressions
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Writer

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What the tests share: the PDFs and certificates they use, the check of a signed PDF, and the
' answers given to the modal windows a call opens.
Friend Module Apoio

    Friend Const Sha256 As String = "2.16.840.1.101.3.4.2.1"
    Friend ReadOnly Pasta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "assinador-testes-" & Guid.NewGuid().ToString("N"))).FullName

    ' A one-page PDF drawing a JPEG for each resolution given (in DPI).
    Friend Function CriaPdf(nome As String, ParamArray dpis() As Integer) As String
        Dim construtor As New PdfDocumentBuilder()
        Dim pagina = construtor.AddPage(PageSize.A4)
        pagina.AddText("Documento de teste", 12, New PdfPoint(50, 780), construtor.AddStandard14Font(UglyToad.PdfPig.Fonts.Standard14Fonts.Standard14Font.Helvetica))
        For i = 0 To dpis.Length - 1
            pagina.AddJpeg(Jpeg(dpis(i)), New PdfRectangle(50 + 100 * i, 500, 130 + 100 * i, 580))
        Next
        Dim caminho = Path.Combine(Pasta, nome)
        File.WriteAllBytes(caminho, construtor.Build())
        Return caminho
    End Function

    Private Function Jpeg(dpi As Integer) As Byte()
        Dim saida As New MemoryStream()
        Using imagem As New Drawing.Bitmap(16, 16)
            imagem.Save(saida, Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        Dim bytes = saida.ToArray()
        ' The JFIF header: units (1 = dots per inch), then the horizontal and vertical density.
        bytes(13) = 1
        bytes(14) = CByte(dpi >> 8) : bytes(15) = CByte(dpi And 255)
        bytes(16) = CByte(dpi >> 8) : bytes(17) = CByte(dpi And 255)
        Return bytes
    End Function

    ' qpdf encrypts a copy that anyone may open but no one may change.
    Friend Function CriaPdfProtegido(nome As String) As String
        Dim origem = CriaPdf("origem-" & nome)
        Dim caminho = Path.Combine(Pasta, nome)
        Shell("qpdf --encrypt """" dono 256 --modify=none -- """ & origem & """ """ & caminho & """", AppWinStyle.Hide, True)
        Return caminho
    End Function

    ' A certificate of the user's store, by its common name (tests/run puts them there).
    Friend Function Certificado(nome As String) As X509Certificate2
        Dim loja As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        loja.Open(OpenFlags.ReadOnly)
        Dim achados = New X509Certificate2Collection(loja.Certificates).Find(X509FindType.FindBySubjectName, nome, False)
        loja.Close()
        Return achados(0)
    End Function

    ' The signer of each signature in the file, after checking its CMS (digest SHA-256) over the
    ' ByteRange bytes.
    Friend Function Signatarios(arquivo As String) As List(Of X509Certificate2)
        Dim bytes = File.ReadAllBytes(arquivo)
        Dim texto = Text.Encoding.GetEncoding(28591).GetString(bytes)
        Dim resultado As New List(Of X509Certificate2)
        Dim fim = 0
        For Each m As Match In Regex.Matches(texto, "/ByteRange\s*\[\s*0 (\d+) (\d+) (\d+)\s*\]\s*/Contents\s*<([0-9A-Fa-f]+)>")
            Dim b = CInt(m.Groups(1).Value), c = CInt(m.Groups(2).Value), d = CInt(m.Groups(3).Value)
            fim = c + d
            Dim assinado = bytes.Take(b).Concat(bytes.Skip(c).Take(d)).ToArray()
            Dim der = Enumerable.Range(0, m.Groups(4).Value.Length \ 2).Select(Function(i) Convert.ToByte(m.Groups(4).Value.Substring(2 * i, 2), 16)).ToArray()
            Dim cms As New SignedCms(New ContentInfo(assinado), True)
            cms.Decode(der.Take(TamanhoDer(der)).ToArray())
            cms.CheckSignature(True)
            Assert.Equal(Sha256, cms.SignerInfos(0).DigestAlgorithm.Value)
            resultado.Add(cms.SignerInfos(0).Certificate)
        Next
        ' The last signature covers the whole file.
        Assert.Equal(bytes.Length, fim)
        Return resultado
    End Function

    Private Function TamanhoDer(der As Byte()) As Integer
        If der(1) < 128 Then Return 2 + der(1)
        Dim n = der(1) And 127, tamanho = 0
        For i = 0 To n - 1
            tamanho = tamanho * 256 + der(2 + i)
        Next
        Return 2 + n + tamanho
    End Function

    ' Answers the modal windows that the action opens, in order, and returns what each one
    ' showed: "caption: text" for a message box, the title for any other window.
    Friend Function Responde(acao As Action, ParamArray respostas() As Action(Of Form)) As List(Of String)
        Dim vistas As New List(Of String)
        Dim fila As New Queue(Of Action(Of Form))(respostas)
        Dim atendidas As New HashSet(Of Form)
        Dim relogio As New Timer() With {.Interval = 150}
        AddHandler relogio.Tick,
            Sub()
                Dim janela = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) Not TypeOf f Is frmPrincipal AndAlso Not atendidas.Contains(f))
                If janela Is Nothing Then Return
                atendidas.Add(janela)
                Dim campo = janela.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                vistas.Add(janela.Text & If(campo Is Nothing, "", ": " & CStr(campo.GetValue(janela))))
                ' A window no answer was given for is cancelled, so that a test fails instead of waiting.
                If fila.Count = 0 Then janela.DialogResult = DialogResult.Cancel Else fila.Dequeue()(janela)
            End Sub
        relogio.Start()
        Try
            acao()
        Finally
            relogio.Stop()
            relogio.Dispose()
        End Try
        Assert.Empty(fila)
        Return vistas
    End Function

    Friend Function Botao(resultado As DialogResult) As Action(Of Form)
        Return Sub(janela) janela.DialogResult = resultado
    End Function

    ' Types the file name into Mono's file dialog and presses its Open or Save button; the
    ' name it proposed is kept in Proposto.
    Friend Proposto As String
    Friend Function Arquivo(caminho As String) As Action(Of Form)
        Return Sub(janela)
                   Dim rotulo = janela.Controls.OfType(Of Label)().First(Function(l) l.Text = "File name:")
                   Dim nome = janela.Controls.OfType(Of ComboBox)().First(Function(c) Math.Abs(c.Top - rotulo.Top) < 10)
                   Proposto = nome.Text
                   nome.Text = caminho
                   janela.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
               End Sub
    End Function

    ' Chooses the certificate of that common name in the selection dialog, then OK.
    Friend Function Escolhe(nome As String) As Action(Of Form)
        Return Sub(janela)
                   Dim lista = janela.Controls.OfType(Of ListView)().First()
                   lista.Items.Cast(Of ListViewItem)().First(Function(i) i.Text = nome).Selected = True
                   janela.DialogResult = DialogResult.OK
               End Sub
    End Function

End Module
