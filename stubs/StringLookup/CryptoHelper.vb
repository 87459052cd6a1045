' Stand-in for the hidden-string table of the hardware-identity code (StringLookup.CryptoHelper),
' which the source does not hold. It decodes nothing: string lookups give String.Empty; the hash
' and cipher factories give real algorithms.
Imports System.Security.Cryptography

Namespace StringLookup

    Public NotInheritable Class CryptoHelper

        Public Shared Function GetString(ByVal id As Integer) As String
            Return String.Empty
        End Function

        Public Shared Function j3UeLM7KS(ByVal id As Integer) As String
            Return String.Empty
        End Function

        Public Shared Function iXxCZtdNf(ByVal data As Byte()) As Byte()
            Using hash As HashAlgorithm = SHA256.Create()
                Return hash.ComputeHash(data)
            End Using
        End Function

        Public Shared Function CreateAlgorithm() As SymmetricAlgorithm
            Return Rijndael.Create()
        End Function

    End Class

End Namespace
