Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Text
Imports AssinadorLivre
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports iTextSharp.text.pdf

' The public classes as another program calls them.
Public Class AssinadorPDFTestes

    ' Visible at 1 cm from the corner, 2 cm wide and 1 cm high (points are 72 to the inch).
    <Fact>
    Public Sub Assina_com_o_certificado_dado_visivel_e_certifica()
        Dim usuario = Certificado("Teste Usuario")
        Dim saida = Path.Combine(Pasta, "a1-certificado.pdf")
        Dim assinador As New AssinadorPDF(usuario)
        assinador.GarantiaDaAssinatura = AssinadorPDF.TipoGarantiaDaAssinatura.AlteracoesNaoPermitidas
        ' Visivel is the field name that the /T pattern below expects, written as UTF-16BE hex
        ' after the FEFF byte order mark.
        assinador.AssinaturaVisivel(AssinadorPDF.TipoPosicaoAssinatura.VisivelColocacaoLivre, "Visivel", 1, 1, 1, 2, 1)
        assinador.AssinaPDF(CriaPdf("a1.pdf"), saida, "Revisão final", "São Paulo")

        ' Signatarios checks the CMS against the ByteRange bytes and that the last signature ends
        ' at the end of the file; Single also fails if more than one signature is found.
        Assert.Equal(usuario.Thumbprint, Signatarios(saida).Single().Thumbprint)
        ' ASCII turns every non-ASCII byte into '?', which does not matter here because every
        ' string searched for is plain ASCII hex.
        Dim texto = Encoding.ASCII.GetString(File.ReadAllBytes(saida))
        Assert.Contains("<FEFF" & BitConverter.ToString(Encoding.BigEndianUnicode.GetBytes("Revisão final")).Replace("-", "") & ">", texto)
        Assert.Contains("<FEFF" & BitConverter.ToString(Encoding.BigEndianUnicode.GetBytes("São Paulo")).Replace("-", "") & ">", texto)
        ' 1 cm is 72 / 2.54 ≈ 28.3465 points, so the box runs from 28.35 to 3 × 28.3465 ≈ 85.04
        ' across and from 28.35 to 56.69 up; the patterns accept any digits after the truncated
        ' values because the floats are written in full.
        Assert.Matches("/T <FEFF005600690073006900760065006C> /V \d+ 0 R /P \d+ 0 R /Rect \[28\.34\d* 28\.34\d* 85\.03\d* 56\.69\d*\]", texto)
        Dim leitor As New PdfReader(saida)
        ' AlteracoesNaoPermitidas must reach the file as the DocMDP P value 1, read back through
        ' the catalog's Perms.
        Assert.Equal(1, leitor.GetCertificationLevel())
        leitor.Close()
    End Sub

    <Fact>
    Public Sub Certificado_escolhido_no_dialogo_assina_com_a_sua_chave()
        Dim assinador As New AssinadorPDF()
        ' With a zero parent handle, Escolhe selects the row whose first column reads Teste
        ' Usuario and closes the dialog with OK; the chosen certificate then stays in assinador
        ' for the call below.
        Responde(Sub() assinador.SelecionaCertificadoDigital(IntPtr.Zero), Escolhe("Teste Usuario"))
        Dim saida = Path.Combine(Pasta, "a1-escolhido.pdf")
        assinador.AssinaPDF(CriaPdf("a1-escolha.pdf"), saida)
        Assert.Equal(Certificado("Teste Usuario").Thumbprint, Signatarios(saida).Single().Thumbprint)
    End Sub

    <Fact>
    Public Sub Entrada_inexistente_da_PDFException_e_nao_grava()
        Dim assinador As New AssinadorPDF(Certificado("Teste Usuario"))
        Dim saida = Path.Combine(Pasta, "a1-nada.pdf")
        ' The input path does not exist, so opening it must fail before any output is written: the
        ' same code is thrown and kept in CodigoUltimoErro, with the FileNotFoundException as
        ' inner exception.
        Dim ex = Assert.Throws(Of PDFException)(Sub() assinador.AssinaPDF(Path.Combine(Pasta, "nao-existe.pdf"), saida))
        Assert.Equal(PDFException.TipoErroPDF.AberturaDoArquivoPDF, ex.CodigoDeErro)
        Assert.Equal(PDFException.TipoErroPDF.AberturaDoArquivoPDF, assinador.CodigoUltimoErro)
        Assert.Equal("Erro na abertura do arquivo PDF.", ex.Message)
        Assert.IsType(Of FileNotFoundException)(ex.InnerException)
        Assert.False(File.Exists(saida))
    End Sub

End Class

