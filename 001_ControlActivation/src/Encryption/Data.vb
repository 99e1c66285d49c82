Imports System.Text

Namespace Encryption

    ''' <summary>
    ''' Bytes to encrypt or decrypted, read and written as UTF-8 text or as Base64.
    ''' </summary>
    Public Class Data

        ''' <summary>
        ''' Starts empty, so a Data built with no argument gives an empty Base64 string and empty
        ''' text instead of failing.
        ''' </summary>
        Friend Bytes As Byte() = New Byte() {}

        Public Sub New()
        End Sub

        Public Sub New(ByVal text As String)
            Bytes = Encoding.UTF8.GetBytes(text)
        End Sub

        Friend Sub New(ByVal value As Byte())
            Bytes = value
        End Sub

        Public Property Base64() As String
            Get
                Return ToBase64()
            End Get
            Set(ByVal value As String)
                ' Decoding text that is not valid Base64 throws FormatException, and Bytes keeps
                ' its earlier value.
                Bytes = Convert.FromBase64String(value)
            End Set
        End Property

        Public Function ToBase64() As String
            Return Convert.ToBase64String(Bytes)
        End Function

        Public Overrides Function ToString() As String
            ' Bytes that are not valid UTF-8 decode with replacement characters rather than
            ' throwing.
            Return Encoding.UTF8.GetString(Bytes)
        End Function
    End Class
End Namespace
