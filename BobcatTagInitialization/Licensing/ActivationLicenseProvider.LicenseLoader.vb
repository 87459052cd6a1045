' Checks a license blob by verifying its signature over the blob's payload against a key set that
' is decrypted from an embedded resource on the first call and cached in CachedKeySet for later
' calls. Errors while loading the key are swallowed, so verification still runs with whatever
' CachedKeySet holds. The blob is a 4-byte length, that many signature bytes, then the payload.
' Any exception while parsing or verifying yields False.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography

Namespace Licensing
    Partial Friend Class ActivationLicenseProvider
        Inherits LicenseProvider

        Partial Friend Class LicenseLoader

            <MethodImpl(MethodImplOptions.NoInlining)>
            Friend Shared Function ValidateLicense(e As Byte()) As Boolean

                Try
                    Try
                        ' The key set is built only once; later calls reuse CachedKeySet without
                        ' touching the resource.
                        If CachedKeySet Is Nothing Then
                            Dim reader As New BinaryReader(
                                GetType(ActivationLicenseProvider).
                                Assembly.
                                GetManifestResourceStream(Support.StringResources.GetString(14778))
                            )

                            ' The read starts from the stream start so ReadBytes takes the whole
                            ' resource.
                            reader.BaseStream.Position = 0
                            Dim encrypted As Byte() = reader.ReadBytes(CInt(reader.BaseStream.Length))
                            ' Placeholder: supply the 32-byte key of the embedded key resource.
                            Dim key As Byte() = New Byte(31) {}
                            ' Placeholder: supply the 16-byte initialization vector of the embedded key resource.
                            Dim iv As Byte() = New Byte(15) {}
                            Dim Algorithm As SymmetricAlgorithm = Support.StringResources.CreateAlgorithm()

                            Algorithm.Mode = CipherMode.CBC

                            Dim Transform As ICryptoTransform = Algorithm.CreateDecryptor(key, iv)
                            Dim TMs As New MemoryStream()
                            Dim Cs As New CryptoStream(TMs, Transform, CryptoStreamMode.Write)
                            Cs.Write(encrypted, 0, encrypted.Length)
                            ' FlushFinalBlock makes the decryptor process the last block, so TMs
                            ' holds all of the decrypted data before ToArray is called.
                            Cs.FlushFinalBlock()
                            Dim Res() As Byte = TMs.ToArray()
                            TMs.Close()
                            Cs.Close()
                            reader.Close()
                            CachedKeySet = New ActivationLicenseProvider.LicenseKeySet(1024)
                            Dim ofs As Integer = 0
                            ' The modulus and exponent are always read first. The other six values
                            ' are read only when ofs has not yet reached the last byte of Res, so
                            ' a buffer holding just two values gives a key set without P, Q, DP,
                            ' DQ, InverseQ or D.
                            CachedKeySet.Modulus = New ActivationLicenseProvider.BigUnsignedNumber(ReadBlock(ofs, Res))
                            CachedKeySet.Exponent = New ActivationLicenseProvider.BigUnsignedNumber(ReadBlock(ofs, Res))
                            If Not (ofs >= Res.Length - 1) Then
                                CachedKeySet.P = New ActivationLicenseProvider.BigUnsignedNumber(ReadBlock(ofs, Res))
                                CachedKeySet.Q = New ActivationLicenseProvider.BigUnsignedNumber(ReadBlock(ofs, Res))
                                CachedKeySet.DP = New ActivationLicenseProvider.BigUnsignedNumber(ReadBlock(ofs, Res))
                                CachedKeySet.DQ = New ActivationLicenseProvider.BigUnsignedNumber(ReadBlock(ofs, Res))
                                CachedKeySet.InverseQ = New ActivationLicenseProvider.BigUnsignedNumber(ReadBlock(ofs, Res))
                                CachedKeySet.D = New ActivationLicenseProvider.BigUnsignedNumber(ReadBlock(ofs, Res))
                            End If

                        End If
                    Catch
                    End Try

                    ' A Nothing blob is rejected before any parsing.
                    If e Is Nothing Then Return False

                    Dim msm As New MemoryStream(e)
                    Dim br As New BinaryReader(msm)
                    msm.Position = 0
                    ' For example, a 152-byte blob with a prefix of 128 gives a 128-byte signature
                    ' and a payload of 152 - 4 - 128 = 20 bytes.
                    Dim sig() As Byte = br.ReadBytes(br.ReadInt32())
                    Dim plt() As Byte = br.ReadBytes(CInt(msm.Length - 4 - sig.Length))
                    br.Close()
                    If ActivationLicenseProvider.VerifySignature(CachedKeySet, plt, sig) Then
                        Return True
                    Else
                        Return False
                    End If
                Catch
                    ' A negative or oversized length prefix makes a ReadBytes count negative,
                    ' which throws and ends up here as False.
                    Return False
                End Try

            End Function

        End Class

    End Class
End Namespace
