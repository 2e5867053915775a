' Windows Forms front end that signs a chosen PDF with a certificate taken from the personal
' ("My") certificate store. The Sign button runs a fixed sequence. It checks that the input
' exists, then opens it with PdfReader to check permissions, certification level and image
' resolution, and builds a signature name not already used in the file. It then closes the reader,
' obtains and validates the certificate, and hands paths, reason and location to AssinadorPDF.
' Each failed step shows a message and leaves the handler early. Reason and location are loaded
' from My.Settings on load and written back only after a completed signature.
Imports System.Security.Cryptography.X509Certificates
Imports iTextSharp.text.pdf

Public Class frmPrincipal

    Private Sub btnEntrada_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEntrada.Click
        If ofdArquivos.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtEntrada.Text = ofdArquivos.FileName
            ' Suggests an output path beside the input, e.g. C:\docs\contrato.pdf gives
            ' C:\docs\contrato - Assinado.pdf; btnSaida can replace it.
            txtSaida.Text = System.IO.Path.GetDirectoryName(ofdArquivos.FileName) & "\" & System.IO.Path.GetFileNameWithoutExtension(ofdArquivos.FileName) & " - Assinado.pdf"
        End If
    End Sub

    Private Sub btnSair_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSair.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Walks the InnerException chain and numbers only non-empty messages, so an empty one uses no
    ''' number. For example, inner messages "x", "", "y" become "1) x" and "2) y". The header is
    ''' added only when at least one inner message was found.
    ''' </summary>
    Private Sub MensagemErroAssinatura(ByVal ex As Exception)
        Dim errMsg As String = String.Empty
        Dim errCont As Exception = ex.InnerException

        Dim I As Integer = 1
        Do Until errCont Is Nothing
            If errCont.Message <> String.Empty Then
                errMsg &= vbCrLf & CStr(I) & ") " & errCont.Message
                I += 1
            End If

            errCont = errCont.InnerException
        Loop
        If errMsg <> "" Then
            errMsg = vbCrLf & vbCrLf & "Mensagens internas: " & vbCrLf & errMsg
        End If

        MessageBox.Show(ex.Message & errMsg, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub btnAssinar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAssinar.Click
        ' Base of the signature name; a counter and the image resolution are appended to it below.
        Const _NomeAssinatura As String = "AssinaturaVELROVO"
        Dim nomeAssinaturaImagem As String
        Try
            Me.Cursor = Cursors.WaitCursor

            Dim ArquivoEntrada As String, ArquivoSaida As String
            ' Only the input is checked for existence; the output path is used exactly as typed.
            If FileIO.FileSystem.FileExists(txtEntrada.Text) Then
                ArquivoEntrada = txtEntrada.Text
                ArquivoSaida = txtSaida.Text
            Else
                MessageBox.Show("Arquivo PDF inexistente.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' Verifica se arquivo PDF permite assinatura
            Dim leitor As PdfReader = Nothing
            Dim maiorResolucaoX As Single
            Dim maiorResolucaoY As Single
            Try
                leitor = New PdfReader(txtEntrada.Text)

                ' Verifica se arquivo PDF possui permissões para assinatura
                If Not leitor.IsOpenedWithFullPermissions Then
                    MessageBox.Show("O arquivo PDF possui restrições de alteração que impedem sua assinatura digital.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                ' Verifica se arquivo PDF possui outras assinaturas digitais Certificadas, em caso
                ' afirmativo não serão aceitas novas assinaturas para garantir validade jurídica
                ' pois alterações adicionadas ao PDF podem ser perdidas.
                If leitor.GetCertificationLevel <> PdfSignatureAppearance.NOT_CERTIFIED Then
                    MessageBox.Show("O arquivo PDF se encontra com outra assinatura digital Certificada que impede adição de nova assinatura digital.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                ' Either axis above 200 DPI triggers the warning. DefaultButton2 makes No the
                ' default, and any answer other than Yes aborts.
                AnalisadorPDF.ObtemMaiorResolucaoImagem(leitor, maiorResolucaoX, maiorResolucaoY)
                If maiorResolucaoX > 200 OrElse maiorResolucaoY > 200 Then
                    If MsgBox("Foi detectado o uso de imagens com resolução acima de 200DPI. A fim de agilizar o trâmite" & _
                        " processual não é adequado o uso de imagens com este tipo de resolução a não ser que estritamente" & _
                        " necessário para boa visualização do documento. Se possível realize ajustes no processo de digitalização" & _
                        " e/ou geração do documento a fim de reduzir a resolução. Deseja continuar com a assinatura do documento?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Atenção") <> MsgBoxResult.Yes Then
                        Exit Sub
                    End If
                End If


                Dim fields As AcroFields = leitor.AcroFields

                Dim nomes As List(Of String) = fields.GetSignatureNames
                ' Evitando nome duplicado
                nomeAssinaturaImagem = _NomeAssinatura & "-Res" & CStr(maiorResolucaoX) & "X" & CStr(maiorResolucaoY)
                Dim I As Integer = 1
                Do While (nomes.Contains(nomeAssinaturaImagem))
                    nomeAssinaturaImagem = _NomeAssinatura & CStr(I) & "-Res" & CStr(maiorResolucaoX) & "X" & CStr(maiorResolucaoY)
                    I += 1
                Loop
            Finally
                ' Runs on every exit from the block, including the Exit Sub returns above, so the
                ' input file is released before signing. A Close error is swallowed so it cannot
                ' replace the real outcome.
                Try
                    If leitor IsNot Nothing Then leitor.Close()
                Catch ex As Exception
                    ' Botando para "dormir" pois pode dar erro no Dispose Do VB
                End Try
            End Try

            ' Obtém Cert Digit
            Dim cert As X509Certificate2
            Try
                ' Only CertDigitalException is handled here; any other exception leaves the
                ' handler after the outer Finally restores the cursor.
                cert = GerenciadorCertStore.ObtemCertificado(StoreName.My, True, True, "", False, False, False, True, Me.Handle)
                Dim listaErrosCert As List(Of String) = Certificado.VerificaErros(cert, False, True)
                ' A Nothing or empty list means the certificate passed; any entry stops signing
                ' and all entries are shown together.
                If listaErrosCert IsNot Nothing AndAlso listaErrosCert.Count > 0 Then
                    MessageBox.Show(String.Join(vbCrLf, listaErrosCert.ToArray()), "Erro na validação do certificado", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
            Catch cdex As CertDigitalException
                MessageBox.Show(cdex.Message, "Erro na obtenção do certificado", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try

            'Processa assinatura
            Dim assinador As AssinadorPDF
            Try
                assinador = New AssinadorPDF(cert)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try

            Dim motivo As String = txtMotivo.Text
            Dim local As String = txtLocal.Text

            Try
                ' Configures an invisible signature on page 1, with the field name computed above,
                ' before AssinaPDF writes the output.
                assinador.AssinaturaVisivel(AssinadorPDF.TipoPosicaoAssinatura.Invisivel, nomeAssinaturaImagem, 1, 0, 0, 100, 100)
                assinador.AssinaPDF(ArquivoEntrada, ArquivoSaida, motivo, local)
            Catch ex As Exception
                ' Failures from either call are shown with their full inner-exception chain.
                MensagemErroAssinatura(ex)
                Exit Sub
            End Try

            If MessageBox.Show("Assinatura terminada com sucesso." & Chr(13) & "Deseja abrir o arquivo pdf assinado?", "Confirmação", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                ' Process.Start opens the signed file with whatever program the shell associates
                ' with PDFs.
                Process.Start(ArquivoSaida)
            End If
        Finally
            ' Restores the cursor on every path, including early returns and unhandled exceptions.
            Me.Cursor = Cursors.Default
        End Try

        ' Reached only when signing completes, because every Exit Sub and every uncaught exception
        ' skips it; a failed attempt therefore does not overwrite the saved reason and location.
        My.Settings.Motivo = txtMotivo.Text
        My.Settings.Local = txtLocal.Text
        My.Settings.Save()
    End Sub

    Private Sub frmPrincipal_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Restores the reason and location from the last completed signature.
        txtMotivo.Text = My.Settings.Motivo
        txtLocal.Text = My.Settings.Local
    End Sub

    Private Sub btnSaida_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaida.Click
        If txtEntrada.Text <> String.Empty Then
            ' GetFullPath lets a relative input path still yield a valid starting folder for the
            ' dialog.
            sfdArquivos.FileName = System.IO.Path.GetFileNameWithoutExtension(txtEntrada.Text) & " - Assinado.pdf"
            sfdArquivos.InitialDirectory = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(txtEntrada.Text))

            If sfdArquivos.ShowDialog = Windows.Forms.DialogResult.OK Then
                txtSaida.Text = sfdArquivos.FileName
            End If
        Else
            MessageBox.Show("Por favor, selecione um arquivo de entrada antes.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        Me.Text = "Assinador de PDF (versão " & Mid(Application.ProductVersion, 1, InStrRev(Application.ProductVersion, ".") - 1) & ")"
    End Sub
End Class
