' Stand-in for the cipher factory of the licence record code (Rfid), which the source does not
' hold: it gives a real symmetric algorithm.
Imports System.Security.Cryptography

Public NotInheritable Class Rfid

    Public Shared Function CreateSymmetricAlgorithm() As SymmetricAlgorithm
        Return Rijndael.Create()
    End Function

End Class
