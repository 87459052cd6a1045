' Stand-in for the hidden-string table of the licence code (Support.StringResources), which the
' source does not hold. It decodes nothing: string lookups give String.Empty and flag lookups
' False; the hash and cipher factories give real algorithms.
Imports System.Security.Cryptography

Namespace Support

    Public NotInheritable Class StringResources

        Public Shared Function GetString(ByVal id As Integer) As String
            Return String.Empty
        End Function

        Public Shared Function PhdOLomeEa(ByVal id As Integer) As String
            Return String.Empty
        End Function

        Public Shared Function CheckFlag(ByVal id As Integer) As Boolean
            Return False
        End Function

        Public Shared Function ComputeHash(ByVal data As Byte()) As Byte()
            Using hash As HashAlgorithm = SHA256.Create()
                Return hash.ComputeHash(data)
            End Using
        End Function

        Public Shared Function CreateCipher() As SymmetricAlgorithm
            Return Rijndael.Create()
        End Function

        Public Shared Function CreateAlgorithm() As SymmetricAlgorithm
            Return Rijndael.Create()
        End Function

        Public Shared Function YUFOjLD2Ke() As SymmetricAlgorithm
            Return Rijndael.Create()
        End Function

    End Class

End Namespace
