Imports System.Security.Cryptography

''' <summary>
''' Oferece métodos para geração de hash.
''' </summary>
Public Class CertHash

    ''' <summary>
    ''' Obtém o hash da informação passada, usando o algoritmo especificado.
    ''' </summary>
    ''' <param name="Texto">Texto de entrada.</param>
    ''' <param name="AlgoritmoDeHash">Algoritmo de hash.</param>
    ''' <returns>Hash do texto especificado.</returns>
    ''' <remarks>Valores de AlgoritmoDeHash:
    ''' <list type="table">
    ''' <listheader>
    ''' <term>Hash</term>
    ''' <description>Descrição</description>
    ''' </listheader>
    ''' <item>
    ''' <term>MD5</term>
    ''' <description>MD5</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA1</term>
    ''' <description>SHA-1</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA256</term>
    ''' <description>SHA-256</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA384</term>
    ''' <description>SHA-384</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA512</term>
    ''' <description>SHA-512</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Shared Function ObtemHash(ByVal Texto As String, ByVal AlgoritmoDeHash As HashAlgorithm) As Byte()
        Try
            ' The text is hashed as UTF-8, which gives ASCII text its ASCII bytes; a null text
            ' fails here and is reported as CertDigitalException.
            Dim TextoBuffer() As Byte = System.Text.Encoding.UTF8.GetBytes(Texto)

            Return AlgoritmoDeHash.ComputeHash(TextoBuffer)
        Catch ex As Exception
            ' Every failure reaches the caller as CertDigitalException, with the original error as
            ' the inner exception.
            Throw New CertDigitalException("Erro ao gerar hash de texto.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Obtém o hash da informação passada, usando o algoritmo especificado.
    ''' </summary>
    ''' <param name="Dados">Texto de entrada.</param>
    ''' <param name="AlgoritmoDeHash">Algoritmo de hash.</param>
    ''' <returns>Hash do buffer especificado.</returns>
    ''' <remarks>Valores de AlgoritmoDeHash:
    ''' <list type="table">
    ''' <listheader>
    ''' <term>Hash</term>
    ''' <description>Descrição</description>
    ''' </listheader>
    ''' <item>
    ''' <term>MD5</term>
    ''' <description>MD5</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA1</term>
    ''' <description>SHA-1</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA256</term>
    ''' <description>SHA-256</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA384</term>
    ''' <description>SHA-384</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA512</term>
    ''' <description>SHA-512</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Shared Function ObtemHash(ByVal Dados() As Byte, ByVal AlgoritmoDeHash As HashAlgorithm) As Byte()
        Try
            Return AlgoritmoDeHash.ComputeHash(Dados)
        Catch ex As Exception
            Throw New CertDigitalException("Erro ao gerar hash de buffer.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Obtém o hash do arquivo especificado, usando o algoritmo de hash informado.
    ''' </summary>
    ''' <param name="Arquivo">Arquivo a ser lido.</param>
    ''' <param name="AlgoritmoDeHash">Algoritmo de hash a ser utilizado.</param>
    ''' <returns>Hash do arquivo.</returns>
    ''' <remarks>Valores de AlgoritmoDeHash:
    ''' <list type="table">
    ''' <listheader>
    ''' <term>Hash</term>
    ''' <description>Descrição</description>
    ''' </listheader>
    ''' <item>
    ''' <term>MD5</term>
    ''' <description>MD5</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA1</term>
    ''' <description>SHA-1</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA256</term>
    ''' <description>SHA-256</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA384</term>
    ''' <description>SHA-384</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA512</term>
    ''' <description>SHA-512</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Shared Function ObtemHashDeArquivo(ByVal Arquivo As String, ByVal AlgoritmoDeHash As HashAlgorithm) As Byte()
        Dim fs As System.IO.FileStream = Nothing
        Try
            Dim TamanhoBufferEmKB As Integer = 128

            ' VB array bounds are upper indices, so each buffer holds 128 * 1024 + 1 = 131073
            ' bytes, and Read asks for up to that many.
            Dim buffer(TamanhoBufferEmKB * 1024) As Byte
            Dim buffer2(TamanhoBufferEmKB * 1024) As Byte
            Dim nLen As Integer
            Dim tamanhoArquivo As Long, acumuladorDeBytes As Long
            fs = New System.IO.FileStream(Arquivo, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read, TamanhoBufferEmKB * 1024)

            tamanhoArquivo = fs.Length
            acumuladorDeBytes = 0

            While acumuladorDeBytes < tamanhoArquivo
                ' Faz a leitura do arquivo e altera o status da variável "nLen"
                nLen = fs.Read(buffer, 0, buffer.Length)

                ' Soma em "acumuladorDeBytes" a quantidade de bytes que foi lida e
                ' assinala esse valor à variável "acumuladorDeBytes"
                acumuladorDeBytes = acumuladorDeBytes + nLen

                ' Only the read that reaches the file length may call TransformFinalBlock; every
                ' earlier chunk must go through TransformBlock, or the hash would cover only part
                ' of the file.
                If acumuladorDeBytes <> tamanhoArquivo Then
                    ' buffer2 only receives the copy that TransformBlock writes out; it is the
                    ' same size as buffer so any nLen fits.
                    AlgoritmoDeHash.TransformBlock(buffer, 0, nLen, buffer2, 0)
                Else
                    AlgoritmoDeHash.TransformFinalBlock(buffer, 0, nLen)
                End If
            End While

            ' An empty file never enters the loop, so the hash is finalized here with zero bytes;
            ' without this, reading Hash below would throw because the computation was never
            ' completed.
            If tamanhoArquivo = 0 Then
                AlgoritmoDeHash.TransformFinalBlock(buffer, 0, 0)
            End If

            fs.Close()

            Dim hash() As Byte

            hash = AlgoritmoDeHash.Hash
            ' Clear disposes the caller's algorithm object, so the same instance cannot be passed
            ' in again; Hash must be read before this line.
            AlgoritmoDeHash.Clear()

            Return hash
        Catch ex As Exception
            If fs IsNot Nothing Then fs.Close()
            Throw New CertDigitalException("Erro ao gerar hash de arquivo.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Obtém o hash do stream especificado, usando o algoritmo de hash informado.
    ''' </summary>
    ''' <param name="fs">Stream a ser lido.</param>
    ''' <param name="AlgoritmoDeHash">Algoritmo de hash a ser utilizado.</param>
    ''' <returns>Hash do stream.</returns>
    ''' <remarks>Valores de AlgoritmoDeHash:
    ''' <list type="table">
    ''' <listheader>
    ''' <term>Hash</term>
    ''' <description>Descrição</description>
    ''' </listheader>
    ''' <item>
    ''' <term>MD5</term>
    ''' <description>MD5</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA1</term>
    ''' <description>SHA-1</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA256</term>
    ''' <description>SHA-256</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA384</term>
    ''' <description>SHA-384</description>
    ''' </item>
    ''' <item>
    ''' <term>SHA512</term>
    ''' <description>SHA-512</description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    Public Shared Function ObtemHash(ByVal fs As System.IO.Stream, ByVal AlgoritmoDeHash As HashAlgorithm) As Byte()
        Try
            Dim TamanhoBufferEmKB As Integer = 8
            Dim nLen As Integer

            ' Holds 8 * 1024 + 1 = 8193 bytes.
            Dim buffer(TamanhoBufferEmKB * 1024) As Byte
            Dim buffer2(TamanhoBufferEmKB * 1024) As Byte
            Dim tamanhoArquivo As Long, acumuladorDeBytes As Long

            ' Length needs a seekable stream; otherwise the NotSupportedException is reported as
            ' CertDigitalException.
            tamanhoArquivo = fs.Length
            acumuladorDeBytes = 0

            ' Faz a leitura do arquivo e altera o status da variável "nLen"
            nLen = fs.Read(buffer, 0, buffer.Length)

            ' Reading starts at the stream's current position and stops when Read returns 0.
            While nLen > 0
                AlgoritmoDeHash.TransformBlock(buffer, 0, nLen, buffer2, 0)

                ' Faz a leitura do arquivo e altera o status da variável "nLen"
                nLen = fs.Read(buffer, 0, buffer.Length)

                ' Soma em "acumuladorDeBytes" a quantidade de bytes que foi lida e
                ' assinala esse valor à variável "acumuladorDeBytes"
                acumuladorDeBytes = acumuladorDeBytes + nLen
            End While

            ' All data went through TransformBlock, so an empty final block completes the hash;
            ' this also covers an empty stream.
            AlgoritmoDeHash.TransformFinalBlock(buffer, 0, 0)

            ' The caller's stream is closed here and cannot be reused afterwards.
            fs.Close()

            Dim hash() As Byte

            hash = AlgoritmoDeHash.Hash
            ' Clear disposes the caller's algorithm object, so it cannot be reused.
            AlgoritmoDeHash.Clear()

            Return hash
        Catch ex As Exception
            Throw New CertDigitalException("Erro ao gerar hash de stream.", ex)
        End Try
    End Function
End Class
