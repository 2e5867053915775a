Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.security
Imports iTextSharp.text
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.Asn1
Imports System.IO

Public Class AssinadorMobileID

    Private certificate As X509Certificate2

    'used for sync call
    <DllImport("kernel32.dll")> _
    Private Shared Sub Sleep(dwMilliseconds As Integer)
    End Sub

    Sub New(ByVal cert As X509Certificate2)
        Me.certificate = cert
    End Sub

    Public Function AssinaDados(ByVal Dados() As Byte, mobileID As String) As Byte()
        Try
            Dim SHA256 = New System.Security.Cryptography.SHA256CryptoServiceProvider()
            Dim ByteHash As Byte() = SHA256.ComputeHash(Dados)
            Dim StringHash As String = Convert.ToBase64String(ByteHash)
            Dim resposta = ApiMobileId.ApiMobileId.assinar(StringHash, mobileID)
            ' The dialog is modal, so polling and its time window start only after the user
            ' dismisses it.
            MessageBox.Show("Requisição: " + resposta.VerificationCode)


            ' 30 polls with a one-second pause between them, about 29 seconds of waiting; no pause
            ' follows the last poll.
            Dim tries As Integer = 30 'quer dizer 30 tentativas
            Try
                For i As Integer = 1 To tries
                    Dim result = Plugin.ServicesPlugin.Instance.IsDoneRsa(resposta.RequestCode)
                    If result.RequestStatus.ToLower().Equals("ok") Then
                        ' Only the first returned signature is used.
                        Return Convert.FromBase64String(result.IdArray(0).Signature)
                    Else
                        If i < tries Then
                            'lets wait for our FIDO result
                            Sleep(1000) '1 segundo
                        Else
                            MessageBox.Show("Número de tentativas excedidos")
                            'se der mobile time out não entra aqui e sim cai no catch
                        End If
                    End If
                Next
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try

            Return Nothing

        Catch ex As Exception
            Throw New CertDigitalException("Erro ao assinar dados.", ex)
        End Try
    End Function

    Public Function AssinaDadosLote(ByVal ListHash As List(Of String), mobileID As String) As List(Of Byte())
        Try
            'esta parte do hash fica no fonte que chama

            Dim resposta = ApiMobileId.ApiMobileId.assinarLote(ListHash, mobileID)
            MessageBox.Show("Requisição: " + resposta.VerificationCode)


            Dim tries As Integer = 30 'quer dizer 30 tentativas
            Try
                For i As Integer = 1 To tries
                    Dim result = Plugin.ServicesPlugin.Instance.IsDoneRsa(resposta.RequestCode)
                    If result.RequestStatus.ToLower().Equals("ok") Then

                        'The list (although in the same order as the original list) is not directly proportional to the original list (you should use the ID in "Identification" to identify each hash).

                        Dim retorno As New List(Of Byte())

                        ' The result size follows what the service returns, not the number of
                        ' hashes sent.
                        For j As Integer = 0 To result.IdArray.Count - 1
                            retorno.Add(Convert.FromBase64String(result.IdArray(j).Signature))
                        Next

                        Return retorno

                    Else
                        If i < tries Then
                            'lets wait for our FIDO result
                            Sleep(1000) '1 segundo
                        Else
                            MessageBox.Show("Número de tentativas excedidos")
                            'se der mobile time out não entra aqui e sim cai no catch
                        End If
                    End If
                Next
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try

            Return Nothing

        Catch ex As Exception
            Throw New CertDigitalException("Erro ao assinar dados.", ex)
        End Try
    End Function

End Class

