Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Pkcs
Imports Org.BouncyCastle.Cms

Public Class Assinador

    ''' <summary>
    ''' RSA key used by the instance signing methods; every constructor sets it or throws.
    ''' </summary>
    Protected signAlg As RSACryptoServiceProvider

    ''' <summary>
    ''' Passing False exports only the public modulus and exponent. That value is what the static
    ''' verification overloads taking RSAParameters expect.
    ''' </summary>
    Public ReadOnly Property PublicParams() As RSAParameters

        Get
            Return signAlg.ExportParameters(False)
        End Get

    End Property

    ''' <summary>
    ''' Creates a new key pair held only by this object.
    ''' </summary>
    Public Sub New()
        Try
            signAlg = New RSACryptoServiceProvider()
        Catch ex As Exception
            Throw New CertDigitalException("Erro ao gerar par de chaves padrão.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Tries to open an existing key in the named container of the named provider. PersistKeyInCsp
    ''' keeps the key stored in the container after this object is released.
    ''' </summary>
    Public Sub New(ByVal providerName As String, ByVal containerName As String)
        Dim csp As CspParameters = Nothing
        Try
            csp = New CspParameters(1, providerName, containerName)
            csp.Flags = CspProviderFlags.UseExistingKey
            signAlg = New RSACryptoServiceProvider(csp)
            signAlg.PersistKeyInCsp = True
        Catch ex1 As CryptographicException
            csp.Flags = CspProviderFlags.NoFlags
            signAlg = New RSACryptoServiceProvider(csp)
            signAlg.PersistKeyInCsp = True
        Catch ex As Exception
            Throw New CertDigitalException("Erro ao gerar/usar par de chaves no CSP.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The cast throws when the private key is not an RSACryptoServiceProvider. A missing private
    ''' key gives Nothing without throwing, which is why the explicit check follows.
    ''' </summary>
    Public Sub New(ByVal cert As X509Certificate2)
        Try
            signAlg = CType(cert.PrivateKey, RSACryptoServiceProvider)
        Catch ex As Exception
            Throw New CertDigitalException(CertDigitalException.TipoErroCertDigital.CertificadoSemChavePrivada)
        End Try
        If Me.signAlg Is Nothing Then
            Throw New CertDigitalException(CertDigitalException.TipoErroCertDigital.CertificadoSemChavePrivada)
        End If
    End Sub

    ''' <summary>
    ''' SignData computes the SHA-1 digest itself and then signs it. Use the matching
    ''' VerificaDadosAssinados to check the result.
    ''' </summary>
    Public Function AssinaDados(ByVal Dados() As Byte) As Byte()
        Try
            Return Me.signAlg.SignData(Dados, New SHA1CryptoServiceProvider)
        Catch ex As Exception
            Throw New CertDigitalException("Erro ao assinar dados.", ex)
        End Try
    End Function

    ''' <summary>
    ''' The input must already be a SHA-1 digest (20 bytes). The OID tells the provider which
    ''' algorithm the digest came from. Use VerificaHashAssinado to check the result.
    ''' </summary>
    Public Function AssinaHash(ByVal Hash() As Byte) As Byte()
        Try
            Return Me.signAlg.SignHash(Hash, CryptoConfig.MapNameToOID("SHA1"))
        Catch ex As Exception
            Throw New CertDigitalException("Erro ao assinar dados.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a CMS (PKCS#7) SignedData with a SHA-256 digest, a signing-time attribute taken from
    ''' DataHora, and the signer's whole certificate chain. With Desatachado True the content is not
    ''' embedded, and a verifier must supply the original bytes.
    ''' </summary>
    Public Shared Function AssinaDados(ByVal BufferParaAssinar() As Byte, ByVal Desatachado As Boolean, _
                                       ByVal Cert As System.Security.Cryptography.X509Certificates.X509Certificate2, _
                                       ByVal DataHora As System.DateTime, _
                                       Optional ByVal Crl As List(Of Org.BouncyCastle.X509.X509Crl) = Nothing _
                                       ) As Byte()

        Try
            Dim Signer As System.Security.Cryptography.Pkcs.CmsSigner
            Dim Pkcs9ST As Pkcs9SigningTime
            Dim Conteudo As ContentInfo = New ContentInfo(BufferParaAssinar)

            Pkcs9ST = New Pkcs9SigningTime(DataHora)
            Signer = New CmsSigner(Cert)
            Signer.SignedAttributes.Add(Pkcs9ST)
            Signer.IncludeOption = X509IncludeOption.WholeChain
            Signer.DigestAlgorithm = New System.Security.Cryptography.Oid(CryptoConfig.MapNameToOID("SHA256"))

            Dim cms As SignedCms
            ' With CRLs, BouncyCastle first builds a SignedData that only carries the CRLs. The
            ' .NET signer is then added on top of it, so the CRLs end up in the final encoding.
            If Not Crl Is Nothing Then
                Dim sdGen As CmsSignedDataGenerator
                Dim sd As CmsSignedData
                Dim crls As Org.BouncyCastle.X509.Store.IX509Store
                Dim signedbytes() As Byte

                sdGen = New CmsSignedDataGenerator
                crls = New CRLStore(Crl)
                sdGen.AddCrls(crls)
                ' No signer is added to sdGen, so this object holds the content (when attached)
                ' and the CRLs only. The second argument is True when the content should be
                ' encapsulated.
                sd = sdGen.Generate(New CmsProcessableByteArray(BufferParaAssinar), Not Desatachado)

                'Deslocar do objeto SignedData de BouncyCastle para o objeto SignedCms de .NET
                signedbytes = sd.GetEncoded("DER")
                cms = New SignedCms(Conteudo, Desatachado)
                cms.Decode(signedbytes) ' E sugerido que a importacao seja efetuada em duas etapas, para assegurar que o conteudo desatachado seja preservado.
            Else
                cms = New SignedCms(Conteudo, Desatachado)
            End If

            ' Computa assinatura de forma separada para reter certos atributos
            cms.ComputeSignature(Signer, False)

            ' Returns the DER encoding holding the signer added by ComputeSignature, plus the CRLs
            ' when a list was given.
            Return cms.Encode()
        Catch ex As Exception
            Throw New CertDigitalException("Erro ao assinar dados.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Adapter that hands the CRL list to BouncyCastle's generator. GetMatches returns the whole
    ''' list for any selector, so every CRL given is embedded.
    ''' </summary>
    Private Class CRLStore
        Implements Org.BouncyCastle.X509.Store.IX509Store

        Private crl As List(Of Org.BouncyCastle.X509.X509Crl)

        Public Function GetMatches(ByVal selector As Org.BouncyCastle.X509.Store.IX509Selector) As System.Collections.ICollection Implements Org.BouncyCastle.X509.Store.IX509Store.GetMatches
            Return crl
        End Function

        Public Sub New(ByVal CRLList As List(Of Org.BouncyCastle.X509.X509Crl))
            crl = CRLList
        End Sub
    End Class

    ''' <summary>
    ''' The new provider's own key is replaced by ImportParameters, so only the supplied public key
    ''' is used. The data is hashed with SHA-1, matching the instance AssinaDados. A non-matching
    ''' signature returns False, while errors are wrapped in CertDigitalException.
    ''' </summary>
    Public Shared Function VerificaDadosAssinados(ByVal Dados() As Byte, ByVal Assinatura() As Byte, ByVal pk As RSAParameters) As Boolean
        Dim Assinador As RSACryptoServiceProvider
        Try
            Assinador = New RSACryptoServiceProvider
            Assinador.ImportParameters(pk)
            Return Assinador.VerifyData(Dados, New SHA1CryptoServiceProvider, Assinatura)
        Catch ex As Exception
            Throw New CertDigitalException("Erro ao verificar dados.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Verifies with the certificate's public key. The cast fails when that key is not RSA, and the
    ''' failure is wrapped in CertDigitalException.
    ''' </summary>
    Public Shared Function VerificaDadosAssinados(ByVal Dados() As Byte, ByVal Assinatura() As Byte, ByVal Cert As X509Certificate2) As Boolean
        Dim Assinador As RSACryptoServiceProvider
        Try
            Assinador = CType(Cert.PublicKey.Key, RSACryptoServiceProvider)
            Return Assinador.VerifyData(Dados, New SHA1CryptoServiceProvider, Assinatura)
        Catch ex As Exception
            Throw New CertDigitalException("Erro ao verificar dados.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Checks a signature made by AssinaHash. The caller must pass the same SHA-1 digest that was
    ''' signed, not the original data.
    ''' </summary>
    Public Shared Function VerificaHashAssinado(ByVal Hash() As Byte, ByVal Assinatura() As Byte, ByVal pk As RSAParameters) As Boolean
        Dim Assinador As RSACryptoServiceProvider
        Try
            Assinador = New RSACryptoServiceProvider
            Assinador.ImportParameters(pk)
            Return Assinador.VerifyHash(Hash, CryptoConfig.MapNameToOID("SHA1"), Assinatura)
        Catch ex As Exception
            Throw New CertDigitalException("Erro ao verificar dados.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Same digest check as above, but taking the public key from the certificate. A non-RSA key
    ''' causes the wrapped exception.
    ''' </summary>
    Public Shared Function VerificaHashAssinado(ByVal Hash() As Byte, ByVal Assinatura() As Byte, ByVal Cert As X509Certificate2) As Boolean
        Dim Assinador As RSACryptoServiceProvider
        Try
            Assinador = CType(Cert.PublicKey.Key, RSACryptoServiceProvider)
            Return Assinador.VerifyHash(Hash, CryptoConfig.MapNameToOID("SHA1"), Assinatura)
        Catch ex As Exception
            Throw New CertDigitalException("Erro ao verificar dados.", ex)
        End Try
    End Function

End Class
