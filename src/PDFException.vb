' Defines an application exception that carries a TipoErroPDF code alongside its message.
' Constructors given a code read their text from the MensagensDeErro resources. Constructors given
' only text or an inner exception set the code to Indefinido.
Imports System.Runtime.Serialization

<Serializable()> _
Public Class PDFException
  Inherits ApplicationException

  ''' <summary>
  ''' Each member's number becomes the suffix of its resource key.
  ''' </summary>
  Public Enum TipoErroPDF
    Indefinido = 1
    AberturaDoArquivoPDF = 2
    GravacaoDoArquivoPDF = 3
    RecuperacaoDataHoraServidor = 4
    AssinaturaDoArquivoPDF = 5
    WordNaoDisponivel = 6
    PDFCreatorNaoDisponivel = 7
    OpenOfficeORGNaoDisponivel = 8
    ConversaoGhostScript = 9
    DocumentoOfficeEmUso = 10
    ArquivoInexistente = 11
  End Enum

 
  Private pCodigoDeErro As TipoErroPDF
  Public ReadOnly Property CodigoDeErro() As TipoErroPDF
    Get
      Return pCodigoDeErro
    End Get
  End Property

  Sub New(ByVal CodigoDeErro As TipoErroPDF)
    ' VB's & turns the enum into its number, so AberturaDoArquivoPDF looks up "ERR_2". GetString
    ' returns Nothing when that key is absent.
    MyBase.New(My.Resources.MensagensDeErro.ResourceManager.GetString("ERR_" & CodigoDeErro))
    pCodigoDeErro = CodigoDeErro
  End Sub
  Sub New(ByVal CodigoDeErro As TipoErroPDF, ByVal innerException As Exception)
    MyBase.New(My.Resources.MensagensDeErro.ResourceManager.GetString("ERR_" & CodigoDeErro), innerException)
    pCodigoDeErro = CodigoDeErro
  End Sub
  Sub New(ByVal CodigoDeErro As TipoErroPDF, ByVal Mensagem As String)
    ' The caller's text follows the resource message after a single space.
    MyBase.New(My.Resources.MensagensDeErro.ResourceManager.GetString("ERR_" & CodigoDeErro) & " " & Mensagem)
    pCodigoDeErro = CodigoDeErro
  End Sub

  Sub New(ByVal message As String)
    MyBase.New(message)
    pCodigoDeErro = TipoErroPDF.Indefinido
  End Sub

  Sub New(ByVal message As String, ByVal innerException As Exception)
    MyBase.New(message, innerException)
    pCodigoDeErro = TipoErroPDF.Indefinido
  End Sub

  Sub New(ByVal innerException As Exception)
    MyBase.New(innerException.Message, innerException)
    pCodigoDeErro = TipoErroPDF.Indefinido
  End Sub

  ''' <summary>
  ''' Used by runtime serialization when the exception is deserialized.
  ''' </summary>
  Protected Sub New(ByVal info As SerializationInfo, _
                    ByVal context As StreamingContext)
    MyBase.New(info, context)
    pCodigoDeErro = TipoErroPDF.Indefinido
  End Sub

End Class
