<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPrincipal
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPrincipal))
        Me.txtEntrada = New System.Windows.Forms.TextBox()
        Me.txtSaida = New System.Windows.Forms.TextBox()
        Me.lblEntrada = New System.Windows.Forms.Label()
        Me.lblDestino = New System.Windows.Forms.Label()
        Me.btnSair = New System.Windows.Forms.Button()
        Me.btnAssinar = New System.Windows.Forms.Button()
        Me.ofdArquivos = New System.Windows.Forms.OpenFileDialog()
        Me.btnSaida = New System.Windows.Forms.Button()
        Me.lblMotivo = New System.Windows.Forms.Label()
        Me.lblLocal = New System.Windows.Forms.Label()
        Me.txtMotivo = New System.Windows.Forms.TextBox()
        Me.txtLocal = New System.Windows.Forms.TextBox()
        Me.sfdArquivos = New System.Windows.Forms.SaveFileDialog()
        Me.btnEntrada = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtEntrada
        '
        Me.txtEntrada.Location = New System.Drawing.Point(113, 11)
        Me.txtEntrada.Name = "txtEntrada"
        Me.txtEntrada.Size = New System.Drawing.Size(307, 20)
        Me.txtEntrada.TabIndex = 0
        '
        'txtSaida
        '
        Me.txtSaida.Location = New System.Drawing.Point(113, 42)
        Me.txtSaida.Name = "txtSaida"
        Me.txtSaida.Size = New System.Drawing.Size(307, 20)
        Me.txtSaida.TabIndex = 1
        '
        'lblEntrada
        '
        Me.lblEntrada.AutoSize = True
        Me.lblEntrada.Location = New System.Drawing.Point(12, 14)
        Me.lblEntrada.Name = "lblEntrada"
        Me.lblEntrada.Size = New System.Drawing.Size(100, 13)
        Me.lblEntrada.TabIndex = 4
        Me.lblEntrada.Text = "Arquivo de entrada:"
        '
        'lblDestino
        '
        Me.lblDestino.AutoSize = True
        Me.lblDestino.Location = New System.Drawing.Point(21, 45)
        Me.lblDestino.Name = "lblDestino"
        Me.lblDestino.Size = New System.Drawing.Size(91, 13)
        Me.lblDestino.TabIndex = 5
        Me.lblDestino.Text = "Arquivo de saída:"
        '
        'btnSair
        '
        Me.btnSair.Location = New System.Drawing.Point(345, 142)
        Me.btnSair.Name = "btnSair"
        Me.btnSair.Size = New System.Drawing.Size(75, 23)
        Me.btnSair.TabIndex = 6
        Me.btnSair.Text = "Sai&r"
        Me.btnSair.UseVisualStyleBackColor = True
        '
        'btnAssinar
        '
        Me.btnAssinar.Location = New System.Drawing.Point(37, 142)
        Me.btnAssinar.Name = "btnAssinar"
        Me.btnAssinar.Size = New System.Drawing.Size(75, 23)
        Me.btnAssinar.TabIndex = 7
        Me.btnAssinar.Text = "&Assinar"
        Me.btnAssinar.UseVisualStyleBackColor = True
        '
        'ofdArquivos
        '
        Me.ofdArquivos.Filter = "Arquivos PDF (*.pdf)|*.pdf"
        '
        'btnSaida
        '
        Me.btnSaida.BackgroundImage = My.Resources.Resources.lupa_pasta
        Me.btnSaida.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnSaida.Location = New System.Drawing.Point(426, 41)
        Me.btnSaida.Name = "btnSaida"
        Me.btnSaida.Size = New System.Drawing.Size(23, 23)
        Me.btnSaida.TabIndex = 3
        Me.btnSaida.UseVisualStyleBackColor = True
        '
        'lblMotivo
        '
        Me.lblMotivo.AutoSize = True
        Me.lblMotivo.Location = New System.Drawing.Point(70, 79)
        Me.lblMotivo.Name = "lblMotivo"
        Me.lblMotivo.Size = New System.Drawing.Size(42, 13)
        Me.lblMotivo.TabIndex = 8
        Me.lblMotivo.Text = "Motivo:"
        '
        'lblLocal
        '
        Me.lblLocal.AutoSize = True
        Me.lblLocal.Location = New System.Drawing.Point(76, 112)
        Me.lblLocal.Name = "lblLocal"
        Me.lblLocal.Size = New System.Drawing.Size(36, 13)
        Me.lblLocal.TabIndex = 9
        Me.lblLocal.Text = "Local:"
        '
        'txtMotivo
        '
        Me.txtMotivo.Location = New System.Drawing.Point(113, 76)
        Me.txtMotivo.Name = "txtMotivo"
        Me.txtMotivo.Size = New System.Drawing.Size(307, 20)
        Me.txtMotivo.TabIndex = 10
        '
        'txtLocal
        '
        Me.txtLocal.Location = New System.Drawing.Point(113, 109)
        Me.txtLocal.Name = "txtLocal"
        Me.txtLocal.Size = New System.Drawing.Size(307, 20)
        Me.txtLocal.TabIndex = 11
        '
        'sfdArquivos
        '
        Me.sfdArquivos.Filter = "Arquivos PDF (*.pdf)|*.pdf"
        '
        'btnEntrada
        '
        Me.btnEntrada.BackgroundImage = My.Resources.Resources.lupa_pasta
        Me.btnEntrada.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnEntrada.Location = New System.Drawing.Point(426, 10)
        Me.btnEntrada.Name = "btnEntrada"
        Me.btnEntrada.Size = New System.Drawing.Size(23, 23)
        Me.btnEntrada.TabIndex = 12
        Me.btnEntrada.UseVisualStyleBackColor = True
        '
        'frmPrincipal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(460, 177)
        Me.Controls.Add(Me.btnEntrada)
        Me.Controls.Add(Me.txtLocal)
        Me.Controls.Add(Me.txtMotivo)
        Me.Controls.Add(Me.lblLocal)
        Me.Controls.Add(Me.lblMotivo)
        Me.Controls.Add(Me.btnAssinar)
        Me.Controls.Add(Me.btnSair)
        Me.Controls.Add(Me.lblDestino)
        Me.Controls.Add(Me.lblEntrada)
        Me.Controls.Add(Me.btnSaida)
        Me.Controls.Add(Me.txtSaida)
        Me.Controls.Add(Me.txtEntrada)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmPrincipal"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Assinador de PDF"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtEntrada As System.Windows.Forms.TextBox
    Friend WithEvents txtSaida As System.Windows.Forms.TextBox
    Friend WithEvents btnSaida As System.Windows.Forms.Button
    Friend WithEvents lblEntrada As System.Windows.Forms.Label
    Friend WithEvents lblDestino As System.Windows.Forms.Label
    Friend WithEvents btnSair As System.Windows.Forms.Button
    Friend WithEvents btnAssinar As System.Windows.Forms.Button
    Friend WithEvents ofdArquivos As System.Windows.Forms.OpenFileDialog
    Friend WithEvents lblMotivo As System.Windows.Forms.Label
    Friend WithEvents lblLocal As System.Windows.Forms.Label
    Friend WithEvents txtMotivo As System.Windows.Forms.TextBox
    Friend WithEvents txtLocal As System.Windows.Forms.TextBox
    Friend WithEvents sfdArquivos As System.Windows.Forms.SaveFileDialog
    Friend WithEvents btnEntrada As System.Windows.Forms.Button

End Class
