' Lets the user pick one certificate from a current-user X509 store and returns it, after
' narrowing the store's certificates and checking the chosen one. Both overloads follow the same
' path. They copy the store's certificates and filter them by private key and Subject text; the
' second overload can also drop certificates for which Certificado.VerificaErros reports errors.
' Then they take the single remaining certificate or show the Windows selection dialog, and
' finally check the choice. Each failure point passes a TipoErroCertDigital code to
' CertDigitalException.GeraErro.
Imports System.Security.Cryptography.X509Certificates


Public Class GerenciadorCertStore

  ''' <summary>
  ''' The certificates of the current user's store, filtered by private key and by a text in the
  ''' Subject as in the overload below, are offered. The store is opened read-only, so nothing is
  ''' ever changed in it.
  ''' </summary>
  Public Shared Function ObtemCertificado(ByVal storeName As StoreName, ByVal Handle As IntPtr, Optional ByVal SelecionaUnico As Boolean = False, Optional ByVal SoComChavePrivada As Boolean = False, Optional ByVal FiltroPorNome As String = "") As X509Certificate2

    Dim _isValid As Boolean
    Dim _index As Integer = 0
    Dim _store As X509Store = New X509Store(storeName, StoreLocation.CurrentUser)
    Dim _certificates As X509Certificate2Collection
    Dim _certificates_selected As X509Certificate2Collection


    _store.Open(OpenFlags.ReadOnly)
    ' Removals below act on this separate collection rather than on the store's own, which is why
    ' the store can be closed right away.
    _certificates = New X509Certificate2Collection(_store.Certificates)
    _store.Close()

    ' InStr of an empty FiltroPorNome is 1, so that filter keeps every certificate.
    While (_index < _certificates.Count)
      ' A removal shifts the next certificate into the same slot, so the index only advances when
      ' a certificate is kept. For example, with [A without key, B, C] and SoComChavePrivada set,
      ' A is removed at index 0, then B is kept at 0 and C at 1.
      If (SoComChavePrivada And Not _certificates(_index).HasPrivateKey) OrElse InStr(_certificates(_index).Subject, FiltroPorNome) = 0 Then
        _certificates.Remove(_certificates(_index))
      Else
        _index = _index + 1
      End If
    End While

    ' Verifica se x509 store contém certificados
    If _certificates.Count = 0 Then
      CertDigitalException.GeraErro(CertDigitalException.TipoErroCertDigital.SemCertificadosParaSelecao, "")
    End If
    ' The dialog is skipped only when the caller asked for it and exactly one certificate is left.
    ' With SelecionaUnico False the dialog appears even for a single certificate.
    If SelecionaUnico And _certificates.Count = 1 Then
      _certificates_selected = New X509Certificate2Collection
      _certificates_selected.Add(_certificates(0))
    Else
      ' SelectFromCollection returns an empty collection when the user cancels. Handle is the
      ' dialog's parent window.
      _certificates_selected = X509Certificate2UI.SelectFromCollection(_certificates, "Selecione um certificado", "Selecione um certificado", X509SelectionFlag.SingleSelection, Handle)
    End If

    If _certificates_selected.Count = 0 Then
      CertDigitalException.GeraErro(CertDigitalException.TipoErroCertDigital.CertificadoNaoSelecionado, "")
    End If


    ' Verify builds the certificate chain with the default policy. A CryptographicException is
    ' reported as a validation failure, and any other exception as a failure to open the
    ' certificate.
    Try
      _isValid = _certificates_selected(0).Verify()
    Catch ex As System.Security.Cryptography.CryptographicException
      CertDigitalException.GeraErro(CertDigitalException.TipoErroCertDigital.ValidacaoDoCertificadoDigital, ex, "")
    Catch ex As Exception
      CertDigitalException.GeraErro(CertDigitalException.TipoErroCertDigital.AberturaDoCertificadoDigital, ex, "")
    End Try

    If (Not _isValid) Then
      CertDigitalException.GeraErro(CertDigitalException.TipoErroCertDigital.CertificadoDigitalInvalido, "")
    End If

    Return _certificates_selected(0)


  End Function

  ''' <summary>
  ''' Works like the overload above, but each filter is a separate option. It can also exclude
  ''' invalid certificates from the list and, when VerificaCertificado is set, check the chosen
  ''' certificate with Certificado.VerificaErros instead of Verify.
  ''' </summary>
  Public Shared Function ObtemCertificado(ByVal storeName As StoreName, ByVal SelecionaUnico As Boolean, ByVal SoComChavePrivada As Boolean, ByVal FiltroPorNome As String, ByVal VerificaCertificado As Boolean, ByVal VerificaRevogacao As Boolean, ByVal IgnoraVerificacaoRevogacaoIndisponivel As Boolean, ByVal ListaCertificadosInvalidos As Boolean, ByVal ParentWindow As IntPtr) As X509Certificate2

    Dim _index As Integer = 0
    Dim _store As X509Store = New X509Store(storeName, StoreLocation.CurrentUser)
    Dim _certificates As X509Certificate2Collection
    Dim _certificates_selected As X509Certificate2Collection


    _store.Open(OpenFlags.ReadOnly)
    _certificates = New X509Certificate2Collection(_store.Certificates)
    _store.Close()

    If SoComChavePrivada Then
      _index = 0
      While (_index < _certificates.Count)
        If _certificates(_index).HasPrivateKey = False Then
          _certificates.Remove(_certificates(_index))
        Else
          _index = _index + 1
        End If
      End While
    End If

    ' An empty filter skips this pass, so every certificate is kept, as in the overload above.
    If FiltroPorNome <> "" Then
      _index = 0
      While (_index < _certificates.Count)
        If InStr(_certificates(_index).Subject, FiltroPorNome) = 0 Then
          _certificates.Remove(_certificates(_index))
        Else
          _index = _index + 1
        End If
      End While
    End If

    ' A certificate is removed only when VerificaErros returns a non-empty list. When it returns
    ' Nothing or an empty list, the certificate stays.
    If ListaCertificadosInvalidos = False Then
      _index = 0
      While (_index < _certificates.Count)
        Dim erros As List(Of String) = Certificado.VerificaErros(_certificates(_index), VerificaRevogacao, IgnoraVerificacaoRevogacaoIndisponivel)
        If Not erros Is Nothing Then
          If erros.Count > 0 Then
            _certificates.Remove(_certificates(_index))
          Else
            _index = _index + 1
          End If
        Else
          _index = _index + 1
        End If
      End While
    End If

    ' Verifica se x509 store contém certificados
    If _certificates.Count = 0 Then
      CertDigitalException.GeraErro(CertDigitalException.TipoErroCertDigital.SemCertificadosParaSelecao, "")
    End If
    If SelecionaUnico And _certificates.Count = 1 Then
      _certificates_selected = New X509Certificate2Collection
      _certificates_selected.Add(_certificates(0))
    Else
      _certificates_selected = X509Certificate2UI.SelectFromCollection(_certificates, "Selecione um certificado", "Selecione um certificado", X509SelectionFlag.SingleSelection, ParentWindow)
    End If

    If _certificates_selected.Count = 0 Then
      CertDigitalException.GeraErro(CertDigitalException.TipoErroCertDigital.CertificadoNaoSelecionado, "")
    End If

    ' With VerificaCertificado False, the chosen certificate is returned without any check.
    If VerificaCertificado Then
      Dim erros As List(Of String) = Nothing

      Try
        erros = Certificado.VerificaErros(_certificates_selected(0), VerificaRevogacao, IgnoraVerificacaoRevogacaoIndisponivel)
      Catch ex As System.Security.Cryptography.CryptographicException
        CertDigitalException.GeraErro(CertDigitalException.TipoErroCertDigital.ValidacaoDoCertificadoDigital, ex, "")
      Catch ex As Exception
        CertDigitalException.GeraErro(CertDigitalException.TipoErroCertDigital.AberturaDoCertificadoDigital, ex, "")
      End Try

      If erros IsNot Nothing Then
        If erros.Count > 0 Then
          ' The error texts are put into the message one per line, separated by CR-LF.
          CertDigitalException.GeraErro(CertDigitalException.TipoErroCertDigital.CertificadoDigitalInvalido, String.Join(vbCrLf, erros.ToArray))
        End If
      End If
    End If
    Return _certificates_selected(0)


  End Function

End Class
