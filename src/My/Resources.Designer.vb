Option Strict On
Option Explicit On


Namespace My.Resources

    '''<summary>
    '''  Uma classe de recurso de tipo de alta segurança, para pesquisar cadeias de caracteres localizadas etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Retorna a instância de ResourceManager armazenada em cache usada por essa classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("AssinadorLivre.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property lupa_pasta() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("lupa_pasta", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MensagemErroCadeiaICPBrasilNaoCriada() As String
            Get
                Return ResourceManager.GetString("MensagemErroCadeiaICPBrasilNaoCriada", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MensagemErroCadeiaNaoICPBrasil() As String
            Get
                Return ResourceManager.GetString("MensagemErroCadeiaNaoICPBrasil", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
