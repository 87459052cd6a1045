' Builds machine-bound license strings from hardware identifiers and wraps them into formatted
' activation and license keys. BuildFingerprint hashes up to six hardware values under a shared
' lock and joins chosen hash bytes into a serial. GenerateActivationKey and RefreshLicenseCode
' share one pipeline: build a plain string, apply KeyPrefix, encrypt it with EncryptPayload,
' hex-format 16 bytes of the Base64 text, then add resource text and separators. With IncludeIV
' set, GenerateActivationKey first refreshes the shared LicenseCode and then stores its result in
' LastActivationKey. The remaining members wrap check-value, decoding, signature and file I/O
' helpers.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text

Namespace Licensing
Partial Friend Class ActivationLicenseProvider
    Inherits LicenseProvider

    ''' <summary>
    ''' Shared lock object that serializes BuildFingerprint, so concurrent callers do not interleave
    ''' reads of the cached key.
    ''' </summary>
    Friend Shared [SyncLock] As Object = New Object()
    ''' <summary>
    ''' Must be set before GenerateActivationKey(True) or RefreshLicenseCode runs, because both read
    ''' KeyPrefix.Length and a Nothing value throws NullReferenceException.
    ''' </summary>
    Friend Shared KeyPrefix As String
    ''' <summary>
    ''' Checked in BuildFingerprint only when verifyCached is True and the value is at least 29
    ''' characters long.
    ''' </summary>
    Private Shared _cachedLicenseKey As String
    ''' <summary>
    ''' Reused by RefreshLicenseCode as the license source only when it holds at least 29
    ''' characters; otherwise hardware IDs are queried.
    ''' </summary>
    Private Shared _machineSerial As String
    ''' <summary>
    ''' Assigned only by GenerateActivationKey when IncludeIV is True, so calls with False leave it
    ''' unchanged.
    ''' </summary>
    Friend Shared LastActivationKey As String
    ''' <summary>
    ''' Overwritten by every RefreshLicenseCode call, which first clears it and then rebuilds it.
    ''' </summary>
    Friend Shared LicenseCode As String

#Region "Serial Number Generator"
    ''' <summary>
    ''' Each flag chooses between hashing a real hardware ID and rehashing the serial built so far,
    ''' so the result depends only on the machine and the set of enabled components.
    ''' </summary>
    Friend Shared Function BuildFingerprint(ByVal useCpu As Boolean, ByVal useMac As Boolean, ByVal useBaseboard As Boolean, ByVal useDisk As Boolean, ByVal useRegistry As Boolean, ByVal useBios As Boolean, ByVal verifyCached As Boolean) As String

        'General values
        'Length 29

        'Lock serial number checks
        SyncLock [SyncLock]

            ' The cached key is checked only when it is present and at least 29 characters, so
            ' shorter or Nothing values skip verification.
            If verifyCached = True Then
                If _cachedLicenseKey IsNot Nothing Then
                    If _cachedLicenseKey.Length >= 29 Then

                        'Verify serial number
                        VerifyFingerprint(_cachedLicenseKey, useCpu, useMac, useBaseboard, useDisk, useRegistry, useBios)
                    End If
                End If
            End If

            'Get the serial
            Dim Serial As String = ""

            'COMPONENT 1 - REG
            If useRegistry = True Then
                ' Registry is the first component, so when it is disabled the serial starts from a
                ' fixed resource string instead.
                Dim Guid As String = HardwareIdentity.ActivationLicenseProvider.GetSystemId()

                ' Two bytes, at indexes 3 and 11, are taken from the hash and formatted with
                ' resource 9944 to become this component's part of the serial.
                Dim TempBytes() As Byte = Support.StringResources.ComputeHash(Encoding.Unicode.GetBytes(Guid))

                Serial = TempBytes(3).ToString(Support.StringResources.GetString(9944))
                Serial = Serial & TempBytes(11).ToString(Support.StringResources.GetString(9944)) & Support.StringResources.GetString(8278)
            Else
                ' Seeding with a fixed resource string gives the later fallback branches known
                ' text to hash when the registry is excluded.
                Serial = Support.StringResources.GetString(9952)
            End If

            'COMPONENT 2 - CPU
            If useCpu = True Then

                Dim Guid As String = HardwareIdentity.ActivationLicenseProvider.GetProcessorId()

                Dim TempBytes() As Byte = Support.StringResources.ComputeHash(Encoding.Unicode.GetBytes(Guid))

                Serial &= TempBytes(3).ToString(Support.StringResources.GetString(9944))
                Serial = Serial & TempBytes(11).ToString(Support.StringResources.GetString(9944)) & Support.StringResources.GetString(8278)
            Else

                ' With the CPU excluded, the serial built so far is hashed and bytes 6 and 7 are
                ' used, so the serial keeps its shape without this hardware.
                Dim TempBytes() As Byte = Support.StringResources.ComputeHash(Encoding.Unicode.GetBytes(Serial))
                Serial &= TempBytes(6).ToString(Support.StringResources.GetString(9944))
                Serial = Serial & TempBytes(7).ToString(Support.StringResources.GetString(9944)) & Support.StringResources.GetString(8278)
            End If

            'COMPONENT 3 - MAC
            If useMac = True Then

                Dim Guid As String = HardwareIdentity.ActivationLicenseProvider.GetMacAddress()

                Dim TempBytes() As Byte = Support.StringResources.ComputeHash(Encoding.Unicode.GetBytes(Guid))

                Serial &= TempBytes(3).ToString(Support.StringResources.GetString(9944))
                Serial = Serial & TempBytes(11).ToString(Support.StringResources.GetString(9944)) & Support.StringResources.GetString(8278)
            Else

                ' The MAC fallback takes bytes 15 and 7 from the serial built so far, which differ
                ' from the CPU pair, so two disabled components do not repeat each other.
                Dim TempBytes() As Byte = Support.StringResources.ComputeHash(Encoding.Unicode.GetBytes(Serial))
                Serial &= TempBytes(15).ToString(Support.StringResources.GetString(9944))
                Serial = Serial & TempBytes(7).ToString(Support.StringResources.GetString(9944)) & Support.StringResources.GetString(8278)
            End If

            'COMPONENT 4 - BASEBOARD
            If useBaseboard = True Then
                Dim Guid As String = HardwareIdentity.ActivationLicenseProvider.GetBaseBoardId()

                Dim TempBytes() As Byte = Support.StringResources.ComputeHash(Encoding.Unicode.GetBytes(Guid))
                Serial &= TempBytes(3).ToString(Support.StringResources.GetString(9944))
                Serial = Serial & TempBytes(11).ToString(Support.StringResources.GetString(9944)) & Support.StringResources.GetString(8278)
            Else

                ' The baseboard fallback uses bytes 2 and 14.
                Dim TempBytes() As Byte = Support.StringResources.ComputeHash(Encoding.Unicode.GetBytes(Serial))
                Serial &= TempBytes(2).ToString(Support.StringResources.GetString(9944))
                Serial = Serial & TempBytes(14).ToString(Support.StringResources.GetString(9944)) & Support.StringResources.GetString(8278)
            End If

            'COMPONENT 5 - HD
            If useDisk = True Then
                Dim Guid As String = HardwareIdentity.ActivationLicenseProvider.GetDiskId()

                Dim TempBytes() As Byte = Support.StringResources.ComputeHash(Encoding.Unicode.GetBytes(Guid))
                Serial &= TempBytes(3).ToString(Support.StringResources.GetString(9944))
                Serial = Serial & TempBytes(11).ToString(Support.StringResources.GetString(9944)) & Support.StringResources.GetString(8278)
            Else

                ' The disk fallback uses bytes 1 and 9.
                Dim TempBytes() As Byte = Support.StringResources.ComputeHash(Encoding.Unicode.GetBytes(Serial))
                Serial &= TempBytes(1).ToString(Support.StringResources.GetString(9944))
                Serial = Serial & TempBytes(9).ToString(Support.StringResources.GetString(9944)) & Support.StringResources.GetString(8278)
            End If

            'COMPONENT 6 - BIOS
            If useBios = True Then

                Dim Guid As String = HardwareIdentity.ActivationLicenseProvider.GetBiosSerial()
                Dim TempBytes() As Byte = Support.StringResources.ComputeHash(Encoding.Unicode.GetBytes(Guid))

                ' The last component adds no trailing separator, so the serial ends on hex digits.
                Serial &= TempBytes(3).ToString(Support.StringResources.GetString(9944))
                Serial &= TempBytes(11).ToString(Support.StringResources.GetString(9944))
            Else

                ' The BIOS fallback uses bytes 6 and 8 of the hash of everything built so far.
                Dim TempBytes() As Byte = Support.StringResources.ComputeHash(Encoding.Unicode.GetBytes(Serial))
                Serial &= TempBytes(6).ToString(Support.StringResources.GetString(9944))
                Serial &= TempBytes(8).ToString(Support.StringResources.GetString(9944))
            End If

            Return Serial
        End SyncLock
    End Function
#End Region

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Friend Shared Function EncryptPayload(ByVal value As String) As String

        'Key and IV (placeholders)
        Dim SeededKey As Byte() = New Byte(31) {}
        Dim SeededIV() As Byte = New Byte(15) {}

        'Encrypt the string
        Dim AES As SymmetricAlgorithm = Support.StringResources.CreateCipher()

        ' The string is encoded as UTF-16LE, encrypted in CBC mode and returned as Base64 text.
        AES.Mode = CipherMode.CBC

        Dim DESEncrypter As ICryptoTransform = AES.CreateEncryptor(SeededKey, SeededIV)

        'Encrypt the data.
        Dim MemoryStream As New MemoryStream()
        Dim CryptoStream As New CryptoStream(MemoryStream, DESEncrypter, CryptoStreamMode.Write)

        Dim Buffer As Byte() = Encoding.Unicode.GetBytes(value)

        'Write all data to the crypto stream and flush it.
        CryptoStream.Write(Buffer, 0, Buffer.Length)
        ' FlushFinalBlock writes the final padded block; without it MemoryStream.ToArray would
        ' miss the last block.
        CryptoStream.FlushFinalBlock()

        'Get encrypted array of bytes.
        Dim bytes() As Byte = MemoryStream.ToArray()
        ' ToArray is read before the streams close, so the result is already copied out.
        MemoryStream.Close()
        CryptoStream.Close()

        'Return an encrypted string
        Return Convert.ToBase64String(bytes)

    End Function

    ''' <summary>
    ''' IncludeIV True regenerates LicenseCode, adds KeyPrefix, and records the result in
    ''' LastActivationKey; False gives a key without these side effects.
    ''' </summary>
    Friend Shared Function GenerateActivationKey(ByVal IncludeIV As Boolean) As String

        If IncludeIV = True Then
            RefreshLicenseCode()
        End If

        'Get the serial number
        Dim SerialNumber As String = Support.StringResources.GetString(9982)

        'Add the key prefix
        If IncludeIV = True Then
            ' The prefix is added before encryption, so different prefixes produce entirely
            ' different keys.
            If KeyPrefix.Length > 0 Then
                SerialNumber = KeyPrefix & SerialNumber
            End If
        End If

        'Encrypt the value
        Dim EncryptedKey As String = EncryptPayload(SerialNumber)

        'Convert to bytes
        Dim CSharpBytes As Byte() = Encoding.Unicode.GetBytes(EncryptedKey)

        'Get hex
        EncryptedKey = ""
        ' Base64 characters are ASCII, so UTF-16LE stores each one as its code followed by a zero
        ' byte, and these 16 bytes cover the first 8 Base64 characters.
        For Count As Integer = 0 To 15
            EncryptedKey &= CSharpBytes(Count).ToString(Support.StringResources.GetString(9944))
        Next

        'Create key from the encrypted data
        EncryptedKey = Support.StringResources.GetString(10066) & EncryptedKey & Support.StringResources.GetString(10072)
        ' Each insert index is measured in the string as it grows, so later positions already
        ' count the separators inserted before them.
        EncryptedKey = EncryptedKey.Insert(9, Support.StringResources.GetString(8278))
        EncryptedKey = EncryptedKey.Insert(14, Support.StringResources.GetString(8278))
        EncryptedKey = EncryptedKey.Insert(19, Support.StringResources.GetString(8278))
        EncryptedKey = EncryptedKey.Insert(24, Support.StringResources.GetString(8278))

        'Set
        If IncludeIV = True Then
            LastActivationKey = EncryptedKey
        End If

        'Return the work done
        Return EncryptedKey

    End Function

    ''' <summary>
    ''' Falls back from a stored serial to baseboard, disk and then processor IDs, and uses an empty
    ''' string if all three lookups throw.
    ''' </summary>
    Friend Shared Function RefreshLicenseCode() As String

        'Try and get serial number of machine
        LicenseCode = ""

        If _machineSerial IsNot Nothing Then
            If _machineSerial.Length >= 29 Then
                LicenseCode = _machineSerial
            End If
        End If

        'If there is no serial in place or the serial is not valid create a hardware based serial number

        If String.IsNullOrEmpty(LicenseCode) = True Then
            ' Each nested Try moves to the next identifier only when the previous lookup throws.
            Try
                LicenseCode = HardwareIdentity.ActivationLicenseProvider.GetBaseBoardId()
            Catch

                Try
                    LicenseCode = HardwareIdentity.ActivationLicenseProvider.GetDiskSerial()
                Catch

                    Try
                        LicenseCode = HardwareIdentity.ActivationLicenseProvider.GetProcessorId()
                    Catch

                        LicenseCode = ""
                    End Try
                End Try
            End Try
        End If

        'Add a identifier to indicate the type of licence this key represents
        LicenseCode &= Support.StringResources.GetString(10078)

        'Add the key prefix
        If KeyPrefix.Length > 0 Then
            ' As in GenerateActivationKey, the prefix goes on before encryption and formatting, so
            ' both methods yield keys with the same layout.
            LicenseCode = KeyPrefix & LicenseCode
        End If

        'Encrypt the value
        LicenseCode = EncryptPayload(LicenseCode)

        'Convert to bytes
        Dim CSharpBytes As Byte() = Encoding.Unicode.GetBytes(LicenseCode)

        'Get hex
        LicenseCode = ""
        For Count As Integer = 0 To 15
            LicenseCode &= CSharpBytes(Count).ToString(Support.StringResources.GetString(9944))
        Next

        'Create key from the encrypted data
        LicenseCode = Support.StringResources.GetString(10066) & LicenseCode & Support.StringResources.GetString(10072)
        ' These are the same four insert positions that GenerateActivationKey uses.
        LicenseCode = LicenseCode.Insert(9, Support.StringResources.GetString(8278))
        LicenseCode = LicenseCode.Insert(14, Support.StringResources.GetString(8278))
        LicenseCode = LicenseCode.Insert(19, Support.StringResources.GetString(8278))
        LicenseCode = LicenseCode.Insert(24, Support.StringResources.GetString(8278))

        'Return the work done
        Return LicenseCode
    End Function

    ''' <summary>
    ''' Product is passed first to CalculateCheckValue, which does not follow this method's
    ''' parameter order.
    ''' </summary>
    Friend Shared Function ComputeCheckValue(ByVal SN As String, ByVal Hash As String, ByVal Product As String) As UInteger
        Try
            Dim Result As UInteger = CalculateCheckValue(Product, SN, Hash)
            Return Result
        Catch

            ' Any exception becomes 0, so callers cannot tell a failure from a computed value of
            ' 0.
            Return 0UI
        End Try
    End Function

    Friend Shared Function GetSafeString(ByVal SN As String, ByVal Hash As String) As String
        Try
            ' Any exception during decoding is turned into an empty string.
            Return DecodeSafeString(SN, Hash)
        Catch

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a LicenseKeySet for the given provider value and loads its key from the XML text.
    ''' </summary>
    Friend Shared Function CreateVerifier(ByVal xml As String, ByVal provider As Integer) As LicenseKeySet
        Dim r1 As New LicenseKeySet(provider)

        r1.FromXmlString(xml)

        Return r1
    End Function

    Friend Shared Function VerifySignature(ByVal RSAENCRYPT As LicenseKeySet, ByVal Hash As Byte(), ByVal Sig As Byte()) As Boolean
        ' Passes the hash and signature to LicenseKeySet.VerifyMessage and returns its Boolean
        ' result unchanged.
        Return RSAENCRYPT.VerifyMessage(Hash, Sig)
    End Function

    Friend Shared Function ReadFileBytes(ByVal aRSAkey As String) As Byte()
        Dim aBlobBuf As Byte()

        ' FileShare.Read lets other readers open the file while it is loaded.
        Using aFS As New FileStream(aRSAkey, FileMode.Open, FileAccess.Read, FileShare.Read)

            Dim aOffset As Integer = 0
            Dim aLength As Long = aFS.Length
            ' CInt throws OverflowException for files longer than Integer.MaxValue bytes.
            Dim aBuflen As Integer = CInt(aLength)

            ' For an empty file the array has zero length and the loop below never runs.
            ReDim aBlobBuf(aBuflen - 1)
            ' Read the entire file into the destination array.
            While aBuflen > 0
                ' Stream.Read may return fewer bytes than asked for, so the loop advances the
                ' offset until the whole file is read.
                Dim aBytesRead As Integer = aFS.Read(aBlobBuf, aOffset, aBuflen)
                aOffset += aBytesRead
                aBuflen -= aBytesRead
            End While

        End Using

        Return aBlobBuf

    End Function

    Public Shared Sub WriteFileBytes(ByVal aRSAkey As String, ByVal aBlobBuf As Byte())

        ' FileMode.Create truncates any existing file, so the file ends up holding exactly
        ' aBlobBuf.
        Using aFS As New FileStream(aRSAkey, FileMode.Create, FileAccess.Write, FileShare.Read)
            aFS.Write(aBlobBuf, 0, aBlobBuf.Length)
        End Using
    End Sub
End Class
End Namespace
