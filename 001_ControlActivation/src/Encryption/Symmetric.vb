Imports System.Security.Cryptography

Namespace Encryption

    ''' <summary>
    ''' Symmetric encryption of Data with a key given as Data. The key text is hashed with SHA-256
    ''' into the provider's key, so a key of any length serves.
    ''' </summary>
    Public Class Symmetric

        Public Enum Provider
            Rijndael
        End Enum

        Private ReadOnly mAlgorithm As SymmetricAlgorithm

        Public Sub New(ByVal provider As Provider, ByVal useDefaultInitializationVector As Boolean)
            mAlgorithm = New RijndaelManaged()
            ' The default vector is all zeros, so the same text and key always give the same
            ' encrypted text; otherwise each instance draws its own.
            If useDefaultInitializationVector Then
                mAlgorithm.IV = New Byte(mAlgorithm.BlockSize \ 8 - 1) {}
            End If
        End Sub

        Public Function Encrypt(ByVal d As Data, ByVal key As Data) As Data
            Return Transform(d, key, True)
        End Function

        Public Function Decrypt(ByVal encryptedData As Data, ByVal key As Data) As Data
            Return Transform(encryptedData, key, False)
        End Function

        Private Function Transform(ByVal d As Data, ByVal key As Data, ByVal encrypting As Boolean) As Data
            Using sha As New SHA256Managed()
                mAlgorithm.Key = sha.ComputeHash(key.Bytes)
            End Using
            Dim transformer As ICryptoTransform
            If encrypting Then
                transformer = mAlgorithm.CreateEncryptor()
            Else
                transformer = mAlgorithm.CreateDecryptor()
            End If
            Using transformer
                Return New Data(transformer.TransformFinalBlock(d.Bytes, 0, d.Bytes.Length))
            End Using
        End Function
    End Class
End Namespace
