' Stand-in for iTextSharp 5 (iTextSharp.text.pdf.security), which no registry here serves.
' Only the members AssinadorLivre calls; BouncyCastle builds the detached CMS.
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.Cms
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Security
Imports iTextSharp.text.pdf

Namespace iTextSharp.text.pdf.security

    Public Interface IExternalSignature
        Function GetHashAlgorithm() As String
        Function GetEncryptionAlgorithm() As String
        Function Sign(message As Byte()) As Byte()
    End Interface

    Public Interface ICrlClient
    End Interface

    Public Interface IOcspClient
    End Interface

    Public Interface ITSAClient
    End Interface

    Public Enum CryptoStandard
        CMS
        CADES
    End Enum

    Public Class MakeSignature

        ' Writes to the stamper's stream the input and an update whose signature holds a detached
        ' CMS SignedData over the ByteRange bytes: content-type and message-digest signed by
        ' externalSignature, the chain as certificates. CRL, OCSP and timestamp are not added.
        Public Shared Sub SignDetached(sap As PdfSignatureAppearance, externalSignature As IExternalSignature, chain As ICollection(Of Org.BouncyCastle.X509.X509Certificate), crlList As ICollection(Of ICrlClient), ocspClient As IOcspClient, tsaClient As ITSAClient, estimatedSize As Integer, sigtype As CryptoStandard)
            Dim tamanho = If(estimatedSize = 0, 8192, estimatedSize)
            Dim inicio, fim As Integer
            Dim pdf = sap.Stamper.Atualizacao(tamanho, inicio, fim)

            Dim algoritmo = externalSignature.GetHashAlgorithm()
            Dim resumo = DigestUtilities.GetDigest(algoritmo)
            resumo.BlockUpdate(pdf, 0, inicio)
            resumo.BlockUpdate(pdf, fim, pdf.Length - fim)
            Dim hash = DigestUtilities.DoFinal(resumo)

            ' Only content-type and message-digest are signed, whatever sigtype says, unlike
            ' iTextSharp, which also adds a signing-certificate-v2 attribute for CADES.
            Dim atributos As New DerSet(New Asn1EncodableVector(
                New Attribute(CmsAttributes.ContentType, New DerSet(CmsObjectIdentifiers.Data)),
                New Attribute(CmsAttributes.MessageDigest, New DerSet(New DerOctetString(hash)))))
            Dim assinatura = externalSignature.Sign(atributos.GetEncoded(Asn1Encodable.Der))
            Dim algoritmoHash As New AlgorithmIdentifier(DigestUtilities.GetObjectIdentifier(algoritmo), DerNull.Instance)
            Dim certificado = chain.First()
            ' The signature algorithm is always rsaEncryption here and GetEncryptionAlgorithm is
            ' never called, unlike iTextSharp, which takes the algorithm from that method.
            Dim signatario As New SignerInfo(New SignerIdentifier(New IssuerAndSerialNumber(certificado.IssuerDN, certificado.SerialNumber)),
                algoritmoHash, atributos, New AlgorithmIdentifier(Org.BouncyCastle.Asn1.Pkcs.PkcsObjectIdentifiers.RsaEncryption, DerNull.Instance), New DerOctetString(assinatura), Nothing)
            Dim certificados As New Asn1EncodableVector()
            For Each c In chain
                certificados.Add(X509CertificateStructure.GetInstance(Asn1Object.FromByteArray(c.GetEncoded())))
            Next
            Dim dados As New SignedData(New DerSet(algoritmoHash), New ContentInfo(CmsObjectIdentifiers.Data, Nothing), New DerSet(certificados), Nothing, New DerSet(signatario))
            Dim cms = New ContentInfo(CmsObjectIdentifiers.SignedData, dados).GetEncoded(Asn1Encodable.Der)
            If cms.Length > tamanho Then Throw New System.IO.IOException("Espaço insuficiente para a assinatura.")

            Dim hex = BitConverter.ToString(cms).Replace("-", "")
            System.Text.Encoding.ASCII.GetBytes(hex, 0, hex.Length, pdf, inicio + 1)
            sap.Stamper.Saida.Write(pdf, 0, pdf.Length)
            sap.Stamper.Saida.Flush()
        End Sub

    End Class

End Namespace
