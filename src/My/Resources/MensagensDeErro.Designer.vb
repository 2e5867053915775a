Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  Uma classe de recurso de tipo de alta segurança, para pesquisar cadeias de caracteres localizadas etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class MensagensDeErro

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Retorna a instância de ResourceManager armazenada em cache usada por essa classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("AssinadorLivre.MensagensDeErro", GetType(MensagensDeErro).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Substitui a propriedade CurrentUICulture do thread atual para todas as
        '''  pesquisas de recursos que usam essa classe de recurso de tipo de alta segurança.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property ERR_1() As String
            Get
                Return ResourceManager.GetString("ERR_1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERR_10() As String
            Get
                Return ResourceManager.GetString("ERR_10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERR_11() As String
            Get
                Return ResourceManager.GetString("ERR_11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERR_2() As String
            Get
                Return ResourceManager.GetString("ERR_2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERR_3() As String
            Get
                Return ResourceManager.GetString("ERR_3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERR_4() As String
            Get
                Return ResourceManager.GetString("ERR_4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERR_5() As String
            Get
                Return ResourceManager.GetString("ERR_5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERR_6() As String
            Get
                Return ResourceManager.GetString("ERR_6", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERR_7() As String
            Get
                Return ResourceManager.GetString("ERR_7", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERR_8() As String
            Get
                Return ResourceManager.GetString("ERR_8", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERR_9() As String
            Get
                Return ResourceManager.GetString("ERR_9", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