''' <summary>
''' Classe para assinatura digital de arquivos PDF
''' </summary>
<ComClass()>
Public Class AssinadorPDFMobileID
    Inherits AssinadorMobileID
    Implements IExternalSignature
    Private mobileIDGlobal As String
    ''' <summary>
    ''' Batch progress lives in shared fields so that separate instances across the two passes see
    ''' the same lists.
    ''' </summary>
    Public Shared mobileIDGlobalArray As New List(Of String)
    Public Shared isLote As Boolean
    Public Shared PrimeiroFor As Boolean
    Public Shared iDoLote As Int32
    Public Shared sapList As New List(Of PdfSignatureAppearance)
    Public Shared ResultList As New List(Of Byte())
    Public Shared Finalizado As Boolean
    Public Shared BCCertChainCopy As New List(Of Org.BouncyCastle.X509.X509Certificate)
    Public Shared foutList As New List(Of StreamWriter)

    ' Relação dos posicionamentos possíveis para a assinatura no PDF
    Public Enum TipoPosicaoAssinatura
        Invisivel = 0
        VisivelCabecalhoDaPagina = 1
        VisivelRodapeDaPagina = 2
        VisivelColocacaoLivre = 3
    End Enum

    ' Tipo de garantia da assinatura (relaciona tipos suportados)
    Public Enum TipoGarantiaDaAssinatura
        ' A assinatura é totalmente rígida. Qualquer alteração no documento quebrará a assinatura
        AlteracoesNaoPermitidas = 1
        ' Apenas mudanças no preenchimento de formulário são permitidas
        AlteracoesDeFormulario = 2
        ' Apenas mudanças no preenchimento de formulário e anotações são permitidas
        AlteracoesDeFormularioEAnotacoes = 3
        ' Permitem-se alterações no arquivo. Continua aceitando assinaturas subsequentes
        PermiteAlteracoes = 0
    End Enum

    ' Relação de repositórios de certificados do Windows
    Public Enum TipoRepositorioCert
        ''' <summary>
        ''' Values equal System.Security.Cryptography.X509Certificates.StoreName because
        ''' SelecionaCertificadoDigital casts them directly.
        ''' </summary>
        My = StoreName.My
        AddressBook = StoreName.AddressBook
        AuthRoot = StoreName.AuthRoot
        CertificateAuthority = StoreName.CertificateAuthority
        Disallowed = StoreName.Disallowed
        TrustedPeople = StoreName.TrustedPeople
        TrustedPublisher = StoreName.TrustedPublisher
        Root = StoreName.Root
    End Enum

    ' Variáveis de instância necessárias para o processo de assinatura

    ' Certificado do assinante
    Private signCert As X509Certificate2
    ' Posição da assinatura no documento
    Private signPage As Integer
    Private signRect As Rectangle
    Private signName As String
    ' Garantia da assinatura introduzida no documento PDF - default é permitir alterações
    Private signGarantiaDaAssinatura As TipoGarantiaDaAssinatura = TipoGarantiaDaAssinatura.PermiteAlteracoes
    ' Posicionamento da assinatura visível no documento PDF - default é a posição invisível
    Private signPosicaoAssinatura As TipoPosicaoAssinatura = TipoPosicaoAssinatura.Invisivel
    ' Código do último erro (relaciona tipos de erro do PDFException)
    Private nCodigoUltimoErro As PDFException.TipoErroPDF

    Public ReadOnly Property CodigoUltimoErro() As PDFException.TipoErroPDF
        Get
            Return nCodigoUltimoErro
        End Get
    End Property

    ''' <summary>
    ''' The code is recorded before throwing so CodigoUltimoErro still reports it after the caller
    ''' catches the exception.
    ''' </summary>
    Private Sub GeraErro(ByVal CodigoErro As PDFException.TipoErroPDF, ByVal MensagemExtra As String)
        nCodigoUltimoErro = CodigoErro
        Throw New PDFException(CodigoErro, MensagemExtra)
    End Sub

    Private Sub GeraErro(ByVal CodigoErro As PDFException.TipoErroPDF, ByVal ex As Exception)
        nCodigoUltimoErro = CodigoErro
        Throw New PDFException(CodigoErro, ex)
    End Sub

    ''' <summary>
    ''' Propriedade que informa e configura qual o tipo de garantia se aplica neste documento.
    ''' </summary>
    Public Property GarantiaDaAssinatura() As TipoGarantiaDaAssinatura
        Get
            Return signGarantiaDaAssinatura
        End Get
        Set(ByVal value As TipoGarantiaDaAssinatura)
            signGarantiaDaAssinatura = value
        End Set
    End Property


    Sub New(ByVal cert As X509Certificate2)
        MyBase.New(cert)
        signCert = cert
    End Sub

    Sub AssinaturaVisivel(ByVal PosicaoAssinatura As TipoPosicaoAssinatura, Optional ByVal NomeDaAssinatura As String = "Assinatura", Optional ByVal Pagina As Integer = 1, Optional ByVal x As Single = 0, Optional ByVal y As Single = 0, Optional ByVal lx As Single = 100, Optional ByVal ly As Single = 100)
        ' Contabiliza posição em polegadas
        Dim rect_x As Single = 72 * x / 2.54
        Dim rect_y As Single = 72 * y / 2.54
        ' Contabiliza tamanho em polegadas
        Dim rect_lx As Single = 72 * lx / 2.54
        Dim rect_ly As Single = 72 * ly / 2.54

        ' Guarda os parâmetros da assinatura visível
        signPosicaoAssinatura = PosicaoAssinatura
        signName = NomeDaAssinatura
        signRect = New Rectangle(rect_x, rect_y, rect_x + rect_lx, rect_y + rect_ly)
        signPage = Pagina
    End Sub

    ' Interface IExternalSignature consiste em três partes:
    ' 1. Informe qual a criptografia utilizada ("RSA")
    Friend Function GetEncryptionAlgorithm() As String Implements IExternalSignature.GetEncryptionAlgorithm
        Return "RSA"
    End Function

    '
    ' 2. Informe qual o algoritmo de hash utilizado ("SHA-256")
    ' 
    Friend Function GetHashAlgorithm() As String Implements IExternalSignature.GetHashAlgorithm
        Return "SHA-256"
    End Function


    ''' <summary>
    ''' Hashes the same way as AssinaDados so batch entries match the single-document path. Always
    ''' returns True.
    ''' </summary>
    Function PreencheArray(ByVal message() As Byte, ByVal sap As PdfSignatureAppearance) As Boolean
        Dim SHA256 = New System.Security.Cryptography.SHA256CryptoServiceProvider()
        Dim ByteHash As Byte() = SHA256.ComputeHash(message)
        Dim StringHash As String = Convert.ToBase64String(ByteHash)
        mobileIDGlobalArray.Add(StringHash)
        sapList.Add(sap)
        Return True
    End Function

    Function PegaArray(ByVal iDoLote As Int32) As Byte()
        Return ResultList(iDoLote)
    End Function

    '
    ' 3. Como resultado, a interface exige o retorno da assinatura (formato PKCS#1) dos dados informados
    '
    Friend Function Sign(ByVal message() As Byte) As Byte() Implements IExternalSignature.Sign
        ' Depends on AssinaPDF having set mobileIDGlobal before signing starts.
        Return AssinaDados(message, mobileIDGlobal)
    End Function

    '
    ' Rotina de assinatura de documento PDF:
    ' Utiliza as configurações envolvidas via objetos, caso existam
    '
    Sub AssinaPDF(ByVal ArquivoDeEntrada As String, _
                  ByVal ArquivoDeSaida As String, _
                  Optional ByVal Motivo As String = "", _
                  Optional ByVal Local As String = "VELROVO", Optional ByVal mobileID As String = "")
        Dim sap As PdfSignatureAppearance = Nothing
        Dim assinou As Boolean = False
        Dim reader As PdfReader = Nothing
        Dim fout As StreamWriter = Nothing
        mobileIDGlobal = mobileID
        Dim chain As New List(Of Org.BouncyCastle.X509.X509Certificate)
        ' In the second batch pass PrimeiroFor is False, so no reader is opened, sap stays Nothing
        ' and chain stays empty; everything then comes from the shared lists filled in the first
        ' pass.
        If PrimeiroFor Then
            Try
                Try
                    ' Abre o arquivo a ser assinado
                    reader = New PdfReader(ArquivoDeEntrada)
                Catch ex As Exception
                    GeraErro(PDFException.TipoErroPDF.AberturaDoArquivoPDF, ex)
                End Try

                Dim stp As PdfStamper = Nothing
                Try
                    ' Acrescenta uma entrada para verificação de assinaturas posteriores
                    ' utilizando prerrogativa da versão 1.6 do Acrobat Reader
                    fout = New StreamWriter(ArquivoDeSaida)
                    ' The writer is kept in the shared list rather than closed here, so the second
                    ' pass can still flush it after the signature is written.
                    foutList.Add(fout)
                    ' Indexing by iDoLote only reaches the writer just added if iDoLote equals the
                    ' number of earlier entries, so the caller must count from 0 in step with
                    ' these calls.
                    stp = PdfStamper.CreateSignature(reader, foutList(iDoLote).BaseStream, vbNullChar, Nothing, True)
                    'True = Append mode

                Catch ec As DocumentException
                    Try
                        If reader.AcroFields.GetSignatureNames.Count > 0 Then
                            ' Para documento com assinaturas prévias é obrigatório o uso de 'Append Mode'
                            GeraErro(PDFException.TipoErroPDF.GravacaoDoArquivoPDF, "Em documento com assinaturas digitais prévias é obrigatório o uso de 'Append Mode'")
                        End If
                        ' Encerra o PDFReader
                        reader.Close()
                        ' Abre novamente o PDFReader para ser utilizado no gerador de assinaturas
                        reader = New PdfReader(ArquivoDeEntrada)

                        ' Acrescenta uma entrada para verificação de assinaturas posteriores
                        ' utilizando prerrogativa da versão 1.6 do Acrobat Reader
                        stp = PdfStamper.CreateSignature(reader, foutList(iDoLote).BaseStream, vbNullChar, Nothing, False)
                    Catch ex As PDFException
                        ' Rethrown unchanged so the error code set by GeraErro is not replaced by
                        ' the generic handler below.
                        Throw
                    Catch ex As Exception
                        GeraErro(PDFException.TipoErroPDF.GravacaoDoArquivoPDF, ex)
                    End Try
                Catch ex As Exception
                    GeraErro(PDFException.TipoErroPDF.GravacaoDoArquivoPDF, ex)
                End Try
                sap = stp.SignatureAppearance

                ' Acrescenta as entradas obrigatórias para aderência de assinatura
                sap.Reason = Motivo
                sap.Location = Local

                ' Sempre guarda a data/hora desta assinatura
                sap.SignDate = DateTime.Now

                ' A zero-size rectangle makes the field invisible; a visible position uses the
                ' stored rectangle and page.
                If signPosicaoAssinatura = TipoPosicaoAssinatura.Invisivel Then
                    sap.SetVisibleSignature(New Rectangle(0, 0, 0, 0), 1, signName)
                Else
                    sap.SetVisibleSignature(signRect, signPage, signName)
                End If

                ' The enum values equal iText's certification levels: 0 not certified, 1 no
                ' changes, 2 form filling, 3 form filling and annotations.
                sap.CertificationLevel = signGarantiaDaAssinatura

                'A variável certificates retorna apenas um certificado na instalação normal do certificado e todos os certificados no lote. Coloca o chain storeado no bouncy

                'pega a cadeia de certificados para validação
                Dim certificates As X509Certificate2Collection = Certificado.ObtemCadeiaDeCertificados(signCert)
                'Adiciona o próprio, caso não exista.
                If certificates.Count = 0 Then
                    certificates.Add(signCert)
                End If

                'BouncyCastle JAVA x C# http://www.bouncycastle.org/csharp/ lista com a cadeia de certificados
                For Each cert As X509Certificate2 In certificates

                    'Importando certificados com a BouncyCastle
                    Dim RawCert = cert.Export(X509ContentType.Cert)
                    Dim asn1 As Asn1InputStream = New Asn1InputStream(RawCert)
                    Dim oneCert As New Org.BouncyCastle.X509.X509Certificate(Org.BouncyCastle.Asn1.X509.X509CertificateStructure.GetInstance(asn1.ReadObject()))
                    chain.Add(oneCert)

                Next

                ' Only the first document's chain is kept, so every document in the batch is
                ' embedded with that chain in the second pass.
                If isLote And iDoLote = 0 Then
                    BCCertChainCopy = chain
                End If
            Catch ex As PDFException
                Throw
            Catch ex As Exception
                GeraErro(PDFException.TipoErroPDF.AssinaturaDoArquivoPDF, ex)
            End Try
        End If
        Try
            Try

                If isLote And PrimeiroFor Then '1a execução é especial
                    'Colocando o certificado
                    sap.Certificate = chain(0)

                    Dim dic2 As New PdfSignature(PdfName.ADOBE_PPKLITE, PdfName.ADBE_PKCS7_DETACHED)
                    dic2.Reason = sap.Reason
                    dic2.Location = sap.Location
                    dic2.SignatureCreator = sap.SignatureCreator
                    dic2.Contact = sap.Contact
                    dic2.Date = New PdfDate(sap.SignDate) 'tem de preencher data para CMS
                    sap.CryptoDictionary = dic2

                    Dim exc As New Dictionary(Of PdfName, Int32)
                    'Reserva 8k em bytes * 2 (caracteres para os bytes em hexadecimal)
                    exc.Add(PdfName.CONTENTS, (8 * 1024 * 2) + 4)
                    ' PreClose fixes the byte ranges; the appearance stays open in sapList until
                    ' the second pass closes it with the signature.
                    sap.PreClose(exc)

                    Dim s As Stream = Nothing
                    Dim digest() As Byte = Nothing
                    Dim sgn As PdfPKCS7 = Nothing

                    'Pegando resumo do PDF para assinar
                    s = sap.GetRangeStream()
                    sgn = New PdfPKCS7(Nothing, chain, GetHashAlgorithm, False)
                    digest = iTextSharp.text.pdf.security.DigestAlgorithms.Digest(s, GetHashAlgorithm)

                    ' These authenticated attribute bytes are what the service signs;
                    ' PreencheArray hashes them with SHA-256 before queueing.
                    Dim extSig As Byte() = sgn.getAuthenticatedAttributeBytes(digest, Nothing, Nothing, CryptoStandard.CMS)

                    'Preenchendo Array para assinar
                    PreencheArray(extSig, sap)
                ElseIf isLote Then
                    If iDoLote = 0 Then
                        ' The single batch request is sent only at index 0 of the second pass, so
                        ' every document must have finished its first pass by then. If polling
                        ' gives up, ResultList is Nothing and PegaArray fails, which is reported
                        ' as AssinaturaDoArquivoPDF.
                        ResultList = AssinaDadosLote(mobileIDGlobalArray, mobileIDGlobal)
                    End If

                    Dim sgn As New PdfPKCS7(Nothing, BCCertChainCopy, GetHashAlgorithm, False)
                    sgn.SetExternalDigest(PegaArray(iDoLote), Nothing, GetEncryptionAlgorithm())
                    ' The digest must come from the same range stream used for the authenticated
                    ' attributes, or the embedded signature will not verify.
                    Dim digest = DigestAlgorithms.Digest(sapList(iDoLote).GetRangeStream(), GetHashAlgorithm())

                    Dim sh As Byte() = sgn.GetEncodedPKCS7(digest, Nothing, Nothing, Nothing, CryptoStandard.CMS)

                    'Ajustando o tamanho e validando
                    If 8192 < sh.Length Then
                        Throw New IOException("Not enough space")
                    End If
                    ' A VB array bound is the upper index, so this holds 8193 bytes; written as
                    ' hex that is 16386 characters plus the two string delimiters, exactly the
                    ' 16388 reserved by PreClose. Unused trailing bytes stay zero.
                    Dim sh2(8192) As Byte
                    System.Array.Copy(sh, 0, sh2, 0, sh.Length)

                    Dim dic As New PdfDictionary
                    dic.Put(PdfName.CONTENTS, New PdfString(sh2).SetHexWriting(True))
                    sapList(iDoLote).Close(dic)

                Else

                    ' iText calls Sign, which blocks while polling the service; an estimated size
                    ' of 0 leaves the reserved space to iText.
                    MakeSignature.SignDetached(sap, Me, chain, Nothing, Nothing, Nothing, 0, CryptoStandard.CMS)

                End If

            Catch ex As Exception
                GeraErro(PDFException.TipoErroPDF.AssinaturaDoArquivoPDF, ex)
            End Try

            assinou = True
        Finally
            Try
                If (isLote And Not PrimeiroFor) And Not foutList(iDoLote).BaseStream Is Nothing Then
                    foutList(iDoLote).Flush()
                ElseIf Not isLote Then
                    foutList(iDoLote).Flush()
                    foutList(iDoLote).Close()
                End If
            Catch
            End Try

            If Not reader Is Nothing Then
                ' No término, sempre encerra o PDFReader se ele foi aberto
                Try
                    If (isLote And Not PrimeiroFor) Then 'Finaliza depois que acabar de assinar todos
                        reader.Close()
                    ElseIf Not isLote Then
                        reader.Close()
                    End If
                Catch
                End Try
            End If
            ' Limpeza final em caso de erros
            Try
                ' In batch mode the shared lists are cleared only when the caller sets Finalizado;
                ' otherwise they keep their entries and the next batch's indices no longer start
                ' at 0.
                If (Finalizado Or Not isLote) Then

                    foutList.Clear()
                    mobileIDGlobalArray.Clear()
                    sapList.Clear()
                    ResultList.Clear()

                End If

                If (Not assinou AndAlso My.Computer.FileSystem.FileExists(ArquivoDeSaida)) Or (PrimeiroFor And isLote) Then
                    My.Computer.FileSystem.DeleteFile(ArquivoDeSaida)
                End If
            Catch
            End Try
        End Try

    End Sub

    Sub SelecionaCertificadoDigital(ByVal Handle As IntPtr, Optional ByVal RepositorioCert As TipoRepositorioCert = TipoRepositorioCert.My, Optional ByVal SelecionaUnico As Boolean = False)
        signCert = GerenciadorCertStore.ObtemCertificado(CType(RepositorioCert, StoreName), Handle, SelecionaUnico, False, "")
    End Sub

End Class
