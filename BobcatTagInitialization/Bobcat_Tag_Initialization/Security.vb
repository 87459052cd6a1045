Namespace Bobcat_Tag_Initialization
Module Security

    ''' <summary>
    ''' The options password is stored and compared only as this value: the SHA-256 hash of the
    ''' UTF-8 text, as a lower-case hex string. frmMain calls it as Security.EncryptStringSHA256
    ''' and frmOptions bare, so both reach this one function.
    ''' </summary>
    Friend Function EncryptStringSHA256(ByVal Value As String) As String
        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Dim hash As Byte() = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Value))
            Dim sb As New System.Text.StringBuilder(hash.Length * 2)
            For Each b As Byte In hash
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

End Module
End Namespace
