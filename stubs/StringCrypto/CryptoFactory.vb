' Stand-in for the hidden string table of LicenseValidation (StringCrypto.CryptoFactory),
' which the source does not hold: decodes nothing. Every string lookup gives String.Empty;
' the hash and cipher factories hand out real algorithms.
Imports System.Security.Cryptography

Namespace StringCrypto

    Public NotInheritable Class CryptoFactory

        Private Sub New()
        End Sub

        ' The one string lookup; the table is not here, so every id reads as empty.
        Public Shared Function zwKBqQIGg(ByVal id As Integer) As String
            Return String.Empty
        End Function

        Public Shared Function DecryptString(ByVal id As Integer) As String
            Return zwKBqQIGg(id)
        End Function

        Public Shared Function GetString(ByVal id As Integer) As String
            Return zwKBqQIGg(id)
        End Function

        ' A 16-byte digest; callers read indexes up to 15.
        Public Shared Function TShQlqvdp(ByVal data As Byte()) As Byte()
            Using md5 As MD5 = MD5.Create()
                Return md5.ComputeHash(data)
            End Using
        End Function

        ' The one cipher factory; callers give it 32-byte keys and 16-byte IVs.
        Public Shared Function Hcb8msj6Z() As SymmetricAlgorithm
            Return Rijndael.Create()
        End Function

        Public Shared Function CreateAlgorithm() As SymmetricAlgorithm
            Return Hcb8msj6Z()
        End Function

    End Class

End Namespace
