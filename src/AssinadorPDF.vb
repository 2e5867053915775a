Imports System.Security.Cryptography.X509Certificates
Imports iTextSharp.text.pdf.security
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Org.BouncyCastle.X509
Imports System.Collections.Generic
Imports Org.BouncyCastle.Asn1
Imports System.Security.Cryptography

''' <summary>
''' Signs PDF files with a detached CMS signature (RSA with SHA-256) through iTextSharp, and acts
''' itself as the external signature that iTextSharp calls back to produce the signature bytes. The
''' caller supplies the signing certificate through the constructor or SelecionaCertificadoDigital,
''' can set a visible appearance and a certification level, and then calls AssinaPDF. AssinaPDF
''' opens the input, creates a signing stamper, fills the appearance, converts the certificate chain
''' to BouncyCastle form and signs. Failures are rethrown as PDFException, the code is kept in
''' CodigoUltimoErro, and the output file is deleted if signing did not finish.
''' </summary>
<ComClass()> Public Class AssinadorPDF
    Inherits Assinador
    Implements IExternalSignature
    Private signCert As X509Certificate2
    Private signPage As Integer
    Private signRect As Rectangle
    Private signName As String
    Public Enum TipoGarantiaDaAssinatura
        AlteracoesNaoPermitidas = 1
        AlteracoesDeFormulario = 2
        AlteracoesDeFormularioEAnotacoes = 3
        PermiteAlteracoes = 0
    End Enum
    Public Enum TipoPosicaoAssinatura
        Invisivel = 0
        VisivelCabecalhoDaPagina = 1
        VisivelRodapeDaPagina = 2
        VisivelColocacaoLivre = 3
    End Enum

    ''' <summary>
    ''' The enum values 0 to 3 match iTextSharp's certification-level constants, so AssinaPDF
    ''' assigns them directly. The default of 0 leaves the document uncertified.
    ''' </summary>
    Private signGarantiaDaAssinatura As TipoGarantiaDaAssinatura = TipoGarantiaDaAssinatura.PermiteAlteracoes
    Public Property GarantiaDaAssinatura As TipoGarantiaDaAssinatura
        Get
            GarantiaDaAssinatura = signGarantiaDaAssinatura
        End Get
        Set(value As TipoGarantiaDaAssinatura)
            signGarantiaDaAssinatura = value
        End Set
    End Property
    Private signPosicaoAssinatura As TipoPosicaoAssinatura = TipoPosicaoAssinatura.Invisivel
    Public Enum TipoRepositorioCert
        My = StoreName.My
        AddressBook = StoreName.AddressBook
        AuthRoot = StoreName.AuthRoot
        CertificateAuthority = StoreName.CertificateAuthority
        Disallowed = StoreName.Disallowed
        TrustedPeople = StoreName.TrustedPeople
        TrustedPublisher = StoreName.TrustedPublisher
        Root = StoreName.Root
    End Enum
#Region "Gera Erro"
    ''' <summary>
    ''' This is set only by GeraErro and never cleared, so after a successful call it still holds
    ''' the code of an earlier failure.
    ''' </summary>
    Private nCodigoUltimoErro As PDFException.TipoErroPDF
    Public ReadOnly Property CodigoUltimoErro As PDFException.TipoErroPDF
        Get
            CodigoUltimoErro = nCodigoUltimoErro
        End Get
    End Property
    ''' <summary>
    ''' Both overloads record the code first and then always throw, so no code after a call to
    ''' either overload runs.
    ''' </summary>
    Private Sub GeraErro(ByVal CodigoErro As PDFException.TipoErroPDF, ByVal MensagemExtra As String)
        nCodigoUltimoErro = CodigoErro
        Throw New PDFException(CodigoErro, MensagemExtra)
    End Sub
    Private Sub GeraErro(ByVal CodigoErro As PDFException.TipoErroPDF, ByVal ex As Exception)
        nCodigoUltimoErro = CodigoErro
        Throw New PDFException(CodigoErro, ex)
    End Sub
#End Region
    Public Sub New(ByVal cert As X509Certificate2)
        MyBase.New(cert)
        signCert = cert
    End Sub
    ''' <summary>
    ''' signCert stays Nothing until SelecionaCertificadoDigital assigns it, and AssinaPDF needs it
    ''' to build the chain.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub AssinaturaVisivel(ByVal PosicaoAssinatura As TipoPosicaoAssinatura, Optional ByVal NomeDaAssinatura As String = "Assinatura", Optional ByVal Pagina As Integer = 1, Optional x As Single = 0, Optional y As Single = 0, Optional lx As Single = 100, Optional ly As Single = 100)
        ' The arguments are in centimetres and are turned into PDF points (72 per inch). For
        ' example, x = 2.54 gives 72 pt, and the default lx = 100 gives about 2834.6 pt.
        Dim xPt As Single = 72 * x / 2.54
        Dim yPt As Single = 72 * y / 2.54
        Dim lxPt As Single = 72 * lx / 2.54
        Dim lyPt As Single = 72 * ly / 2.54
        signPosicaoAssinatura = PosicaoAssinatura
        signName = NomeDaAssinatura
        ' The rectangle runs from the lower-left corner (x, y) to that corner plus the width and
        ' height.
        signRect = New Rectangle(xPt, yPt, xPt + lxPt, yPt + lyPt)
        signPage = Pagina
    End Sub
    Friend Function GetEncryptionAlgorithm() As String Implements IExternalSignature.GetEncryptionAlgorithm
        Return "RSA"
    End Function

    Friend Function GetHashAlgorithm() As String Implements IExternalSignature.GetHashAlgorithm
        Return "SHA-256"
    End Function

    ''' <summary>
    ''' iTextSharp calls this during SignDetached with the bytes to sign. It uses signAlg, which
    ''' SelecionaCertificadoDigital sets from the certificate's private key.
    ''' </summary>
    Friend Function Sign(ByVal message() As Byte) As Byte() Implements IExternalSignature.Sign
        Return signAlg.SignData(message, New SHA256CryptoServiceProvider)
    End Function

    Public Sub AssinaPDF(ByVal ArquivoDeEntrada As String, ByVal ArquivoDeSaida As String, Optional Motivo As String = "", Optional Local As String = "VELROVO")
        Dim sucesso As Boolean = False
        Dim reader As PdfReader = Nothing
        Dim destino As System.IO.StreamWriter = Nothing
        Dim stamper As PdfStamper
        Try
            Try
                reader = New PdfReader(ArquivoDeEntrada)
            Catch ex As Exception
                GeraErro(PDFException.TipoErroPDF.AberturaDoArquivoPDF, ex)
            End Try
            stamper = Nothing
            Try
                destino = New System.IO.StreamWriter(ArquivoDeSaida)
                ' This first tries append mode, which keeps earlier revisions and therefore any
                ' existing signatures valid.
                stamper = PdfStamper.CreateSignature(reader, destino.BaseStream, ControlChars.NullChar, Nothing, True)

            Catch ex As iTextSharp.text.DocumentException
                Try
                    ' If append mode fails with a DocumentException, a full rewrite is tried only
                    ' when the document has no signatures. The reader is reopened because the
                    ' failed attempt used the first one.
                    If reader.AcroFields.GetSignatureNames.Count > 0 Then
                        GeraErro(PDFException.TipoErroPDF.GravacaoDoArquivoPDF, "Em documento com assinaturas digitais prévias é obrigatório o uso de 'Append Mode'")
                    Else
                        reader.Close()
                        reader = New PdfReader(ArquivoDeEntrada)
                        stamper = PdfStamper.CreateSignature(reader, destino.BaseStream, ControlChars.NullChar, Nothing, False)
                    End If
                Catch ex2 As PDFException
                    ' This lets the PDFException raised just above pass through unchanged, rather
                    ' than being wrapped again by the general handler below.
                    Throw
                Catch ex3 As Exception
                    GeraErro(PDFException.TipoErroPDF.GravacaoDoArquivoPDF, ex3)
                End Try
            Catch ex As Exception
                GeraErro(PDFException.TipoErroPDF.GravacaoDoArquivoPDF, ex)
            End Try

            With stamper.SignatureAppearance
                .Reason = Motivo
                .Location = Local
                .SignDate = DateTime.Now
                If signPosicaoAssinatura = TipoPosicaoAssinatura.Invisivel Then
                    ' An invisible signature still needs a field, so it gets a zero-size rectangle
                    ' on page 1.
                    .SetVisibleSignature(New Rectangle(0, 0, 0, 0), 1, signName)
                Else
                    .SetVisibleSignature(signRect, signPage, signName)
                End If
                .CertificationLevel = signGarantiaDaAssinatura
            End With

            Dim X509Cadeia As X509Certificate2Collection
            X509Cadeia = Certificado.ObtemCadeiaDeCertificados(signCert)
            ' If no chain could be built, only the signing certificate is embedded.
            If X509Cadeia.Count = 0 Then X509Cadeia.Add(signCert)
            Dim Chain As New List(Of Org.BouncyCastle.X509.X509Certificate)()
            For Each CertDaCadeia As X509Certificate2 In X509Cadeia
                Dim DatCertificado() As Byte
                ' Each certificate is exported as DER and re-parsed, because MakeSignature expects
                ' BouncyCastle certificates.
                DatCertificado = CertDaCadeia.Export(X509ContentType.Cert)
                Dim asn1 As New Asn1InputStream(DatCertificado)
                Dim bc = New Org.BouncyCastle.X509.X509Certificate(Org.BouncyCastle.Asn1.X509.X509CertificateStructure.GetInstance(asn1.ReadObject()))
                Chain.Add(bc)
            Next
            Dim crlList As List(Of ICrlClient) = Nothing
            Dim tsc As ITSAClient = Nothing
            Dim ocsp As IOcspClient = Nothing
            Try
                ' There are no CRL, OCSP or timestamp clients. An estimated size of 0 lets
                ' iTextSharp choose the space it reserves for the signature. It calls back
                ' GetHashAlgorithm and Sign on this object.
                MakeSignature.SignDetached(stamper.SignatureAppearance, Me, Chain, crlList, ocsp, tsc, 0, CryptoStandard.CMS)
            Catch ex As Exception
                GeraErro(PDFException.TipoErroPDF.AssinaturaDoArquivoPDF, ex)

            End Try
            ' This is reached only after signing succeeds. The Finally block uses it to decide
            ' whether to delete the output.
            sucesso = True
        Finally
            Try
                ' The stream is closed before the possible delete, because the file could not be
                ' removed while it is still open. The empty Catch also covers the case where
                ' destino was never created.
                destino.Close()
            Catch
            End Try
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
            Try
                If sucesso = False Then
                    If My.Computer.FileSystem.FileExists(ArquivoDeSaida) Then
                        My.Computer.FileSystem.DeleteFile(ArquivoDeSaida)
                    End If
                End If
            Catch
            End Try
        End Try
    End Sub

    Public Sub SelecionaCertificadoDigital(ByVal Handle As IntPtr, Optional RepositorioCert As TipoRepositorioCert = TipoRepositorioCert.My, Optional SelecionaUnico As Boolean = False)
        signCert = GerenciadorCertStore.ObtemCertificado(RepositorioCert, Handle, SelecionaUnico, False, "")
        ' The key is cast to RSACryptoServiceProvider, which matches the "RSA" reported by
        ' GetEncryptionAlgorithm.
        signAlg = CType(signCert.PrivateKey, RSACryptoServiceProvider)
    End Sub

End Class
