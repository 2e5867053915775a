' Checks X.509 certificates and their chains, turns chain status flags into Portuguese messages,
' and creates self-signed RSA certificates with BouncyCastle. The VerificaErros overloads build an
' X509Chain under a chosen revocation policy. When the build fails, GeraListaErros gathers
' per-certificate and chain-level messages through MensagemErroCertificado. The ICP-Brasil checks
' treat any element whose Subject equals its Issuer as a root and compare that subject against
' numbered resource strings. CriaCertificadoAutoAssinado draws its RNG seeds from BytesAleatorios
' and writes a DER certificate and/or a password-protected PKCS#12 file.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

Class Certificado

    ''' <summary>
    ''' Select Case matches whole enum values only, so a status carrying several flags at once, or
    ''' any flag not listed, returns MensagemPadrao. NoError yields an empty string rather than a
    ''' message.
    ''' </summary>
    Public Shared Function MensagemErroCertificado(Status As X509ChainStatusFlags, Optional ByVal MensagemPadrao As String = "Erro não especificado.") As String
        Select Case Status
            Case X509ChainStatusFlags.NoError : Return ""

            Case X509ChainStatusFlags.NotTimeValid : Return "Cadeia de certificação com algum valor de data e hora inválidos."

            Case X509ChainStatusFlags.NotTimeNested : Return "Certificado possui informação inconsistente de período de validade com relação a autoridade que o emitiu."

            Case X509ChainStatusFlags.Revoked : Return "Certificado consta como revogado."

            Case X509ChainStatusFlags.NotSignatureValid : Return "Cadeia de certificação inválida devido a erro na assinatura do certificado digital."

            Case X509ChainStatusFlags.NotValidForUsage : Return "Chave inválida para o propósito que foi utilizada."

            Case X509ChainStatusFlags.UntrustedRoot : Return "O certificado raiz não é confiável."

            Case X509ChainStatusFlags.RevocationStatusUnknown : Return "Não é possível verificar a revogação do certificado digital."

            Case X509ChainStatusFlags.Cyclic : Return "Erro na construção da cadeia de certificação."

            Case X509ChainStatusFlags.InvalidExtension : Return "Extensão inválida identificada na cadeia de certificação."

            Case X509ChainStatusFlags.InvalidPolicyConstraints : Return "Políticas de constrição invalidam a cadeia de certificação."

            Case X509ChainStatusFlags.InvalidBasicConstraints : Return "Constrições básicas invalidam a cadeia de certificação."

            Case X509ChainStatusFlags.InvalidNameConstraints : Return "Constrições de nome invalidam a cadeia de certificação."

            Case X509ChainStatusFlags.HasNotSupportedNameConstraint : Return "Certificado possui constante de nome não suportada ou não possui constante de nome."

            Case X509ChainStatusFlags.HasNotDefinedNameConstraint : Return "Certificado possui uma constante de nome indefinida."

            Case X509ChainStatusFlags.HasNotPermittedNameConstraint : Return "Certificado tem uma constrição de nome sem permissão."

            Case X509ChainStatusFlags.HasExcludedNameConstraint : Return "Cadeia de certificação é invalida porque o certificado possui uma constrição de nome excluída."

            Case X509ChainStatusFlags.PartialChain : Return "Cadeia de certificação não pode ser construída até sua raiz."

            Case X509ChainStatusFlags.CtlNotTimeValid : Return "A lista de confiança do certificado não é valida por causa de um valor inválido de data e hora."

            Case X509ChainStatusFlags.CtlNotSignatureValid : Return "A lista de confiança do certificado possui assinatura inválida."

            Case X509ChainStatusFlags.CtlNotValidForUsage : Return "A lista de confiança do certificado não é valida para este uso."

            Case X509ChainStatusFlags.OfflineRevocation : Return "A lista de revogação não se encontra disponível para realização da validação do certificado."

            Case X509ChainStatusFlags.NoIssuanceChainPolicy : Return "O certificado não possui uma extensão de política de certificação exigida."

            Case Else : Return MensagemPadrao
        End Select
    End Function

    Public Shared Function GeraListaErros(Chain As X509Chain, IgnoraVerificacaoRevogacaoIndisponivel As Boolean) As List(Of String)

        Return GeraListaErros(Chain, IgnoraVerificacaoRevogacaoIndisponivel, False)

    End Function

    Public Shared Function GeraListaErros(Chain As X509Chain) As List(Of String)

        Return GeraListaErros(Chain, False)

    End Function

    ''' <summary>
    ''' Returns an empty list when nothing is reported. It never returns Nothing; turning an empty
    ''' list into Nothing is left to VerificaErros.
    ''' </summary>
    Public Shared Function GeraListaErros(Chain As X509Chain, IgnoraVerificacaoRevogacaoIndisponivel As Boolean, AceitaSomenteCertificadoICPBrasil As Boolean) As List(Of String)

        Dim ListaDeErros As New List(Of String)
        Dim EncontrouCadeiaDeCertificacao As Boolean = False
        Dim Cont As Integer
        Dim ICPBrasilOk As Boolean = False

        ' Verificando a existência de erros nos certificados individuais
        Dim ChainElement As X509ChainElement
        Dim ElementStatus, chainStatus As X509ChainStatus
        For Each ChainElement In Chain.ChainElements
            If ChainElement.ChainElementStatus.Length > 0 Then
                ' Existem erros para este elemento do certificado
                Cont = 0
                For Each ElementStatus In ChainElement.ChainElementStatus
                    ' When IgnoraVerificacaoRevogacaoIndisponivel is set, only the two "revocation
                    ' could not be checked" statuses are skipped. An actual Revoked status is
                    ' still reported.
                    If Not IgnoraVerificacaoRevogacaoIndisponivel OrElse (ElementStatus.Status <> X509ChainStatusFlags.RevocationStatusUnknown AndAlso ElementStatus.Status <> X509ChainStatusFlags.OfflineRevocation) Then
                        ' The header naming the certificate is added only before that element's
                        ' first reported status, so an element whose statuses were all skipped
                        ' leaves no orphan header.
                        If Cont = 0 Then ListaDeErros.Add("Erros no certificado '" & Certificado.ObtemNomeDonoCertificado(ChainElement.Certificate, True) & "': ")
                        Cont += 1
                        ' StatusInformation is passed as the fallback, so flags without a mapped
                        ' message show the platform's own status text.
                        ListaDeErros.Add("  " & Cont.ToString & ") " & Certificado.MensagemErroCertificado(ElementStatus.Status, ElementStatus.StatusInformation))
                    End If
                Next
            End If

            ' A self-signed element counts as a chain root. Once a root matches an ICP-Brasil
            ' subject, later roots are no longer examined.
            If AceitaSomenteCertificadoICPBrasil AndAlso Not ICPBrasilOk AndAlso ChainElement.Certificate.Subject = ChainElement.Certificate.Issuer Then
                EncontrouCadeiaDeCertificacao = True
                If Certificado.VerificaICPBrasilSubject(ChainElement.Certificate.Subject) Then
                    ICPBrasilOk = True
                End If
            End If
        Next

        ' Two different messages are used here. One means no self-signed root was found in the
        ' chain at all. The other means a root was found, but none of the roots matched.
        If AceitaSomenteCertificadoICPBrasil AndAlso Not ICPBrasilOk Then
            If Not EncontrouCadeiaDeCertificacao Then
                ' Retorna erro de cadeia de certificação não descoberta
                ListaDeErros.Add(My.Resources.MensagemErroCadeiaICPBrasilNaoCriada)
            Else
                ' Retorna erro de cadeia de certificação não reconhecida
                ListaDeErros.Add(My.Resources.MensagemErroCadeiaNaoICPBrasil)
            End If
        End If

        ' Chain-level statuses are listed only when the per-element pass and the ICP-Brasil check
        ' added nothing, which keeps the same failure from being reported twice.
        If ListaDeErros.Count = 0 AndAlso Chain.ChainStatus.Length > 0 Then
            ' Existem erros na cadeia de certificação
            Cont = 0
            For Each chainStatus In Chain.ChainStatus
                ' Uses the same skip rule as the element loop, written with non-short-circuit
                ' And/Or; both sides are plain comparisons, so the result is the same.
                If IgnoraVerificacaoRevogacaoIndisponivel And (chainStatus.Status = X509ChainStatusFlags.RevocationStatusUnknown Or chainStatus.Status = X509ChainStatusFlags.OfflineRevocation) Then Continue For
                If Cont = 0 Then ListaDeErros.Add("Erros na cadeia de certificação: ")
                Cont += 1
                ListaDeErros.Add("  " & Cont.ToString & ") " & Certificado.MensagemErroCertificado(chainStatus.Status, chainStatus.StatusInformation))
            Next
        End If

        Return ListaDeErros

    End Function

    ''' <summary>
    ''' Defaults to online revocation checking, with unavailable revocation data reported as an
    ''' error and any root accepted.
    ''' </summary>
    Public Shared Function VerificaErros(Cert As X509Certificate2, Optional ByVal VerificaRevogacao As Boolean = True) As List(Of String)
        Return VerificaErros(Cert, VerificaRevogacao, False)
    End Function

    Public Shared Function VerificaErros(Cert As X509Certificate2, VerificaRevogacao As Boolean, IgnoraVerificacaoRevogacaoIndisponivel As Boolean) As List(Of String)
        Return VerificaErros(Cert, VerificaRevogacao, IgnoraVerificacaoRevogacaoIndisponivel, False)
    End Function

    ''' <summary>
    ''' Returns Nothing when no error is found, otherwise a non-empty list of message lines.
    ''' </summary>
    Public Shared Function VerificaErros(Cert As X509Certificate2, VerificaRevogacao As Boolean, IgnoraVerificacaoRevogacaoIndisponivel As Boolean, AceitaSomenteCertificadoICPBrasil As Boolean) As List(Of String)
        Dim listaDeErros As List(Of String) = Nothing
        Dim chain As New X509Chain()
        If VerificaRevogacao Then
            ' Forçando a verificação de revogação do certificado
            chain.ChainPolicy.RevocationFlag = X509RevocationFlag.EntireChain
            ' Online mode with EntireChain makes Build look up revocation for every certificate up
            ' to the root. This can fail when the network or revocation server is unreachable,
            ' which is what IgnoraVerificacaoRevogacaoIndisponivel is there to tolerate.
            chain.ChainPolicy.RevocationMode = X509RevocationMode.Online
        Else
            chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
        End If
        ' Outros tipos de erros serão comunicados
        chain.ChainPolicy.VerificationFlags = X509VerificationFlags.NoFlag
        ' When Build fails, GeraListaErros performs the ICP-Brasil check itself. The separate
        ' check below runs only for chains that built without errors.
        If Not chain.Build(Cert) Then
            ' Existem erros no certificado utilizado para assinatura
            listaDeErros = GeraListaErros(chain, IgnoraVerificacaoRevogacaoIndisponivel, AceitaSomenteCertificadoICPBrasil)
        ElseIf AceitaSomenteCertificadoICPBrasil Then
            ' Verificação específica para certificado ICP-Brasil
            Dim auxContemCertificacaoAutoAssinado As Boolean
            ' The ByRef flag tells the caller whether any self-signed root was seen, and that
            ' decides which of the two resource messages is used.
            If Not ContemCertificadoICPBrasil(chain, auxContemCertificacaoAutoAssinado) Then
                listaDeErros = New List(Of String)
                If Not auxContemCertificacaoAutoAssinado Then
                    listaDeErros.Add(My.Resources.MensagemErroCadeiaICPBrasilNaoCriada)
                Else
                    listaDeErros.Add(My.Resources.MensagemErroCadeiaNaoICPBrasil)
                End If
            End If
        End If
        ' Lista vazia indica ausência de erros
        If listaDeErros IsNot Nothing AndAlso listaDeErros.Count = 0 Then listaDeErros = Nothing
        Return listaDeErros
    End Function

    ''' <summary>
    ''' Sets ExisteCertificadoAutoAssinado to True as soon as a self-signed element is met, even if
    ''' it is not ICP-Brasil. The result is True only when a self-signed element's subject matches a
    ''' known ICP-Brasil root.
    ''' </summary>
    Private Shared Function ContemCertificadoICPBrasil(Chain As X509Chain, ByRef ExisteCertificadoAutoAssinado As Boolean) As Boolean
        Dim ContemCertificado As Boolean = False
        Dim ChainElement As X509ChainElement
        ExisteCertificadoAutoAssinado = False
        For Each ChainElement In Chain.ChainElements
            If ChainElement.Certificate.Subject = ChainElement.Certificate.Issuer Then
                ExisteCertificadoAutoAssinado = True
                If VerificaICPBrasilSubject(ChainElement.Certificate.Subject) Then
                    ContemCertificado = True
                    Exit For
                End If
            End If
        Next
        Return ContemCertificado
    End Function

    ''' <summary>
    ''' Verifica se certificado possui raiz ICP-Brasil
    ''' </summary>
    Friend Shared Function CertificadoComRaizICPBrasil(Cert As X509Certificate2) As Boolean
        ' This chain skips revocation and uses AllFlags, so validity problems do not matter here;
        ' only the structure of the chain that Build assembles is inspected.
        Dim chain As New X509Chain()
        chain.ChainPolicy.RevocationFlag = X509RevocationFlag.EntireChain
        chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
        chain.ChainPolicy.VerificationFlags = X509VerificationFlags.AllFlags
        ' The Boolean result of Build is not used. Whatever elements the chain holds afterwards
        ' are scanned for an ICP-Brasil root.
        chain.Build(Cert)
        Return ContemCertificadoICPBrasil(chain, True)
    End Function

    Private Shared Function VerificaICPBrasilSubject(Subject As String) As Boolean
        ' The unnumbered resource is tried first. Numbered ones follow from 1 up to at most 100,
        ' and the search stops at the first missing number. For example, with
        ' ICPBrasilSubjectCertRoot, ...Root1 and ...Root2 present, it compares three strings and
        ' returns False when ...Root3 is not found.
        If My.Resources.ResourceManager.GetString("ICPBrasilSubjectCertRoot") = Subject Then Return True
        Dim SubjectString As String
        Dim Cont As Integer = 1
        Do
            SubjectString = My.Resources.ResourceManager.GetString("ICPBrasilSubjectCertRoot" & CStr(Cont))
            If SubjectString IsNot Nothing Then
                If SubjectString = Subject Then Return True
            Else
                Return False
            End If
            Cont += 1
        Loop Until Cont > 100
        Return False
    End Function

    Public Shared Function ObtemCadeiaDeCertificados(Cert As X509Certificate2) As X509Certificate2Collection
        Dim ret As New X509Certificate2Collection()
        Dim chain As New X509Chain()
        chain.ChainPolicy.RevocationFlag = X509RevocationFlag.EntireChain
        chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
        chain.ChainPolicy.VerificationFlags = X509VerificationFlags.AllFlags
        ' With AllFlags ignoring verification errors, a built chain is returned from the end
        ' certificate up to its root. If Build still returns False, the collection comes back
        ' empty.
        If chain.Build(Cert) Then
            Dim ChainElement As X509ChainElement
            For Each ChainElement In chain.ChainElements
                ret.Add(ChainElement.Certificate)
            Next
        End If
        Return ret
    End Function

    'Retorna uma string que representa o nome da pessoa que possui o certificado passado como parâmetro
    Public Shared Function ObtemNomeDonoCertificado(Cert As X509Certificate2, Optional ByVal ComNumeroIdentificador As Boolean = True) As String
        Dim IniPos, FimPos As Integer
        ' Mid is 1-based, and IniPos + 3 skips the "CN=" itself. A Subject without "CN=" is
        ' returned whole.
        IniPos = InStr(Cert.Subject, "CN=")
        If IniPos = 0 Then Return Cert.Subject
        ' The search starts at the "CN=" match, so a separator appearing earlier in the Subject is
        ' not used as the end of the name.
        FimPos = InStr(IniPos, Cert.Subject, CStr(IIf(ComNumeroIdentificador, ",", ":")))
        Dim ret As String
        If FimPos > 0 Then
            ret = Mid(Cert.Subject, IniPos + 3, FimPos - IniPos - 3)
        Else
            ' No terminator after the common name means it runs to the end of the Subject string.
            ret = Mid(Cert.Subject, IniPos + 3)
        End If
        Return ret
    End Function

    Public Shared Function BytesAleatorios(Optional ByVal QtdBytes As Integer = 32) As Byte()
        ' Dim ret(QtdBytes - 1) gives exactly QtdBytes elements; a count of 0 yields an empty
        ' array.
        Dim ret(QtdBytes - 1) As Byte
        Dim Rand As New RNGCryptoServiceProvider
        Rand.GetBytes(ret)
        Rand.Dispose()
        Return ret
    End Function

    Public Shared Sub CriaCertificadoAutoAssinado(NomeDoCertificado As String, AliasDoCertificado As String, ArquivoDoCertificado As String, ArquivoDaChavePrivada As String, Senha As String, InicioDaValidade As DateTime, FimDaValidade As DateTime)
        Dim KeyGenerator As New RsaKeyPairGenerator()
        ' The 2048-bit RSA key pair is seeded from fresh random bytes on every call.
        KeyGenerator.Init(New KeyGenerationParameters(New SecureRandom(Certificado.BytesAleatorios()), 2048))
        Dim KeyPair As AsymmetricCipherKeyPair = KeyGenerator.GenerateKeyPair()

        Dim CertificateGenerator As New X509V1CertificateGenerator
        ' The same name is used as both issuer and subject, and the certificate is signed with its
        ' own private key, which makes it self-signed.
        Dim CertName As New X509Name("CN=" & NomeDoCertificado)

        ' The serial number is the constant 2 on every call. A version 1 generator is used, so the
        ' certificate carries no extensions.
        CertificateGenerator.SetSerialNumber(New BigInteger("2"))
        CertificateGenerator.SetIssuerDN(CertName)
        CertificateGenerator.SetNotBefore(InicioDaValidade)
        CertificateGenerator.SetNotAfter(FimDaValidade)
        CertificateGenerator.SetSubjectDN(CertName)
        CertificateGenerator.SetPublicKey(KeyPair.Public)
        CertificateGenerator.SetSignatureAlgorithm("SHA256withRSA")

        Dim Cert As Org.BouncyCastle.X509.X509Certificate = CertificateGenerator.Generate(KeyPair.Private)

        ' Writes the DER encoding and overwrites any existing file because append is False. An
        ' empty path skips the certificate file.
        If ArquivoDoCertificado <> "" Then My.Computer.FileSystem.WriteAllBytes(ArquivoDoCertificado, Cert.GetEncoded, False)


        ' Gravando certificado e chave privada em arquivo PFX
        If ArquivoDaChavePrivada <> "" Then
            Dim store As New Pkcs12Store()
            Dim certEntry As New X509CertificateEntry(Cert)
            ' The key entry's chain holds only this self-signed certificate.
            Dim chain() As X509CertificateEntry = New X509CertificateEntry() {certEntry}
            Dim PairEntry As New AsymmetricKeyEntry(KeyPair.Private)
            store.SetKeyEntry(AliasDoCertificado, PairEntry, chain)
            ' FileMode.Create replaces any existing PFX file. The Finally block closes the stream
            ' even when Save throws.
            Dim p12File As New System.IO.FileStream(ArquivoDaChavePrivada, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            Try
                ' The password protects the PKCS#12 store, and a freshly seeded SecureRandom
                ' supplies the randomness used while saving it.
                store.Save(p12File, Senha.ToCharArray(), New SecureRandom(Certificado.BytesAleatorios()))
            Finally
                p12File.Close()
            End Try
        End If

    End Sub

End Class