Public Class AssinadorTestes

    Private ReadOnly dados As Byte() = Encoding.UTF8.GetBytes("documento")
    ''' <summary>
    ''' A SHA-1 digest is the input of AssinaHash, so signing a hash is checked apart from signing
    ''' data.
    ''' </summary>
    Private ReadOnly hash As Byte() = SHA1.Create().ComputeHash(dados)

    <Fact>
    Public Sub Assina_e_verifica_com_a_chave_do_certificado()
        Dim usuario = Certificado("Teste Usuario")
        Dim assinador As New Assinador(usuario)
        ' VB names ignore case, so Assinador here is the local variable and the verifying methods
        ' are reached through it; where no such variable is in scope, as further down, the same
        ' word names the class.
        Assert.True(Assinador.VerificaDadosAssinados(dados, assinador.AssinaDados(dados), usuario))
        Assert.True(Assinador.VerificaHashAssinado(hash, assinador.AssinaHash(hash), usuario))
        ' Data other than what was signed must give False rather than an exception.
        Assert.False(Assinador.VerificaDadosAssinados(Encoding.UTF8.GetBytes("outro"), assinador.AssinaDados(dados), usuario))
    End Sub

    <Fact>
    Public Sub Par_novo_e_conteiner_CSP_verificam_com_a_chave_publica()
        ' One signer with a freshly made key pair and one with a key kept in a named CSP
        ' container; each is checked against its own PublicParams.
        For Each assinador In {New Assinador(), New Assinador(Nothing, "assinador-livre-teste")}
            Assert.True(Assinador.VerificaDadosAssinados(dados, assinador.AssinaDados(dados), assinador.PublicParams))
            Assert.True(Assinador.VerificaHashAssinado(hash, assinador.AssinaHash(hash), assinador.PublicParams))
        Next
        Dim outro As New Assinador()
        ' A signature by one new Assinador fails against the key of another, so each New
        ' Assinador() gets its own key pair.
        Assert.False(Assinador.VerificaDadosAssinados(dados, outro.AssinaDados(dados), New Assinador().PublicParams))
    End Sub

    ' Attached and detached, without and with a CRL list, which the SignedData then holds.
    <Fact>
    Public Sub SignedData_anexado_e_separado_sem_e_com_CRL()
        Dim usuario = Certificado("Teste Usuario")
        Dim gerador As New X509V2CrlGenerator()
        gerador.SetIssuerDN(New X509Name("CN=AC Teste AssinadorLivre"))
        gerador.SetThisUpdate(DateTime.UtcNow)
        ' A CRL signed with a throwaway key; the test only checks that it is embedded, so its
        ' signature and issuer are never verified.
        Dim crl = gerador.Generate(New Asn1SignatureFactory("SHA256WITHRSA", DotNetUtilities.GetRsaKeyPair(New RSACryptoServiceProvider()).Private))
        For Each crls In {Nothing, New List(Of X509Crl) From {crl}}
            For Each desatachado In {False, True}
                Dim assinado = Assinador.AssinaDados(dados, desatachado, usuario, DateTime.Now, crls)
                ' In the detached case this ContentInfo supplies the signed content; in the
                ' attached case Decode replaces it with the embedded content, so the content check
                ' below holds there only if dados was really embedded.
                Dim cms As New SignedCms(New ContentInfo(dados), desatachado)
                cms.Decode(assinado)
                cms.CheckSignature(True)
                Assert.Equal(Sha256, cms.SignerInfos(0).DigestAlgorithm.Value)
                Assert.Equal(usuario.Thumbprint, cms.SignerInfos(0).Certificate.Thumbprint)
                Assert.Equal(dados, cms.ContentInfo.Content)
                ' With crls Nothing the expected list is empty, so no CRL may appear in the
                ' SignedData; otherwise exactly the generated CRL must.
                Assert.Equal(If(crls, New List(Of X509Crl)), New CmsSignedData(assinado).GetCrls("Collection").GetMatches(Nothing).Cast(Of X509Crl)())
            Next
        Next
    End Sub

End Class

