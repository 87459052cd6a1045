' Checks a licence blob against a key set that is loaded once into a shared cache. On the first
' call, an embedded resource is read, decrypted in CBC mode and parsed as a series of
' length-prefixed numbers. These are the modulus and exponent, followed by the private components
' when enough bytes remain. The input is then split into a length-prefixed data part and a
' trailing signature, and both go to VerifyData with the cached keys. Every exception ends in
' False rather than propagating.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography

Partial Friend Class KeyLicenseProvider
    Inherits System.ComponentModel.LicenseProvider

    Partial Friend Class LicenseSettings

        <MethodImpl(MethodImplOptions.NoInlining)>
        Friend Shared Function ValidateLicense(ByVal e() As Byte) As Boolean
            Try
                ' The inner Try keeps a failure while loading the keys from stopping the check of
                ' e; verification then runs with whatever CachedKeys holds.
                Try
                    ' CachedKeys is shared by all calls, so the resource is read and decrypted
                    ' only while it is still Nothing.
                    If LicenseSettings.CachedKeys Is Nothing Then
                        Dim binReader1 As New IO.BinaryReader(Type.GetTypeFromHandle(ResourceLocator.GetTypeHandle(33554492)).Assembly.GetManifestResourceStream(StringCrypto.CryptoFactory.DecryptString(7714)))
                        binReader1.BaseStream.Position = 0
                        Dim encryptedLicenseXml() As Byte = binReader1.ReadBytes(CInt(binReader1.BaseStream.Length)) ' Get the size of the file as an int, then read that many bytes.

                        ' Placeholder: supply the 32-byte licence decryption key.
                        Dim key() As Byte = New Byte(31) {}
                        ' Placeholder: supply the 16-byte initialisation vector.
                        Dim iv() As Byte = New Byte(15) {}

                        Dim symmetricKey As SymmetricAlgorithm = StringCrypto.CryptoFactory.CreateAlgorithm()
                        symmetricKey.Mode = CipherMode.CBC
                        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(key, iv)
                        Dim memoryStream As New MemoryStream
                        Dim cryptoSteam As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Write)
                        cryptoSteam.Write(encryptedLicenseXml, 0, encryptedLicenseXml.Length)
                        ' FlushFinalBlock decrypts the last block and removes padding; without it
                        ' the end of the plaintext would be missing from memoryStream.
                        cryptoSteam.FlushFinalBlock()
                        Dim decryptedBytes() As Byte = memoryStream.ToArray

                        memoryStream.Close()
                        cryptoSteam.Close()
                        binReader1.Close()

                        LicenseSettings.CachedKeys = New LicenseKeyParts(1024)
                        Dim pointer As Integer = 0
                        KeyLicenseProvider.LicenseSettings.CachedKeys.Modulus = New KeyNumber(ReadLengthPrefixed(pointer, decryptedBytes))
                        KeyLicenseProvider.LicenseSettings.CachedKeys.Exponent = New KeyNumber(ReadLengthPrefixed(pointer, decryptedBytes))
                        ' The private fields are read only if at least two bytes remain after the
                        ' exponent; with 300 decrypted bytes and pointer at 299 they are skipped.
                        If pointer < decryptedBytes.Length - 1 Then
                            LicenseSettings.CachedKeys.D = New KeyNumber(ReadLengthPrefixed(pointer, decryptedBytes))
                            LicenseSettings.CachedKeys.P = New KeyNumber(ReadLengthPrefixed(pointer, decryptedBytes))
                            LicenseSettings.CachedKeys.Q = New KeyNumber(ReadLengthPrefixed(pointer, decryptedBytes))
                            LicenseSettings.CachedKeys.DP = New KeyNumber(ReadLengthPrefixed(pointer, decryptedBytes))
                            LicenseSettings.CachedKeys.DQ = New KeyNumber(ReadLengthPrefixed(pointer, decryptedBytes))
                            LicenseSettings.CachedKeys.InverseQ = New KeyNumber(ReadLengthPrefixed(pointer, decryptedBytes))
                        End If
                    End If
                Catch
                End Try
                ' A Nothing input fails only after the key cache has been attempted.
                If e Is Nothing Then Return False
                Dim memStream As New MemoryStream(e)
                Dim binReader As New BinaryReader(memStream)
                memStream.Position = 0
                ' BinaryReader reads a 4-byte little-endian length, then that many data bytes.
                Dim publicKey() As Byte = binReader.ReadBytes(binReader.ReadInt32())
                ' The signature is everything after the prefix and the data; for a 200-byte e with
                ' prefix 64, that gives 200 - 4 - 64 = 132 bytes.
                Dim signature() As Byte = binReader.ReadBytes(CInt(memStream.Length - 4 - publicKey.Length))
                binReader.Close()
                If KeyLicenseProvider.VerifyData(LicenseSettings.CachedKeys, signature, publicKey) Then
                    Return True
                End If
                Return False
            Catch
                ' Any read or verification error, such as a negative length prefix, reports
                ' failure.
                Return False
            End Try
        End Function

    End Class
End Class
