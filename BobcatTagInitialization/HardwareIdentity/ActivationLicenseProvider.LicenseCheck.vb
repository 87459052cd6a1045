' Checks a license blob against a key set that is decrypted from an embedded resource and cached
' in the shared LicenseData. IsLicenseValid loads that key set on first use, splits the blob into
' a length-prefixed first block and a trailing block, and passes both with the key set to
' VerifySignature; a parsing error yields False.
Imports System.ComponentModel
Imports System.Security.Cryptography

Namespace HardwareIdentity
Partial Friend Class ActivationLicenseProvider
    Inherits LicenseProvider

    Partial Friend Class LicenseCheck

        Friend Shared Function IsLicenseValid(ByVal e() As Byte) As Boolean
            Try
                ' Key loading runs only while LicenseData is Nothing, so later calls reuse the
                ' cached key set.
                If LicenseData Is Nothing Then
                    Dim n As New IO.BinaryReader(GetType(ActivationLicenseProvider).Assembly.GetManifestResourceStream("Su")) : n.BaseStream.Position = 0
                    Dim o() As Byte = n.ReadBytes(n.BaseStream.Length)

                    Dim p() As Byte = New Byte(31) {} ' placeholder key
                    Dim q() As Byte = New Byte(15) {} ' placeholder IV
                    Dim r As SymmetricAlgorithm = Rijndael.Create : r.Mode = CipherMode.CBC
                    Dim s As ICryptoTransform = r.CreateDecryptor(p, q)
                    Dim t As New IO.MemoryStream
                    Dim u As New CryptoStream(t, s, CryptoStreamMode.Write)
                    ' FlushFinalBlock pushes the last CBC block through the decryptor, so t holds
                    ' the complete plaintext before ToArray.
                    u.Write(o, 0, o.Length) : u.FlushFinalBlock()
                    Dim v() As Byte = t.ToArray()
                    t.Close() : u.Close() : n.Close()

                    LicenseData = New Licensing.ActivationLicenseProvider.LicenseKeySet(1024)

                    Dim w As Integer = 0
                    LicenseData.Modulus = New Licensing.ActivationLicenseProvider.BigUnsignedNumber(ReadSegment(w, v))
                    LicenseData.Exponent = New Licensing.ActivationLicenseProvider.BigUnsignedNumber(ReadSegment(w, v))
                    ' Modulus and Exponent are always read; the six private components follow only
                    ' when w has not yet reached the last byte of v.
                    If w < v.Length - 1 Then
                        LicenseData.P = New Licensing.ActivationLicenseProvider.BigUnsignedNumber(ReadSegment(w, v))
                        LicenseData.Q = New Licensing.ActivationLicenseProvider.BigUnsignedNumber(ReadSegment(w, v))
                        LicenseData.DP = New Licensing.ActivationLicenseProvider.BigUnsignedNumber(ReadSegment(w, v))
                        LicenseData.DQ = New Licensing.ActivationLicenseProvider.BigUnsignedNumber(ReadSegment(w, v))
                        LicenseData.InverseQ = New Licensing.ActivationLicenseProvider.BigUnsignedNumber(ReadSegment(w, v))
                        LicenseData.D = New Licensing.ActivationLicenseProvider.BigUnsignedNumber(ReadSegment(w, v))
                    End If
                End If
            Catch
            End Try
            ' The key set is loaded before this test, so even a Nothing argument fills the cache.
            If (e Is Nothing) Then Return False
            Try
                Dim x As New IO.MemoryStream(e)
                Dim y As New IO.BinaryReader(x)
                x.Position = 0
                ' The blob starts with a little-endian Int32 length; for example, 140 bytes with
                ' prefix 128 gives z of 128 bytes and aa of 140 - 4 - 128 = 8 bytes.
                Dim z() As Byte = y.ReadBytes(y.ReadInt32())
                Dim aa() As Byte = y.ReadBytes(x.Length - 4 - z.Length)
                y.Close()

                If (Licensing.ActivationLicenseProvider.VerifySignature(LicenseData, aa, z)) Then Return True
                Return False
            Catch
                ' A negative length prefix makes ReadBytes throw, which ends here as False.
                Return False
            End Try
        End Function
    End Class

End Class
End Namespace
