Partial Friend Class KeyLicenseProvider

    ''' <summary>
    ''' The parts of an RSA key. KeySize is the size in bits it was made for; the private parts
    ''' are Nothing for a public key.
    ''' </summary>
    Friend Class LicenseKeyParts
        Friend KeySize As Integer
        Friend Modulus As KeyNumber
        Friend Exponent As KeyNumber
        Friend D As KeyNumber
        Friend P As KeyNumber
        Friend Q As KeyNumber
        Friend DP As KeyNumber
        Friend DQ As KeyNumber
        Friend InverseQ As KeyNumber

        Friend Sub New(ByVal keySize As Integer)
            Me.KeySize = keySize
        End Sub
    End Class

    ''' <summary>
    ''' An unsigned number kept as its bytes, most significant first.
    ''' </summary>
    Friend Class KeyNumber
        Friend ReadOnly Value As Byte()

        Friend Sub New(ByVal value As Byte())
            Me.Value = value
        End Sub
    End Class

End Class
