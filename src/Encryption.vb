Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Encryption

    ''' <summary>
    ''' Bytes to encrypt or decrypted, made from and read as text one byte a character.
    ''' </summary>
    Public Class Data
        Private Shared ReadOnly _encoding As Encoding = Encoding.GetEncoding("iso-8859-1")
        Public Bytes As Byte() = New Byte() {}

        Public Sub New()
        End Sub

        Public Sub New(ByVal Text As String)
            Bytes = _encoding.GetBytes(Text)
        End Sub

        Public Sub New(ByVal Bytes As Byte())
            Me.Bytes = Bytes
        End Sub

        Public Overrides Function ToString() As String
            Return _encoding.GetString(Bytes)
        End Function
    End Class

    ''' <summary>
    ''' Encrypts and decrypts with one secret key through Rijndael, the one provider. The key text
    ''' is hashed to the algorithm's largest key size, so any text serves as a key.
    ''' </summary>
    Public Class Symmetric
        Public Enum Provider
            Rijndael
        End Enum

        Private Const DefaultIV As String = "FDFApp.Encryption.Symmetric"
        Private ReadOnly _algorithm As SymmetricAlgorithm
        Public Key As New Data

        Public Sub New(ByVal EncryptionProvider As Provider, ByVal useDefaultInitializationVector As Boolean)
            _algorithm = New RijndaelManaged
            ' Otherwise the algorithm keeps the random vector it was made with.
            If useDefaultInitializationVector Then _algorithm.IV = Sized(New Data(DefaultIV).Bytes, _algorithm.BlockSize \ 8)
        End Sub

        Private Shared Function Sized(ByVal Bytes As Byte(), ByVal Length As Integer) As Byte()
            Dim hash As Byte() = SHA256.Create().ComputeHash(Bytes)
            ReDim Preserve hash(Length - 1)
            Return hash
        End Function

        Private Function Transform(ByVal Source As Stream, ByVal Encrypting As Boolean) As Data
            Dim keyBytes As Byte() = Sized(Key.Bytes, _algorithm.LegalKeySizes(0).MaxSize \ 8)
            Dim transformer As ICryptoTransform
            If Encrypting Then
                transformer = _algorithm.CreateEncryptor(keyBytes, _algorithm.IV)
            Else
                transformer = _algorithm.CreateDecryptor(keyBytes, _algorithm.IV)
            End If
            Dim result As New MemoryStream
            Dim crypto As New CryptoStream(result, transformer, CryptoStreamMode.Write)
            Try
                Source.CopyTo(crypto)
            Finally
                ' Closing writes the final block; a wrong key throws here when decrypting.
                crypto.Close()
            End Try
            Return New Data(result.ToArray)
        End Function

        Public Function Encrypt(ByVal Source As Stream) As Data
            Return Transform(Source, True)
        End Function

        ''' <summary>
        ''' Throws a CryptographicException when the data was not encrypted with this key.
        ''' </summary>
        Public Function Decrypt(ByVal Source As Stream) As Data
            Return Transform(Source, False)
        End Function
    End Class

    ''' <summary>
    ''' Public-key encryption; its callers create it and use none of it yet.
    ''' </summary>
    Public Class Asymmetric
    End Class

End Namespace
