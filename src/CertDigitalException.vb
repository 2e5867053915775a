''' <summary>
''' Carries a TipoErroCertDigital code and optional extra text for certificate errors. Message
''' builds a fixed Portuguese description from the code and appends the extra text, and the shared
''' GeraErro helpers construct the exception and throw it.
''' </summary>
<Serializable()> Public Class CertDigitalException
    Inherits ApplicationException
    Public Enum TipoErroCertDigital
        Indefinido = 1
        CertificadoNaoSelecionado = 2
        SemCertificadosParaSelecao = 3
        ValidacaoDoCertificadoDigital = 4
        AberturaDoCertificadoDigital = 5
        CertificadoDigitalInvalido = 6
        CertificadoSemChavePrivada = 7
    End Enum
    ''' <summary>
    ''' The constructors that take only a message or serialization data leave this at 0. No enum
    ''' member or Select case matches 0, so Message then returns just the extra text.
    ''' </summary>
    Private pCodigoErro As TipoErroCertDigital
    Private pMensagemExtra As String
    Public ReadOnly Property CodigoDeErro As TipoErroCertDigital
        Get
            CodigoDeErro = pCodigoErro
        End Get
    End Property

    ''' <summary>
    ''' Both helpers always throw and never return.
    ''' </summary>
    Public Shared Sub GeraErro(ByVal Codigo As TipoErroCertDigital, Optional ByVal MensagemExtra As String = "")
        Throw New CertDigitalException(Codigo, MensagemExtra)
    End Sub

    Public Shared Sub GeraErro(ByVal Codigo As TipoErroCertDigital, ByVal ex As Exception, Optional ByVal MensagemExtra As String = "")
        Throw New CertDigitalException(Codigo, ex, MensagemExtra)
    End Sub
    Public Overrides ReadOnly Property Message As String
        Get
            Dim S As String = ""
            Select Case pCodigoErro
                Case TipoErroCertDigital.Indefinido : S = "Erro indefinido."
                Case TipoErroCertDigital.CertificadoNaoSelecionado : S = "Nenhum certificado selecionado"
                Case TipoErroCertDigital.SemCertificadosParaSelecao : S = "Não existe certificados selecionáveis com os filtros especificados"
                Case TipoErroCertDigital.ValidacaoDoCertificadoDigital : S = "Não foi possível validar o certificado digital"
                Case TipoErroCertDigital.AberturaDoCertificadoDigital : S = "Problema desconhecido na abertura do Certificado Digital"
                Case TipoErroCertDigital.CertificadoDigitalInvalido : S = "O Certificado Digital foi revogado ou sua validade está expirada. Solicite um novo a sua Autoridade de Registro."
                Case TipoErroCertDigital.CertificadoSemChavePrivada : S = "Não existe chave privada associada ao certificado."
            End Select
            ' A line break is added only when both parts are non-empty. For example, code 2 with
            ' extra "X" gives "Nenhum certificado selecionado", a CrLf, then "X". With extra "",
            ' it gives the description alone.
            Return S & CStr(IIf(pMensagemExtra <> "" And S <> "", vbCrLf, "")) & pMensagemExtra
        End Get
    End Property
    Public Sub New(ByVal Codigo As TipoErroCertDigital, ByVal MensagemExtra As String)
        pCodigoErro = Codigo
        pMensagemExtra = MensagemExtra
    End Sub

    Public Sub New(ByVal Codigo As TipoErroCertDigital)
        pCodigoErro = Codigo
        pMensagemExtra = ""
    End Sub

    Public Sub New(ByVal Codigo As TipoErroCertDigital, ByVal ex As Exception, Optional ByVal MensagemExtra As String = "")
        ' The extra text goes to the base class message, but the Message override does not read
        ' it. What matters here is keeping ex as the InnerException.
        MyBase.New(MensagemExtra, ex)
        pCodigoErro = Codigo
        pMensagemExtra = MensagemExtra
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
        pMensagemExtra = message
    End Sub

    ''' <summary>
    ''' pCodigoErro and pMensagemExtra are not read from info. After deserialization they keep their
    ''' default values.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class
