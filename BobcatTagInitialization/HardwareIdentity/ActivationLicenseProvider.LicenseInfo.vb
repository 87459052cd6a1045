' Holds a license record and converts it to and from an encrypted Base64 string, and holds a
' settings object that checks a signed byte blob. SerializeEncrypted clears a shared text buffer,
' has AppendField and AppendValue write each field name and value in a fixed order, then encrypts
' the UTF-16 bytes in CBC mode and Base64-encodes them. DecryptAndParse reverses this: it decodes
' and decrypts, splits the text on '|', and reads alternating name/value parts in any order. The
' field names come from the shared ConfigKeys strings, so both directions must see the same
' lookups. LicenseCheck.VerifySignature splits a blob into a length-prefixed signature and a
' payload before checking them against a verifier.
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text


Namespace HardwareIdentity

    Partial Class ActivationLicenseProvider
        Inherits LicenseProvider

        Friend Partial Class ConfigKeys
            ''' <summary>
            ''' Each name is resolved once, when ConfigKeys is first used. LicenseInfo uses only a
            ''' subset of them as record field names, and LicenseCheck uses CacheModeTag as a
            ''' default.
            ''' </summary>
            Friend Shared EncodedText01 As String = StringLookup.CryptoHelper.GetString(8568)
            Friend Shared CustomerNameTag As String = StringLookup.CryptoHelper.GetString(8614)
            Friend Shared CustomerEmailTag As String = StringLookup.CryptoHelper.GetString(8630)
            Friend Shared EncodedText04 As String = StringLookup.CryptoHelper.GetString(8680)
            Friend Shared EncodedText05 As String = StringLookup.CryptoHelper.GetString(8720)
            Friend Shared EncodedText06 As String = StringLookup.CryptoHelper.GetString(8758)
            Friend Shared EncodedText07 As String = StringLookup.CryptoHelper.GetString(8790)
            Friend Shared EncodedText08 As String = StringLookup.CryptoHelper.GetString(8828)
            Friend Shared EncodedText09 As String = StringLookup.CryptoHelper.GetString(8870)
            Friend Shared EncodedText10 As String = StringLookup.CryptoHelper.GetString(8912)
            Friend Shared EncodedText11 As String = StringLookup.CryptoHelper.GetString(8950)
            Friend Shared EncodedText12 As String = StringLookup.CryptoHelper.GetString(8988)
            Friend Shared EncodedText13 As String = StringLookup.CryptoHelper.GetString(9034)
            Friend Shared CacheModeTag As String = StringLookup.CryptoHelper.GetString(9068)
            Friend Shared EncodedText15 As String = StringLookup.CryptoHelper.GetString(9130)
            Friend Shared EncodedText16 As String = StringLookup.CryptoHelper.GetString(9162)
            Friend Shared EncodedText17 As String = StringLookup.CryptoHelper.GetString(9188)
            Friend Shared EncodedText18 As String = StringLookup.CryptoHelper.GetString(9218)
            Friend Shared EncodedText19 As String = StringLookup.CryptoHelper.GetString(9242)
            Friend Shared EncodedText20 As String = StringLookup.CryptoHelper.GetString(9280)
            Friend Shared EncodedText21 As String = StringLookup.CryptoHelper.GetString(9312)
            Friend Shared EncodedText22 As String = StringLookup.CryptoHelper.GetString(9354)
            Friend Shared EncodedText23 As String = StringLookup.CryptoHelper.GetString(9390)
            Friend Shared EncodedText24 As String = StringLookup.CryptoHelper.GetString(9428)
            Friend Shared ActivationTag As String = StringLookup.CryptoHelper.GetString(9462)
            Friend Shared EncodedText26 As String = StringLookup.CryptoHelper.GetString(9498)
            Friend Shared EncodedText27 As String = StringLookup.CryptoHelper.GetString(9526)
            Friend Shared EncodedText28 As String = StringLookup.CryptoHelper.GetString(9532)
            Friend Shared EditionTag As String = StringLookup.CryptoHelper.GetString(9538)
            Friend Shared EncodedText30 As String = StringLookup.CryptoHelper.GetString(9544)
            Friend Shared EncodedText31 As String = StringLookup.CryptoHelper.GetString(9550)
            Friend Shared EncodedText32 As String = StringLookup.CryptoHelper.GetString(9556)
            Friend Shared EncodedText33 As String = StringLookup.CryptoHelper.GetString(9562)
            Friend Shared CompanyTag As String = StringLookup.CryptoHelper.GetString(9568)
            Friend Shared EncodedText35 As String = StringLookup.CryptoHelper.GetString(9574)
            Friend Shared ActiveTag As String = StringLookup.CryptoHelper.GetString(9580)
            Friend Shared ContactNameTag As String = StringLookup.CryptoHelper.GetString(9586)
            Friend Shared ContactEmailTag As String = StringLookup.CryptoHelper.GetString(9592)
            Friend Shared EncodedText39 As String = StringLookup.CryptoHelper.GetString(9598)
            Friend Shared DefaultTag As String = StringLookup.CryptoHelper.GetString(4638)
        End Class

        ''' <summary>
        ''' Holds one license record in memory. Fields that the parsed text does not name keep the
        ''' defaults set here.
        ''' </summary>
        Friend Class LicenseInfo

            ''' <summary>
            ''' IssueDate and LastCheckDate start as the date the object is built, with the time
            ''' part at midnight.
            ''' </summary>
            Friend IssueDate As New DateTime(DateTime.Now.Year, _
                DateTime.Now.Month, DateTime.Now.Day)
            Friend LastCheckDate As New DateTime(DateTime.Now.Year, DateTime.Now.Month, _
                DateTime.Now.Day)
            ''' <summary>
            ''' Until a parse supplies an expiration field, the expiration date stays at year 1700,
            ''' which is before any current date.
            ''' </summary>
            Friend ExpirationDate As New DateTime(1700, 1, 1)
            Friend MajorVersion As Integer
            Friend MinorVersion As Integer
            ''' <summary>
            ''' Edition defaults to 1 and IsActive to True. A record parsed without these names
            ''' keeps those values.
            ''' </summary>
            Friend Edition As Integer = 1
            Friend SerialNumber As ULong
            Friend UserCount As Integer
            Friend CompanyName As String = ""
            Friend IsActive As Boolean = True
            Friend ContactName As String = ""
            Friend ContactEmail As String = ""
            ''' <summary>
            ''' This buffer is shared by SerializeEncrypted, AppendField and AppendValue. While a
            ''' record is being built it holds the plain name/value text, and after encryption it
            ''' holds the Base64 result.
            ''' </summary>
            Private _serializedPayload As String = ""

            ' Decrypt the string and read its fields
            Friend Function DecryptAndParse(ByVal text As String, ByVal key() As Byte, ByVal iv() As Byte) As Boolean

                ' This line runs before the Try, so bad Base64 input raises an exception to the
                ' caller instead of returning False. Decryption errors below do the same.
                Dim cipherBytes() As Byte = Convert.FromBase64String(text)
                ' Only the mode is forced to CBC. The key and IV must suit the algorithm that
                ' CreateAlgorithm returns, and the padding is whatever that algorithm carries,
                ' which must match SerializeEncrypted.
                Dim algorithm As SymmetricAlgorithm = StringLookup.CryptoHelper.CreateAlgorithm()
                algorithm.Mode = CipherMode.CBC
                Dim decryptor As ICryptoTransform = algorithm.CreateDecryptor(key, iv)
                Dim memory As New MemoryStream
                ' In write mode, ciphertext written into the CryptoStream comes out as plaintext
                ' in the MemoryStream.
                Dim crypto As New CryptoStream(memory, decryptor, CryptoStreamMode.Write)
                crypto.Write(cipherBytes, 0, cipherBytes.Length)
                ' FlushFinalBlock processes the last block and strips its padding. Without it the
                ' tail of the text would be missing, and a key or padding mismatch usually
                ' surfaces here as an exception.
                crypto.FlushFinalBlock()
                Dim plainBytes() As Byte = memory.ToArray
                memory.Close()
                crypto.Close()
                ' The bytes are read as UTF-16, matching the Encoding.Unicode.GetBytes call in
                ' SerializeEncrypted.
                text = Encoding.Unicode.GetString(plainBytes, 0, plainBytes.Length)

                Try

                    ' Even-numbered parts are names and odd-numbered parts are their values. A
                    ' value that itself contains '|' shifts every later pair.
                    Dim parts() As String = text.Split("|"c)

                    ' Integer division pairs the parts and drops an odd trailing part. With 5
                    ' parts the loop reads (0,1) and (2,3) and ignores part 4. Empty text gives
                    ' one part, so no pair is read and the method returns True with all defaults.
                    For index As Integer = 0 To parts.Length \ 2 - 1

                        ' Names that match no key are skipped. If a name appears twice, the later
                        ' value wins.
                        If parts(index * 2) = ConfigKeys.EncodedText27 Then
                            MajorVersion = ParseInt(parts(index * 2 + 1))
                        ElseIf parts(index * 2) = ConfigKeys.EncodedText28 Then
                            MinorVersion = ParseInt(parts(index * 2 + 1))
                        ElseIf parts(index * 2) = ConfigKeys.EditionTag Then
                            Edition = ParseInt(parts(index * 2 + 1))
                        ElseIf parts(index * 2) = ConfigKeys.EncodedText30 Then
                            UserCount = ParseInt(parts(index * 2 + 1))
                        ElseIf parts(index * 2) = ConfigKeys.EncodedText31 Then
                            SerialNumber = ParseULong(parts(index * 2 + 1))
                        ElseIf parts(index * 2) = ConfigKeys.EncodedText32 Then
                            IssueDate = ParseDate(parts(index * 2 + 1))
                        ElseIf parts(index * 2) = ConfigKeys.EncodedText33 Then
                            LastCheckDate = ParseDate(parts(index * 2 + 1))
                        ElseIf parts(index * 2) = ConfigKeys.EncodedText35 Then
                            ExpirationDate = ParseDate(parts(index * 2 + 1))
                        ElseIf parts(index * 2) = ConfigKeys.ActiveTag Then
                            IsActive = ParseFlag(parts(index * 2 + 1))
                        ElseIf parts(index * 2) = ConfigKeys.CompanyTag Then
                            CompanyName = parts(index * 2 + 1)
                        ElseIf parts(index * 2) = ConfigKeys.ContactNameTag Then
                            ContactName = parts(index * 2 + 1)
                        ElseIf parts(index * 2) = ConfigKeys.ContactEmailTag Then
                            ContactEmail = parts(index * 2 + 1)
                        End If

                    Next

                Catch

                    ' A failed conversion returns False, but fields assigned earlier in the loop
                    ' keep their new values, so the record may be partly updated.
                    Return False

                End Try

                Return True

            End Function

            ' Convert strings to flags
            Friend Function ParseFlag(ByVal value As String) As Boolean

                ' Only an exact match with this one looked-up string gives True. The false marker
                ' that AppendValue writes, an empty string, or any other text all give False.
                If value = StringLookup.CryptoHelper.GetString(5896) Then
                    Return True
                End If
                Return False

            End Function

            ' Convert strings to integers
            Friend Function ParseInt(ByVal value As String) As Integer

                ' Convert.ToInt32 returns 0 for Nothing and throws on text that is not a number or
                ' is out of range. DecryptAndParse turns those exceptions into False.
                Return Convert.ToInt32(value)

            End Function

            ' Convert strings to long integers
            Friend Function ParseULong(ByVal value As String) As ULong

                ' A negative or too-large number throws OverflowException, which DecryptAndParse
                ' catches.
                Return Convert.ToUInt64(value)

            End Function

            ' Convert strings to dates
            Friend Function ParseDate(ByVal value As String) As DateTime

                ' The value must be fixed-width: characters 0–3 hold the year, 4–5 the month and
                ' 6–7 the day. Anything after the eighth character is ignored.
                Dim yearText As String = value.Substring(0, 4)
                Dim monthText As String = value.Substring(4, 2)
                Dim dayText As String = value.Substring(6, 2)
                ' A value shorter than 8 characters fails in Substring, and a month such as "13"
                ' fails in the DateTime constructor. Both exceptions reach DecryptAndParse's
                ' Catch.
                Return New DateTime(Convert.ToInt32(yearText), Convert.ToInt32(monthText), Convert.ToInt32(dayText))

            End Function

            ' Encrypt string into string
            Friend Function SerializeEncrypted(ByVal key() As Byte, ByVal iv() As Byte) As String
                ' Clearing the buffer stops repeated calls from piling up output. It also lets
                ' AppendField see an empty buffer, so the first name gets no leading separator.
                _serializedPayload = ""
                ' Each AppendField is followed by exactly one AppendValue, so names land at even
                ' positions and values at odd positions after DecryptAndParse splits the text.
                ' Breaking this pairing would misalign parsing.
                AppendField(ConfigKeys.EncodedText27)
                AppendValue(MajorVersion)
                AppendField(ConfigKeys.EncodedText28)
                AppendValue(MinorVersion)
                AppendField(ConfigKeys.EditionTag)
                AppendValue(Edition)
                AppendField(ConfigKeys.EncodedText30)
                AppendValue(UserCount)
                AppendField(ConfigKeys.EncodedText31)
                AppendValue(SerialNumber)
                AppendField(ConfigKeys.EncodedText32)
                AppendValue(IssueDate)
                AppendField(ConfigKeys.EncodedText33)
                AppendValue(LastCheckDate)
                AppendField(ConfigKeys.EncodedText35)
                AppendValue(ExpirationDate)
                AppendField(ConfigKeys.ActiveTag)
                AppendValue(IsActive)
                AppendField(ConfigKeys.CompanyTag)
                ' The three strings are written unescaped, so any '|' in them breaks the pairing
                ' when the text is parsed back.
                AppendValue(CompanyName)
                AppendField(ConfigKeys.ContactNameTag)
                AppendValue(ContactName)
                AppendField(ConfigKeys.ContactEmailTag)
                AppendValue(ContactEmail)

                ' UTF-16 is used here to match the decoding in DecryptAndParse.
                Dim plainBytes() As Byte = Encoding.Unicode.GetBytes(_serializedPayload)
                Dim algorithm As SymmetricAlgorithm = StringLookup.CryptoHelper.CreateAlgorithm()
                algorithm.Mode = CipherMode.CBC
                Dim encryptor As ICryptoTransform = algorithm.CreateEncryptor(key, iv)
                Dim memory As New MemoryStream
                Dim crypto As New CryptoStream(memory, encryptor, CryptoStreamMode.Write)
                crypto.Write(plainBytes, 0, plainBytes.Length)
                ' FlushFinalBlock pads and writes the final block. Without it the ciphertext would
                ' be cut short and could not be decrypted.
                crypto.FlushFinalBlock()
                Dim cipherBytes() As Byte = memory.ToArray
                memory.Close()
                crypto.Close()
                ' After this line the buffer holds Base64 rather than plaintext, until the next
                ' call clears it.
                _serializedPayload = Convert.ToBase64String(cipherBytes)
                Return _serializedPayload

            End Function

            ''' <summary>
            ''' A separator goes in only when the buffer already has content. For example, after a
            ''' first pair, the next name is written as a separator followed by the name.
            ''' </summary>
            Friend Sub AppendField(ByVal name As String)

                If _serializedPayload.Length > 0 Then _serializedPayload &= StringLookup.CryptoHelper.GetString(9606)
                _serializedPayload &= name

            End Sub

            ''' <summary>
            ''' A value always follows a name, so the separator is added unconditionally.
            ''' DecryptAndParse splits on '|', so this looked-up separator must produce that
            ''' character for a round trip to parse.
            ''' </summary>
            Friend Sub AppendValue(ByVal value As Object)
                _serializedPayload &= StringLookup.CryptoHelper.GetString(9606)
                ' The branch is picked by the runtime type of the boxed value. A Nothing string
                ' matches no branch and reaches the Throw, as do types such as Long or Short.
                If TypeOf value Is Integer Then
                    _serializedPayload &= CType(value, Integer).ToString
                ElseIf TypeOf value Is DateTime Then
                    ' ParseDate reads fixed widths of 4, 2 and 2 characters. These format strings
                    ' must therefore pad the year, month and day to exactly those widths.
                    _serializedPayload &= CType(value, DateTime).Year.ToString(StringLookup.CryptoHelper.GetString(9612))
                    _serializedPayload &= CType(value, DateTime).Month.ToString(StringLookup.CryptoHelper.GetString(9620))
                    _serializedPayload &= CType(value, DateTime).Day.ToString(StringLookup.CryptoHelper.GetString(9620))
                ElseIf TypeOf value Is ULong Then
                    _serializedPayload &= CType(value, ULong).ToString
                ElseIf TypeOf value Is String Then
                    _serializedPayload &= value.ToString
                ElseIf TypeOf value Is Boolean Then
                    ' True writes the same string that ParseFlag tests for, so a True flag
                    ' survives a round trip. False writes a different marker, which ParseFlag maps
                    ' to False because it does not match.
                    _serializedPayload &= If(CType(value, Boolean), StringLookup.CryptoHelper.GetString(5896), StringLookup.CryptoHelper.GetString(9628))
                Else
                    ' Reaching this line means the value's runtime type matched none of the five
                    ' branches above.
                    Throw New Exception(StringLookup.CryptoHelper.GetString(9634))
                End If
            End Sub

        End Class

        Friend Partial Class LicenseCheck

            ''' <summary>
            ''' This field is Shared, so one key set is seen by every LicenseCheck instance.
            ''' </summary>
            Friend Shared LicenseData As Licensing.ActivationLicenseProvider.LicenseKeySet
            Friend UserName As String = ""
            Friend ModuleList As New ArrayList
            Friend AllowOffline As Boolean = True
            Friend AllowOnline As Boolean = True
            Friend AllowExport As Boolean
            Friend AllowImport As Boolean
            Friend AllowSync As Boolean
            Friend ServerUrl As String = ""
            Friend ProxyAddress As String = ""
            Friend UseProxy As Boolean
            Friend AllowBackup As Boolean
            Friend ShowSplash As Boolean = True
            Friend AllowPrint As Boolean
            Friend AllowEmail As Boolean
            Friend AutoUpdate As Boolean = True
            Friend AllowReports As Boolean
            Friend AllowMultiUser As Boolean
            Friend AllowCharts As Boolean
            Friend ReportFolder As String = ""
            Friend ValidateOnStart As Boolean = True
            Friend AllowTheming As Boolean
            Friend AllowPlugins As Boolean
            ''' <summary>
            ''' The string defaults in this class are looked up each time an instance is built.
            ''' </summary>
            Friend DataFolder As String = StringLookup.CryptoHelper.GetString(9670)
            Friend AllowLocalization As Boolean
            Friend MaxSessions As Integer = 28
            Friend CacheMode As String = ConfigKeys.CacheModeTag
            Friend RetryCount As Integer = 5
            Friend TimeoutSeconds As Integer
            Friend AllowRemote As Boolean
            Friend AllowAudit As Boolean
            Friend GracePeriodDays As Integer = 31
            Friend AllowDebug As Boolean
            ''' <summary>
            ''' Unlike the LicenseInfo dates, this one keeps the time of day: it is set to
            ''' construction time plus one day.
            ''' </summary>
            Friend NextCheckDate As DateTime = DateTime.Now.AddDays(1)
            Friend AllowCompression As Boolean
            Friend MaxUploadMb As Integer = 20
            Friend AllowScheduling As Boolean
            Friend MaxThreads As Integer = 10
            Friend AllowNotifications As Boolean
            Friend CacheMinutes As Integer = 60
            Friend AllowDashboards As Boolean
            Friend LicenseCount As Integer = 1
            Friend AllowArchive As Boolean
            Friend AllowFilters As Boolean = True
            Friend AllowEncryption As Boolean = True
            Friend AllowSearch As Boolean = True
            Friend AllowHistory As Boolean = True
            Friend AllowComments As Boolean = True
            Friend AllowSharing As Boolean = True
            Friend AllowTagging As Boolean = True
            Friend AllowWatermark As Boolean = True
            Friend AllowLogging As Boolean = True
            Friend AllowRoles As Boolean = True
            Friend AllowAlerts As Boolean = True
            Friend AllowWorkflows As Boolean = True
            Friend AllowWebhooks As Boolean
            Friend AllowTemplates As Boolean = True
            Friend AllowBulkEdit As Boolean = True
            Friend AllowDrafts As Boolean = True
            Friend ErrorMessage As String = StringLookup.CryptoHelper.GetString(9688)
            Friend WelcomeMessage As String = StringLookup.CryptoHelper.GetString(10000)
            Friend SupportUrl As String = StringLookup.CryptoHelper.GetString(10222)
            Friend HelpUrl As String = StringLookup.CryptoHelper.GetString(10650)
            Friend PrivacyUrl As String = StringLookup.CryptoHelper.GetString(10920)
            Friend TermsUrl As String = StringLookup.CryptoHelper.GetString(11094)
            Friend ExpiredMessage As String = StringLookup.CryptoHelper.GetString(11428)
            Friend RenewalUrl As String = StringLookup.CryptoHelper.GetString(11482)
            Friend PurchaseUrl As String = StringLookup.CryptoHelper.GetString(11644)
            Friend TrialMessage As String = StringLookup.CryptoHelper.GetString(11836)
            Friend ActivationMessage As String = StringLookup.CryptoHelper.GetString(12022)
            Friend IsActivated As Boolean = True
            Friend ReminderDays As Integer = 90
            Friend LastError As String = ""
            Friend StatusText As String = StringLookup.CryptoHelper.GetString(12132)
            ''' <summary>
            ''' Each instance gets its own empty Hashtable.
            ''' </summary>
            Friend Settings As New Hashtable

            ' Verify the signed license data
            Friend Function VerifySignature(ByVal data() As Byte) As Boolean
                Dim memory As IO.MemoryStream
                Dim reader As IO.BinaryReader
                Dim signature() As Byte
                Dim payload() As Byte

                Try

                    memory = New IO.MemoryStream(data)
                    reader = New IO.BinaryReader(memory)
                    memory.Position = 0
                    ' If the length prefix is larger than the data, ReadBytes returns only the
                    ' bytes that are left.
                    signature = reader.ReadBytes(reader.ReadInt32)
                    ' The payload length comes from the total length minus the 4-byte prefix and
                    ' the signature bytes actually read. For example, a 300-byte blob with a
                    ' 256-byte signature leaves a 40-byte payload.
                    payload = reader.ReadBytes(CInt(memory.Length - 4 - signature.Length))
                    reader.Close()

                    ' A verifier is built on each call from a looked-up key string and the value
                    ' 2048. It checks the payload against the signature.
                    If Licensing.ActivationLicenseProvider.VerifySignature(Licensing.ActivationLicenseProvider.CreateVerifier(StringLookup.CryptoHelper.GetString(6336), 2048), payload, signature) Then
                        Return True
                    Else
                        Return False

                    End If
                Catch
                    Return False

                End Try

            End Function

            ''' <summary>
            ''' Reads one segment whose length is given by the single byte at position. It copies
            ''' that many following bytes and moves position past both the length byte and the
            ''' segment. For example, position 0 with buffer(0)=3 copies bytes 1–3 and leaves
            ''' position at 4. A length byte of 0 gives an empty array and advances position by 1,
            ''' and a segment running past the end of the buffer throws.
            ''' </summary>
            Private Shared Function ReadSegment(ByRef position As Integer, ByVal buffer() As Byte) As Byte()
                Dim segment(buffer(position) - 1) As Byte
                Array.Copy(buffer, position + 1, segment, 0, segment.Length)
                position = position + 1 + segment.Length
                Return segment
            End Function
        End Class
    End Class

End Namespace