Public Class CertHashTestes

    <Fact>
    Public Sub Hash_de_texto_bytes_arquivo_e_stream()
        ' The SHA-1 digest of the three ASCII bytes abc, in BitConverter's hyphenated hex, which
        ' all four overloads must give.
        Dim esperado = "A9-99-3E-36-47-06-81-6A-BA-3E-25-71-78-50-C2-6C-9C-D0-D8-9D"
        Dim arquivo = Path.Combine(Pasta, "abc.txt")
        File.WriteAllText(arquivo, "abc")
        Assert.Equal(esperado, BitConverter.ToString(CertHash.ObtemHash("abc", SHA1.Create())))
        Assert.Equal(esperado, BitConverter.ToString(CertHash.ObtemHash(Encoding.ASCII.GetBytes("abc"), SHA1.Create())))
        Assert.Equal(esperado, BitConverter.ToString(CertHash.ObtemHashDeArquivo(arquivo, SHA1.Create())))
        Assert.Equal(esperado, BitConverter.ToString(CertHash.ObtemHash(New MemoryStream(Encoding.ASCII.GetBytes("abc")), SHA1.Create())))
        ' ação has non-ASCII letters, so this shows that the string overload hashes the UTF-8
        ' bytes.
        Assert.Equal(SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes("ação")), CertHash.ObtemHash("ação", SHA1.Create()))
    End Sub

    ' A file read in several blocks, and an empty one, give the hash of all their bytes.
    <Fact>
    Public Sub Arquivo_grande_e_vazio()
        ' 300000 bytes take several reads of the file; 0 checks that an empty file gives the hash
        ' of no bytes instead of failing.
        For Each tamanho In {300000, 0}
            ' 251 is prime, so the pattern never repeats in step with a power-of-two block, and a
            ' block read twice or skipped changes the hash.
            Dim bytes = Enumerable.Range(0, tamanho).Select(Function(i) CByte(i Mod 251)).ToArray()
            Dim arquivo = Path.Combine(Pasta, "bloco" & tamanho & ".bin")
            File.WriteAllBytes(arquivo, bytes)
            Assert.Equal(SHA1.Create().ComputeHash(bytes), CertHash.ObtemHashDeArquivo(arquivo, SHA1.Create()))
        Next
    End Sub

End Class

Public Class GerenciadorCertStoreTestes

    ''' <summary>
    ''' Fails the test unless the action throws CertDigitalException, and returns the error code it
    ''' carries.
    ''' </summary>
    Private Function Codigo(acao As Action) As CertDigitalException.TipoErroCertDigital
        Return Assert.Throws(Of CertDigitalException)(acao).CodigoDeErro
    End Function

    <Fact>
    Public Sub Filtros_de_chave_nome_e_validade()
        ' No Responde wraps this call, so with these filters it must return the Teste Usuario
        ' certificate without opening any window.
        Dim achado = GerenciadorCertStore.ObtemCertificado(StoreName.My, True, True, "Teste Usuario", True, False, False, False, IntPtr.Zero)
        Assert.Equal("CN=Teste Usuario", achado.Subject)
        Assert.Equal(CertDigitalException.TipoErroCertDigital.SemCertificadosParaSelecao,
                     Codigo(Sub() GerenciadorCertStore.ObtemCertificado(StoreName.My, True, True, "Teste Semchave", False, False, False, True, IntPtr.Zero)))
        Assert.Equal(CertDigitalException.TipoErroCertDigital.SemCertificadosParaSelecao,
                     Codigo(Sub() GerenciadorCertStore.ObtemCertificado(StoreName.My, True, False, "Teste Intruso", False, False, False, False, IntPtr.Zero)))
        ' Differing from the previous call only in the fifth and last booleans, this gives
        ' CertificadoDigitalInvalido instead of SemCertificadosParaSelecao for the same name.
        Assert.Equal(CertDigitalException.TipoErroCertDigital.CertificadoDigitalInvalido,
                     Codigo(Sub() GerenciadorCertStore.ObtemCertificado(StoreName.My, True, False, "Teste Intruso", True, False, False, True, IntPtr.Zero)))
    End Sub

    <Fact>
    Public Sub Dialogo_escolhe_cancela_ou_recusa_invalido()
        Dim achado As X509Certificate2 = Nothing
        Responde(Sub() achado = GerenciadorCertStore.ObtemCertificado(StoreName.My, IntPtr.Zero), Escolhe("Teste Usuario"))
        Assert.Equal("CN=Teste Usuario", achado.Subject)
        ' The assertion runs inside the action so that Responde can cancel the window while the
        ' call waits on it; cancelling must raise CertificadoNaoSelecionado.
        Responde(Sub() Assert.Equal(CertDigitalException.TipoErroCertDigital.CertificadoNaoSelecionado,
                                    Codigo(Sub() GerenciadorCertStore.ObtemCertificado(StoreName.My, IntPtr.Zero))), Botao(DialogResult.Cancel))
        ' Choosing Teste Intruso in the dialog must be refused with CertificadoDigitalInvalido
        ' rather than returned.
        Responde(Sub() Assert.Equal(CertDigitalException.TipoErroCertDigital.CertificadoDigitalInvalido,
                                    Codigo(Sub() GerenciadorCertStore.ObtemCertificado(StoreName.My, IntPtr.Zero))), Escolhe("Teste Intruso"))
        ' The filters leave a single certificate, taken without the dialog, or none.
        Responde(Sub() achado = GerenciadorCertStore.ObtemCertificado(StoreName.My, IntPtr.Zero, True, True, "Usuario"))
        Assert.Equal("CN=Teste Usuario", achado.Subject)
        Responde(Sub() Assert.Equal(CertDigitalException.TipoErroCertDigital.SemCertificadosParaSelecao,
                                    Codigo(Sub() GerenciadorCertStore.ObtemCertificado(StoreName.My, IntPtr.Zero, True, True, "Semchave"))))
    End Sub

