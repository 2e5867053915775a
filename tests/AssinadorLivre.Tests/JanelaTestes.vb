Imports AssinadorLivre
Imports iTextSharp.text.pdf

' The window's jobs, through frmPrincipal as the program shows it.
Public Class JanelaTestes
    Implements IDisposable

    Private ReadOnly janela As New frmPrincipal()

    Public Sub New()
        janela.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        janela.Dispose()
    End Sub

    Private Function Assina(entrada As String, saida As String, ParamArray respostas() As Action(Of Form)) As List(Of String)
        janela.txtEntrada.Text = entrada
        janela.txtSaida.Text = saida
        Return Responde(Sub() janela.btnAssinar.PerformClick(), respostas)
    End Function

    <Fact>
    Public Sub Abre_com_versao_icone_imagens_e_motivo_e_local_salvos()
        Global.AssinadorLivre.My.Settings.Motivo = "Aprovação"
        Global.AssinadorLivre.My.Settings.Local = "Brasília"
        Using outra As New frmPrincipal()
            outra.Show()
            Assert.Matches("^Assinador de PDF \(versão \d+\.\d+\)$", outra.Text)
            Assert.NotNull(outra.Icon)
            Assert.NotNull(outra.btnEntrada.BackgroundImage)
            Assert.NotNull(outra.btnSaida.BackgroundImage)
            Assert.Equal("Aprovação", outra.txtMotivo.Text)
            Assert.Equal("Brasília", outra.txtLocal.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Entrada_escolhida_propoe_a_saida_assinada()
        Dim entrada = CriaPdf("contrato.pdf")
        Responde(Sub() janela.btnEntrada.PerformClick(), Arquivo(entrada))
        Assert.Equal(entrada, janela.txtEntrada.Text)
        Assert.Equal(Pasta & "\contrato - Assinado.pdf", janela.txtSaida.Text)
    End Sub

    <Fact>
    Public Sub Saida_pede_a_entrada_antes_e_depois_propoe_o_nome()
        Dim vistas = Responde(Sub() janela.btnSaida.PerformClick(), Botao(DialogResult.OK))
        Assert.Equal({"Aviso: Por favor, selecione um arquivo de entrada antes."}, vistas)

        janela.txtEntrada.Text = CriaPdf("recibo.pdf")
        Dim escolhida = Path.Combine(Pasta, "outro nome.pdf")
        Responde(Sub() janela.btnSaida.PerformClick(), Arquivo(escolhida))
        Assert.Equal("recibo - Assinado.pdf", Proposto)
        Assert.Equal(Pasta, janela.sfdArquivos.InitialDirectory)
        Assert.Equal(escolhida, janela.txtSaida.Text)
    End Sub

    <Fact>
    Public Sub Assina_salva_motivo_e_local_e_assina_de_novo_com_outro_nome()
        Dim entrada = CriaPdf("oficio.pdf")
        Dim saida = Path.Combine(Pasta, "oficio - Assinado.pdf")
        Dim saida2 = Path.Combine(Pasta, "oficio - Assinado 2.pdf")
        janela.txtMotivo.Text = "Concordo"
        janela.txtLocal.Text = "Recife"
        Dim vistas = Assina(entrada, saida, Escolhe("Teste Usuario"), Botao(DialogResult.No))
        Assert.Equal("Confirmação: Assinatura terminada com sucesso." & Chr(13) & "Deseja abrir o arquivo pdf assinado?", vistas(1))
        Assert.Equal("Concordo", Global.AssinadorLivre.My.Settings.Motivo)
        Assert.Equal("Recife", Global.AssinadorLivre.My.Settings.Local)

        Assina(saida, saida2, Escolhe("Teste Usuario"), Botao(DialogResult.No))
        Dim leitor As New PdfReader(saida2)
        Assert.Equal({"AssinaturaVELROVO-Res0X0", "AssinaturaVELROVO1-Res0X0"}, leitor.AcroFields.GetSignatureNames())
        leitor.Close()
        Dim usuario = Certificado("Teste Usuario").Thumbprint
        Assert.Equal({usuario, usuario}, Signatarios(saida2).Select(Function(c) c.Thumbprint))
    End Sub

    <Fact>
    Public Sub Imagem_acima_de_200_DPI_pergunta_e_Sim_segue()
        Dim entrada = CriaPdf("digitalizado.pdf", 300, 150)
        Dim saida = Path.Combine(Pasta, "digitalizado - Assinado.pdf")
        Dim vistas = Assina(entrada, saida, Botao(DialogResult.No))
        Assert.StartsWith("Atenção: Foi detectado o uso de imagens com resolução acima de 200DPI.", vistas.Single())
        Assert.False(File.Exists(saida))

        Assina(entrada, saida, Botao(DialogResult.Yes), Escolhe("Teste Usuario"), Botao(DialogResult.No))
        Dim leitor As New PdfReader(saida)
        Assert.Equal({"AssinaturaVELROVO-Res300X300"}, leitor.AcroFields.GetSignatureNames())
        leitor.Close()
    End Sub

    ' Each refusal shows its own message and writes no output.
    <Fact>
    Public Sub Recusas_mostram_sua_mensagem_e_nao_gravam()
        Dim saida = Path.Combine(Pasta, "recusado.pdf")
        Dim entrada = CriaPdf("simples.pdf")
        Dim certificado = Path.Combine(Pasta, "certificado.pdf")
        Dim assinador As New AssinadorPDF(Apoio.Certificado("Teste Usuario"))
        assinador.GarantiaDaAssinatura = AssinadorPDF.TipoGarantiaDaAssinatura.AlteracoesNaoPermitidas
        assinador.AssinaPDF(entrada, certificado)

        Assert.Equal({"Erro: Arquivo PDF inexistente."}, Assina(Path.Combine(Pasta, "nao-existe.pdf"), saida, Botao(DialogResult.OK)))
        Assert.Equal({"Erro: O arquivo PDF possui restrições de alteração que impedem sua assinatura digital."}, Assina(CriaPdfProtegido("protegido.pdf"), saida, Botao(DialogResult.OK)))
        Assert.Equal({"Erro: O arquivo PDF se encontra com outra assinatura digital Certificada que impede adição de nova assinatura digital."}, Assina(certificado, saida, Botao(DialogResult.OK)))
        Assert.Equal({"Selecione um certificado", "Erro na obtenção do certificado: Nenhum certificado selecionado"}, Assina(entrada, saida, Botao(DialogResult.Cancel), Botao(DialogResult.OK)))
        Dim vistas = Assina(entrada, saida, Escolhe("Teste Intruso"), Botao(DialogResult.OK))
        Assert.StartsWith("Erro na validação do certificado: Erros no certificado 'Teste Intruso': ", vistas(1))
        Assert.False(File.Exists(saida))

        Dim semPasta = Path.Combine(Pasta, "nao-existe", "saida.pdf")
        vistas = Assina(entrada, semPasta, Escolhe("Teste Usuario"), Botao(DialogResult.OK))
        Assert.StartsWith("Erro: Erro na gravação do arquivo PDF." & vbCrLf & vbCrLf & "Mensagens internas: " & vbCrLf & vbCrLf & "1) ", vistas(1))
        Assert.False(File.Exists(semPasta))
    End Sub

    <Fact>
    Public Sub Sair_fecha_a_janela()
        janela.btnSair.PerformClick()
        Assert.True(janela.IsDisposed OrElse Not janela.Visible)
    End Sub

End Class
