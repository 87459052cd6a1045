' Holds a small usage record that is written out as alternating key and value text, encrypted and
' Base64-encoded, and read back the same way, together with a holder of licensing option defaults
' that can check a signed buffer. SerializationKeys supplies the key names.
' UsageRecord.SerializeEncrypted joins its fields through AppendField and AppendValue into
' "key|value|key|value", encodes that text as UTF-16, encrypts it in CBC mode and returns Base64.
' DecryptAndLoad reverses those steps and assigns each recognised key back to its field through
' the Parse helpers, so both directions need the same key and IV.
' EmbeddedKeyHolder.VerifySignature splits a length-prefixed buffer and passes its parts to the
' licensing provider's shared verifier.
Option Explicit On
Imports RenleTro.GalaxyTrack.Bobcat
Imports Westwind.Utilities.Configuration
Imports System.IO
Imports DevExpress.Data.Helpers
Imports System.Text
Imports System.Security.Cryptography
Namespace HardwareIdentity
    Partial Friend Class ActivationLicenseProvider
        Inherits System.ComponentModel.LicenseProvider

        Partial Friend Class SerializationKeys
            ''' <summary>
            ''' Key names used as the even-indexed tokens of the serialized record; only the ones
            ''' UsageRecord reads and writes affect that format, and renaming one makes records
            ''' written before the change load with that field left at its default.
            ''' </summary>
            Friend Shared ConfigString01 As String = "ConfigurationVersion"
            Friend Shared ConfigString02 As String = "LastSaveDate"
            Friend Shared ConfigString03 As String = "LastSaveTime"
            Friend Shared ConfigString04 As String = "LastBackupDate"
            Friend Shared ConfigString05 As String = "LastBackupTime"
            Friend Shared ConfigString06 As String = "BackupEmailAddress"
            Friend Shared ConfigString07 As String = "BackupWebServer"
            Friend Shared ConfigString08 As String = "BackupFolderPath"
            Friend Shared ConfigString09 As String = "DefaultBobcatConfigurationFolderPath"
            Friend Shared ConfigString10 As String = "SAPServerDatabase"
            Friend Shared ConfigString11 As String = "SyncSchedule"
            Friend Shared ConfigString12 As String = "SyncDateTime"
            Friend Shared ConfigString13 As String = "SnapshotSchedule"
            Friend Shared ConfigString14 As String = "SnapshotIntervalType"
            Friend Shared ConfigString15 As String = "SnapshotCustomTime"
            Friend Shared ConfigString16 As String = "NodeCount"
            Friend Shared ConfigString17 As String = "NodeID"
            Friend Shared ConfigString18 As String = "NodeType"
            Friend Shared ConfigString19 As String = "FTDICode"
            Friend Shared ConfigString20 As String = "UniqueIdentifier"
            Friend Shared ConfigString21 As String = "EmailSendIntervalDays"
            Friend Shared ConfigString22 As String = "EmailRecipientAddress"
            Friend Shared ConfigString23 As String = "StartUpConfigurationWebServer"
            Friend Shared ConfigString24 As String = "StartUpConfigurationPath"
            Friend Shared ConfigString25 As String = "LoadBobcatConfigurationNodeType"
            Friend Shared ConfigString26 As String = "ConfigurationSource"
            Friend Shared ConfigString27 As String = "MachineID"
            Friend Shared ConfigString28 As String = "TransactionID"
            Friend Shared ConfigString29 As String = "Counter"
            Friend Shared ConfigString30 As String = "SecondIndex"
            Friend Shared ConfigString31 As String = "DateTimeInt"
            Friend Shared ConfigString32 As String = "DateTimeStart"
            Friend Shared ConfigString33 As String = "DateTimeEnd"
            ''' <summary>
            ''' Holds the same text as ConfigString12; UsageRecord uses this one for ReferenceDate,
            ''' so a record can carry only one "SyncDateTime" pair.
            ''' </summary>
            Friend Shared ConfigString35 As String = "SyncDateTime"
            Friend Shared BoolValueKey As String = "SimpleSync"
            Friend Shared ConfigString34 As String = "EventInfo"
            Friend Shared ConfigString37 As String = "Name"
            Friend Shared ConfigString38 As String = "Location"
            Friend Shared ConfigString39 As String = "Owner"
            Friend Shared ConfigString40 As String = "Description"
        End Class

        ''' <summary>
        ''' Field-to-key mapping used by both directions: FirstCounter "MachineID", SecondCounter
        ''' "TransactionID", ThirdCounter "Counter", FourthCounter "SecondIndex", UlongValue
        ''' "DateTimeInt", IssueDate "DateTimeStart", LastRunDate "DateTimeEnd", ReferenceDate
        ''' "SyncDateTime", FlagValue "SimpleSync", TextValue1 "EventInfo", TextValue2 "Name",
        ''' TextValue3 "Location".
        ''' </summary>
        Friend Class UsageRecord

            ''' <summary>
            ''' Defaults to the current date with the time of day dropped, which matches the
            ''' date-only precision the text format keeps.
            ''' </summary>
            Friend IssueDate As Date = New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)
            Friend LastRunDate As Date = New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)
            ''' <summary>
            ''' Serializes as "17000101" when left at its default, which ParseDate turns back into
            ''' the same value.
            ''' </summary>
            Friend ReferenceDate As Date = New Date(1700, 1, 1)
            Friend FirstCounter As Integer
            Friend SecondCounter As Integer
            ''' <summary>
            ''' Starts at 1 rather than 0, so a record whose text has no "Counter" pair keeps 1
            ''' after loading.
            ''' </summary>
            Friend ThirdCounter As Integer = 1
            Friend UlongValue As ULong
            Friend FourthCounter As Integer
            Friend TextValue1 As String = ""
            Friend FlagValue As Boolean = True
            Friend TextValue2 As String = ""
            Friend TextValue3 As String = ""
            ''' <summary>
            ''' Working buffer shared by AppendField and AppendValue; after SerializeEncrypted it
            ''' holds the Base64 output rather than the plain text.
            ''' </summary>
            Private _serializedBuffer As String = ""

            'Decryption
            Friend Function DecryptAndLoad(ByVal pPassEncrypted As String, ByVal Key As Byte(), ByVal IV As Byte()) As Boolean
                ' Base64 decoding and the decryption below run outside the Try, so bad Base64, a
                ' wrong key or IV, or bad padding raise an exception to the caller instead of
                ' returning False.
                Dim passBytes() As Byte = Convert.FromBase64String(pPassEncrypted)
                Dim algorithm As SymmetricAlgorithm = Rfid.CreateSymmetricAlgorithm
                ' Must match the mode SerializeEncrypted uses, or the bytes will not decrypt back
                ' to the same text.
                algorithm.Mode = CipherMode.CBC
                Dim decryptor As ICryptoTransform = algorithm.CreateDecryptor(Key, IV)
                Dim Sourcestream As New MemoryStream()
                Dim cryptoStream As New CryptoStream(Sourcestream, decryptor, CryptoStreamMode.Write)
                cryptoStream.Write(passBytes, 0, passBytes.Length)
                ' Flushing processes the final block and its padding before the output is read, so
                ' ToArray returns the complete plain text.
                cryptoStream.FlushFinalBlock()
                Dim result() As Byte = Sourcestream.ToArray
                Sourcestream.Close()
                cryptoStream.Close()
                ' Decodes as UTF-16 to mirror Encoding.Unicode in SerializeEncrypted; the
                ' parameter is reused to hold the plain text.
                pPassEncrypted = UnicodeEncoding.Unicode.GetString(result, 0, result.Length)
                Dim ktmp() As String
                Try
                    ' Values must not contain "|", because a stray separator shifts every
                    ' following key into a value slot.
                    ktmp = pPassEncrypted.Split("|"c)
                    Dim I As Integer
                    ' Walks whole pairs only: 25 tokens give 25 \ 2 - 1 = 11, so pairs 0 to 11 are
                    ' read and the trailing odd token is ignored. Unknown keys are skipped, and
                    ' fields whose key is absent keep their current values.
                    For I = 0 To ktmp.Length \ 2 - 1
                        If ktmp(I * 2) = SerializationKeys.ConfigString27 Then
                            ' A failed conversion here or in any later branch jumps to the Catch,
                            ' and fields assigned earlier in the loop keep their new values.
                            FirstCounter = ParseInt(ktmp(I * 2 + 1))
                        ElseIf ktmp(I * 2) = SerializationKeys.ConfigString28 Then
                            SecondCounter = ParseInt(ktmp(I * 2 + 1))
                        ElseIf ktmp(I * 2) = SerializationKeys.ConfigString29 Then
                            ThirdCounter = ParseInt(ktmp(I * 2 + 1))
                        ElseIf ktmp(I * 2) = SerializationKeys.ConfigString30 Then
                            FourthCounter = ParseInt(ktmp(I * 2 + 1))
                        ElseIf ktmp(I * 2) = SerializationKeys.ConfigString31 Then
                            UlongValue = ParseULong(ktmp(I * 2 + 1))
                        ElseIf ktmp(I * 2) = SerializationKeys.ConfigString32 Then
                            IssueDate = ParseDate(ktmp(I * 2 + 1))
                        ElseIf ktmp(I * 2) = SerializationKeys.ConfigString33 Then
                            LastRunDate = ParseDate(ktmp(I * 2 + 1))
                        ElseIf ktmp(I * 2) = SerializationKeys.ConfigString35 Then
                            ReferenceDate = ParseDate(ktmp(I * 2 + 1))
                        ElseIf ktmp(I * 2) = SerializationKeys.BoolValueKey Then
                            FlagValue = ParseBool(ktmp(I * 2 + 1))
                        ElseIf ktmp(I * 2) = SerializationKeys.ConfigString34 Then
                            ' Text values are taken as they are; an empty value serializes as
                            ' "EventInfo||Name", whose split yields an empty token, so the pairing
                            ' stays aligned.
                            TextValue1 = ktmp(I * 2 + 1)
                        ElseIf ktmp(I * 2) = SerializationKeys.ConfigString37 Then
                            TextValue2 = ktmp(I * 2 + 1)
                        ElseIf ktmp(I * 2) = SerializationKeys.ConfigString38 Then
                            TextValue3 = ktmp(I * 2 + 1)
                        End If
                    Next
                Catch
                    ' Only parse failures reach this point; the record may be partly loaded.
                    Return False
                End Try
                Return True
            End Function
            Friend Function ParseBool(s As String) As Boolean
                ' Case-sensitive; only the exact "True" that AppendValue writes gives True, and
                ' anything else, including "true", gives False.
                If s = "True" Then
                    Return True
                Else
                    Return False
                End If
            End Function
            Friend Function ParseInt(s As String) As Integer
                ' Throws for non-numeric or out-of-range text, which DecryptAndLoad turns into a
                ' False result.
                Return Convert.ToInt32(s)
            End Function
            Friend Function ParseULong(s As String) As ULong
                Return Convert.ToUInt64(s)
            End Function
            ''' <summary>
            ''' Expects at least eight characters in the form yyyyMMdd, the form AppendValue writes:
            ''' "17000101" gives year 1700, month 1, day 1. Shorter text or an impossible date
            ''' throws, and characters after the eighth are ignored.
            ''' </summary>
            Friend Function ParseDate(s As String) As DateTime
                Dim s0, s1, s2 As String
                s0 = s.Substring(0, 4)
                s1 = s.Substring(4, 2)
                s2 = s.Substring(6, 2)
                Return New DateTime(Convert.ToInt32(s0), Convert.ToInt32(s1), Convert.ToInt32(s2))
            End Function

            'Encryption
            Friend Function SerializeEncrypted(ByVal ik As Byte(), ByVal iv As Byte()) As String
                ' Clearing first keeps AppendField from putting a leading "|" before the first key
                ' and drops the previous Base64 result.
                _serializedBuffer = ""
                ' The pairs are written in a fixed order, but DecryptAndLoad matches by key name,
                ' so reordering them does not break loading.
                AppendField(SerializationKeys.ConfigString27)
                AppendValue(FirstCounter)
                AppendField(SerializationKeys.ConfigString28)
                AppendValue(SecondCounter)
                AppendField(SerializationKeys.ConfigString29)
                AppendValue(ThirdCounter)
                AppendField(SerializationKeys.ConfigString30)
                AppendValue(FourthCounter)
                AppendField(SerializationKeys.ConfigString31)
                AppendValue(UlongValue)
                AppendField(SerializationKeys.ConfigString32)
                AppendValue(IssueDate)
                AppendField(SerializationKeys.ConfigString33)
                AppendValue(LastRunDate)
                AppendField(SerializationKeys.ConfigString35)
                AppendValue(ReferenceDate)
                AppendField(SerializationKeys.BoolValueKey)
                AppendValue(FlagValue)
                AppendField(SerializationKeys.ConfigString34)
                AppendValue(TextValue1)
                AppendField(SerializationKeys.ConfigString37)
                AppendValue(TextValue2)
                AppendField(SerializationKeys.ConfigString38)
                AppendValue(TextValue3)

                ' UTF-16 bytes are what get encrypted, so DecryptAndLoad must decode with the same
                ' encoding.
                Dim password As Byte() = System.Text.Encoding.Unicode.GetBytes(_serializedBuffer)
                Dim algorithm As SymmetricAlgorithm = Rfid.CreateSymmetricAlgorithm
                algorithm.Mode = CipherMode.CBC
                Dim encryptor As ICryptoTransform = algorithm.CreateEncryptor(ik, iv)
                Dim Sourcestream As New MemoryStream()
                Dim cryptoStream As New CryptoStream(Sourcestream, encryptor, CryptoStreamMode.Write)
                cryptoStream.Write(password, 0, password.Length)
                cryptoStream.FlushFinalBlock()
                Dim result() As Byte = Sourcestream.ToArray
                Sourcestream.Close()
                cryptoStream.Close()
                ' Base64 turns the binary cipher text into a string that DecryptAndLoad can take
                ' directly.
                _serializedBuffer = Convert.ToBase64String(result)
                Return _serializedBuffer
            End Function
            Friend Sub AppendField(ByVal s As String)
                ' Adds a separator only between items, so the text starts with a key and the token
                ' count stays even when every field is followed by AppendValue.
                If _serializedBuffer.Length > 0 Then
                    _serializedBuffer += "|"
                End If
                _serializedBuffer += s
            End Sub
            Friend Sub AppendValue(ByVal o As Object)
                ' Always writes a separator, because a value always follows a key; an empty string
                ' still produces its own slot.
                _serializedBuffer += "|"
                ' The boxed value's runtime type chooses the format: Integer and ULong as decimal
                ' digits, Date as yyyyMMdd, String unchanged, Boolean as "True" or "False", each
                ' matching the Parse helper used on load.
                If TypeOf o Is Integer Then
                    Dim i As Integer = CType(o, Integer)
                    _serializedBuffer += CInt(i).ToString()
                ElseIf TypeOf o Is Date Then
                    Dim d As Date = CType(o, DateTime)
                    ' Zero-padding keeps the date at exactly eight characters so ParseDate can
                    ' slice it by fixed positions.
                    _serializedBuffer += d.Year.ToString("0000") + d.Month.ToString("00") + d.Day.ToString("00")
                ElseIf TypeOf o Is ULong Then
                    Dim u As ULong = CType(o, ULong)
                    _serializedBuffer += CULng(u).ToString()
                ElseIf TypeOf o Is String Then
                    Dim s As String = CType(o, String)
                    _serializedBuffer += s.ToString
                ElseIf TypeOf o Is Boolean Then
                    Dim b As Boolean = CType(o, Boolean)
                    If b = True Then
                        _serializedBuffer += "True"
                    Else
                        _serializedBuffer += "False"
                    End If
                Else
                    ' Any other field type is rejected here, so adding a field of a new type to
                    ' the record also needs a branch here and a matching parser.
                    Throw New Exception("Invalid Type")
                End If
            End Sub
        End Class

        Partial Friend Class EmbeddedKeyHolder
            Friend Notes As String = ""
            Friend Entries As ArrayList = New ArrayList()
            Friend IsEnabled As Boolean = True
            Friend AllowTrial As Boolean = True
            Friend HasExpired As Boolean
            Friend IsActivated As Boolean
            Friend IsLocked As Boolean
            Friend ProductCode As String = ""
            Friend ProductName As String = ""
            Friend IsRegistered As Boolean
            Friend AllowNetwork As Boolean
            Friend AllowExport As Boolean = True
            Friend IsTampered As Boolean
            Friend UseSecureStore As Boolean
            Friend ShowNotice As Boolean = True
            Friend IsDemo As Boolean
            Friend IsFullVersion As Boolean
            Friend ValidateOnStart As Boolean
            Friend ExtraText As String = ""
            Friend AllowEdit As Boolean = True
            Friend IsOffline As Boolean
            Friend IsBlocked As Boolean
            Friend SupportUrl As String = ""
            Friend IsSubscription As Boolean
            Friend TrialDays As Integer = 28
            ''' <summary>
            ''' Starts with the text of ConfigString14, "SnapshotIntervalType".
            ''' </summary>
            Friend DefaultKeyName As String = SerializationKeys.ConfigString14
            Friend MaxRetries As Integer = 5
            Friend GraceDays As Integer
            Friend IsSigned As Boolean
            Friend IsChecked As Boolean
            Friend ReminderDays As Integer = 31
            Friend IsSynced As Boolean
            ''' <summary>
            ''' Computed when the instance is created, so it is one day after construction time, not
            ''' after any later check.
            ''' </summary>
            Friend NextCheck As DateTime = DateTime.Now.AddDays(1)
            Friend AutoRenew As Boolean
            Friend WarningDays As Integer = 20
            Friend IsLoaded As Boolean
            Friend RetryDelay As Integer = 10
            Friend IsCached As Boolean
            Friend TimeoutSeconds As Integer = 60
            Friend LogEvents As Boolean
            Friend Version As Integer = 1
            Friend AllowRefresh As Boolean
            Friend AllowRuntime As Boolean = True
            Friend AllowDebug As Boolean = True
            Friend AllowReflection As Boolean = True
            Friend AllowClone As Boolean = True
            Friend AllowPrint As Boolean = True
            Friend AllowScreen As Boolean = True
            Friend AllowLoop As Boolean = True
            Friend AllowCopy As Boolean = True
            Friend AllowSave As Boolean = True
            Friend AllowLoad As Boolean = True
            Friend AllowShare As Boolean = True
            Friend AllowImport As Boolean = True
            Friend AllowUpdate As Boolean
            Friend AllowRestore As Boolean = True
            Friend AllowTransfer As Boolean = True
            Friend AllowSync As Boolean = True
            Friend FeatureListUrl As String = ""
            Friend DialogText1 As String = ""
            Friend DialogText2 As String = ""
            Friend DialogText3 As String = ""
            Friend DialogText4 As String = ""
            Friend DialogText5 As String = ""
            Friend DialogText6 As String = ""
            Friend DialogText7 As String = ""
            Friend DialogText8 As String = ""
            Friend DialogText9 As String = ""
            Friend DialogText10 As String = ""
            Friend AllowHeartbeat As Boolean = True
            Friend CacheDays As Integer = 90
            Friend Signature As String = ""
            Friend ContactEmail As String = ""
            Friend ValueTable As Hashtable = New Hashtable()
            ''' <summary>
            ''' Shared across all instances, so one stored key set is seen by every holder.
            ''' </summary>
            Friend Shared CachedKey As Licensing.ActivationLicenseProvider.LicenseKeySet

            ''' <summary>
            ''' Returns True only when the shared verifier accepts the parts; a malformed buffer or
            ''' any exception while reading or verifying gives False.
            ''' </summary>
            Friend Function VerifySignature(ByVal buffer As Byte()) As Boolean

                Try

                    Dim ms As New MemoryStream(buffer)
                    Dim br As New BinaryReader(ms)
                    ms.Position = 0

                    ' The layout is a four-byte little-endian length L, then L key bytes, then the
                    ' remaining bytes as the signed data.
                    Dim Key() As Byte = br.ReadBytes(br.ReadInt32())
                    ' Takes whatever follows the prefix and key: a 300-byte buffer with L = 256
                    ' leaves 300 - 4 - 256 = 40 bytes.
                    Dim Cipher() As Byte = br.ReadBytes(ms.Length - 4 - Key.Length)
                    br.Close()

                    ' The verifier set is built fresh on each call; the signed data and the key
                    ' bytes are passed in that order.
                    Dim publicKey As Licensing.ActivationLicenseProvider.LicenseKeySet = Licensing.ActivationLicenseProvider.CreateVerifier("", 2048)
                    If (Licensing.ActivationLicenseProvider.VerifySignature(publicKey, Cipher, Key) = True) Then
                        Return True
                    End If
                    Return False
                Catch

                    Return False
                End Try
            End Function
            ''' <summary>
            ''' Reads one length byte at index and copies that many following bytes, so the length
            ''' is at most 255. Index advances past both: a length byte of 5 at index 3 copies bytes
            ''' 4 to 8 and leaves index at 9, and a length of 0 returns an empty array and moves
            ''' index by one.
            ''' </summary>
            Private Shared Function ReadLengthPrefixed(ByRef index As Integer, ByVal bytes As Byte()) As Byte()

                Dim bLen As Byte() = New Byte(CInt(bytes(index)) - 1) {}
                Array.Copy(bytes, index + 1, bLen, 0, bLen.Length)
                index = index + 1 + bLen.Length
                Return bLen

            End Function

        End Class
    End Class
End Namespace