End Class

Public Class CertificadoTestes

    ' A certificate whose Subject has no common name is named by its whole Subject.
    <Fact>
    Public Sub Erros_de_certificado_sem_nome_comum()
        ' A throwaway key signs a self-signed version 1 certificate whose Subject holds only
        ' O=Orgao Teste, valid from a day ago to a day ahead.
        Dim par = DotNetUtilities.GetRsaKeyPair(New RSACryptoServiceProvider())
        Dim gerador As New X509V1CertificateGenerator()
        gerador.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.One)
        gerador.SetIssuerDN(New X509Name("O=Orgao Teste"))
        gerador.SetSubjectDN(New X509Name("O=Orgao Teste"))
        gerador.SetNotBefore(DateTime.UtcNow.AddDays(-1))
        gerador.SetNotAfter(DateTime.UtcNow.AddDays(1))
        gerador.SetPublicKey(par.Public)
        Dim semNome As New X509Certificate2(gerador.Generate(New Asn1SignatureFactory("SHA256WITHRSA", par.Private)).GetEncoded())
        ' Only the first entry, the heading, is checked: with no common name it names the
        ' certificate by its full Subject and ends in ': '.
        Assert.Equal("Erros no certificado 'O=Orgao Teste': ", Global.AssinadorLivre.Certificado.VerificaErros(semNome, False, True)(0))
    End Sub

    <Fact>
    Public Sub Certificado_autoassinado_de_2048_bits_com_SHA256()
        Dim arquivo = Path.Combine(Pasta, "autoassinado.cer")
        ' Writes a .cer, reopened below, and a .pfx protected by the password senha, valid from
        ' now for one year.
        Global.AssinadorLivre.Certificado.CriaCertificadoAutoAssinado("Teste Proprio", "proprio", arquivo, Path.Combine(Pasta, "autoassinado.pfx"), "senha", DateTime.Now, DateTime.Now.AddYears(1))
        Dim criado As New X509Certificate2(arquivo)
        Assert.Equal(2048, criado.PublicKey.Key.KeySize)
        ' 1.2.840.113549.1.1.11 is the OID of sha256WithRSAEncryption.
        Assert.Equal("1.2.840.113549.1.1.11", criado.SignatureAlgorithm.Value)
    End Sub

End Class

Public Class AnalisadorPDFTestes

    <Fact>
    Public Sub Maior_resolucao_de_arquivo_e_de_leitor_aberto()
        Dim x, y As Single
        ' CriaPdf writes 150 and 300 DPI into the JFIF headers of the two JPEGs, so the largest
        ' resolution is 300 on both axes.
        AnalisadorPDF.ObtemMaiorResolucaoImagem(CriaPdf("a5.pdf", 150, 300), x, y)
        Assert.Equal({300.0F, 300.0F}, {x, y})
        Dim leitor As New PdfReader(CriaPdf("a5-sem.pdf"))
        ' A PDF without images gives 0 on both axes; the reader passed in is opened and closed by
        ' the test.
        AnalisadorPDF.ObtemMaiorResolucaoImagem(leitor, x, y)
        leitor.Close()
        Assert.Equal({0.0F, 0.0F}, {x, y})
    End Sub

End Class

Public Class ExcecoesTestes

    <Fact>
    Public Sub Mensagens_das_excecoes()
        Assert.Equal("Arquivo inexistente.", New PDFException(PDFException.TipoErroPDF.ArquivoInexistente).Message)
        ' The detail follows the message after a space here, but after a line break for
        ' CertDigitalException below.
        Assert.Equal("Erro na gravação do arquivo PDF. disco cheio", New PDFException(PDFException.TipoErroPDF.GravacaoDoArquivoPDF, "disco cheio").Message)
        Assert.Equal("Nenhum certificado selecionado", New CertDigitalException(CertDigitalException.TipoErroCertDigital.CertificadoNaoSelecionado).Message)
        Assert.Equal("Não existe chave privada associada ao certificado." & vbCrLf & "detalhe",
                     New CertDigitalException(CertDigitalException.TipoErroCertDigital.CertificadoSemChavePrivada, "detalhe").Message)
    End Sub

End Class
