' Stand-in for System.Security's X509Certificate2UI, whose SelectFromCollection Mono leaves
' unimplemented. Compiled into AssinadorLivre only when not building on Windows, where a class of
' the same full name takes precedence over the library's. A plain dialog: the certificates with
' subject, issuer and valid-to date; OK returns the one chosen, Cancel an empty collection.
Imports System.Security.Cryptography.X509Certificates

Namespace Global.System.Security.Cryptography.X509Certificates

    Friend NotInheritable Class X509Certificate2UI

        Public Shared Function SelectFromCollection(certificates As X509Certificate2Collection, title As String, message As String, selectionFlag As X509SelectionFlag, hwndParent As IntPtr) As X509Certificate2Collection
            Dim escolhidos As New X509Certificate2Collection()
            Using dialogo As New Form(), lista As New ListView(), mensagem As New Label(), ok As New Button(), cancela As New Button()
                dialogo.Text = title
                dialogo.ClientSize = New Size(520, 260)
                dialogo.FormBorderStyle = FormBorderStyle.FixedDialog
                dialogo.StartPosition = FormStartPosition.CenterScreen
                mensagem.Text = message
                mensagem.SetBounds(10, 10, 500, 20)
                lista.SetBounds(10, 35, 500, 180)
                lista.View = View.Details
                lista.FullRowSelect = True
                lista.MultiSelect = (selectionFlag = X509SelectionFlag.MultiSelection)
                lista.Columns.Add("Emitido para", 200)
                lista.Columns.Add("Emitido por", 190)
                lista.Columns.Add("Válido até", 100)
                For Each certificado In certificates
                    lista.Items.Add(New ListViewItem({certificado.GetNameInfo(X509NameType.SimpleName, False), certificado.GetNameInfo(X509NameType.SimpleName, True), certificado.NotAfter.ToShortDateString()}) With {.Tag = certificado})
                Next
                ok.Text = "OK"
                ok.DialogResult = DialogResult.OK
                ok.SetBounds(350, 225, 75, 25)
                cancela.Text = "Cancelar"
                cancela.DialogResult = DialogResult.Cancel
                cancela.SetBounds(435, 225, 75, 25)
                dialogo.Controls.AddRange({mensagem, lista, ok, cancela})
                dialogo.AcceptButton = ok
                dialogo.CancelButton = cancela
                If dialogo.ShowDialog() = DialogResult.OK Then
                    For Each item As ListViewItem In lista.SelectedItems
                        escolhidos.Add(CType(item.Tag, X509Certificate2))
                    Next
                End If
            End Using
            Return escolhidos
        End Function

    End Class

End Namespace
