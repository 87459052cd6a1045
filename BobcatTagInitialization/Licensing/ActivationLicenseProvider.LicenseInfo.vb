' Defines a license record that is written as alternating name and value text, encrypted with a
' CBC cipher and Base64-encoded, and the reverse path that decodes, decrypts, splits and parses
' that text back into fields. Both directions match field names against the same shared strings in
' LicenseFieldNames, so the names EncryptToBase64 writes are the ones DecryptAndLoad recognises.
' The cipher object comes from YUFOjLD2Ke in both directions, and callers must pass the same key
' and IV to both. LicenseLoader holds defaulted settings and checks data made of a length-prefixed
' signature followed by content.
Imports System.Security.Cryptography
Imports Support.StringResources

Namespace Licensing
Partial Friend Class ActivationLicenseProvider
	Inherits System.ComponentModel.LicenseProvider
	Partial Friend Class LicenseFieldNames
		''' <summary>
		''' Each name is computed once, when the class is first touched, by calling PhdOLomeEa with
		''' a fixed number; it is not recomputed per use.
		''' </summary>
		Friend Shared LicenseFieldKey01 As String = PhdOLomeEa(11186)
		Friend Shared LicenseFieldKey02 As String = PhdOLomeEa(11232)
		Friend Shared LicenseFieldKey03 As String = PhdOLomeEa(11248)
		Friend Shared LicenseFieldKey04 As String = PhdOLomeEa(11298)
		Friend Shared LicenseFieldKey05 As String = PhdOLomeEa(11338)
		Friend Shared LicenseFieldKey06 As String = PhdOLomeEa(11376)
		Friend Shared LicenseFieldKey07 As String = PhdOLomeEa(11408)
		Friend Shared LicenseFieldKey08 As String = PhdOLomeEa(11446)
		Friend Shared LicenseFieldKey09 As String = PhdOLomeEa(11488)
		Friend Shared LicenseFieldKey10 As String = PhdOLomeEa(11530)
		Friend Shared LicenseFieldKey11 As String = PhdOLomeEa(11568)
		Friend Shared LicenseFieldKey12 As String = PhdOLomeEa(11606)
		Friend Shared LicenseFieldKey13 As String = PhdOLomeEa(11652)
		Friend Shared LicenseDefaultKey As String = PhdOLomeEa(11686)
		Friend Shared LicenseFieldKey15 As String = PhdOLomeEa(11748)
		Friend Shared LicenseFieldKey16 As String = PhdOLomeEa(11780)
		Friend Shared LicenseFieldKey17 As String = PhdOLomeEa(11806)
		Friend Shared LicenseFieldKey18 As String = PhdOLomeEa(11836)
		Friend Shared LicenseFieldKey19 As String = PhdOLomeEa(11860)
		Friend Shared LicenseFieldKey20 As String = PhdOLomeEa(11898)
		Friend Shared LicenseFieldKey21 As String = PhdOLomeEa(11930)
		Friend Shared LicenseFieldKey22 As String = PhdOLomeEa(11972)
		Friend Shared LicenseFieldKey23 As String = PhdOLomeEa(12008)
		Friend Shared LicenseFieldKey24 As String = PhdOLomeEa(12046)
		Friend Shared LicenseFieldKey25 As String = PhdOLomeEa(12080)
		Friend Shared LicenseFieldKey26 As String = PhdOLomeEa(12116)
		''' <summary>
		''' These twelve names are the keys of the serialized record and must differ from each
		''' other, because DecryptAndLoad takes the first If branch whose name matches.
		''' </summary>
		Friend Shared LicenseIntKeyFirst As String = PhdOLomeEa(12144)
		Friend Shared LicenseIntKeySecond As String = PhdOLomeEa(12150)
		Friend Shared LicenseIntKeyThird As String = PhdOLomeEa(12156)
		Friend Shared LicenseIntKeyFourth As String = PhdOLomeEa(12162)
		Friend Shared LicenseULongKey As String = PhdOLomeEa(12168)
		Friend Shared LicenseDateKeyStart As String = PhdOLomeEa(12174)
		Friend Shared LicenseDateKeyEnd As String = PhdOLomeEa(12180)
		Friend Shared LicenseTextKeyOne As String = PhdOLomeEa(12186)
		Friend Shared LicenseDateKeyCheck As String = PhdOLomeEa(12192)
		Friend Shared LicenseFlagKey As String = PhdOLomeEa(12198)
		Friend Shared LicenseTextKeyTwo As String = PhdOLomeEa(12204)
		Friend Shared LicenseTextKeyThree As String = PhdOLomeEa(12210)
		Friend Shared LicenseFieldKey39 As String = PhdOLomeEa(12216)
		Friend Shared LicenseFieldKey40 As String = PhdOLomeEa(12224)
	End Class
	''' <summary>
	''' Each instance is one license record; set its fields and call EncryptToBase64, or call
	''' DecryptAndLoad to overwrite fields from a payload.
	''' </summary>
	Friend Class LicenseInfo
		''' <summary>
		''' StartDate and EndDate default to the date the object was created, at midnight; a payload
		''' that lacks their keys leaves these defaults in place.
		''' </summary>
		Friend StartDate As New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)
		Friend EndDate As New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)
		''' <summary>
		''' CheckDate defaults to a fixed early date instead of today, unlike the two dates above.
		''' </summary>
		Friend CheckDate As New DateTime(1700, 1, 1)
		Friend Quota As Integer
		Friend Limit As Integer
		Friend Version As Integer = 1
		Friend Identifier As ULong
		Friend Tier As Integer
		Friend Owner As String = ""
		Friend IsActive As Boolean = True
		Friend Product As String = ""
		Friend Customer As String = ""
		''' <summary>
		''' Working buffer: EncryptToBase64 rebuilds the plain text here, then replaces it with the
		''' Base64 result it returns.
		''' </summary>
		Private _serializedPayload As String = ""

		''' <summary>
		''' Base64 decoding and decryption run outside the Try, so a bad payload, wrong key or wrong
		''' IV throws to the caller; only failures while parsing fields return False.
		''' </summary>
		Friend Function DecryptAndLoad(payload As String, key() As Byte, iv() As Byte) As Boolean
			Dim cipherBytes() As Byte = Convert.FromBase64String(payload)
			Dim algorithm As SymmetricAlgorithm = YUFOjLD2Ke()
			algorithm.Mode = CipherMode.CBC
			Dim decryptor As ICryptoTransform = algorithm.CreateDecryptor(key, iv)
			Dim buffer As New IO.MemoryStream()
			Dim cryptoStream As New CryptoStream(buffer, decryptor, CryptoStreamMode.Write)
			cryptoStream.Write(cipherBytes, 0, cipherBytes.Length)
			' FlushFinalBlock processes the last block and strips the padding; without it the
			' final bytes of plain text would be missing.
			cryptoStream.FlushFinalBlock()
			Dim plainBytes() As Byte = buffer.ToArray()
			buffer.Close()
			cryptoStream.Close()
			' Decodes as UTF-16, the same encoding EncryptToBase64 uses before encrypting.
			payload = System.Text.Encoding.Unicode.GetString(plainBytes, 0, plainBytes.Length)
			Dim parts() As String
			Dim index As Integer
			Try
				parts = payload.Split("|"c)
				' Parts are read as name/value pairs; with 5 parts, 5 \ 2 - 1 = 1, so pairs (0,1)
				' and (2,3) are read and the odd trailing part is ignored. Unknown names are
				' skipped, and a repeated name keeps its last value.
				For index = 0 To parts.Length \ 2 - 1
					If parts(index * 2) = LicenseFieldNames.LicenseIntKeyFirst Then
						' A non-numeric or out-of-range number throws here and ends in the Catch,
						' which returns False.
						Quota = ParseInt(parts(index * 2 + 1))
					ElseIf parts(index * 2) = LicenseFieldNames.LicenseIntKeySecond Then
						Limit = ParseInt(parts(index * 2 + 1))
					ElseIf parts(index * 2) = LicenseFieldNames.LicenseIntKeyThird Then
						Version = ParseInt(parts(index * 2 + 1))
					ElseIf parts(index * 2) = LicenseFieldNames.LicenseIntKeyFourth Then
						Tier = ParseInt(parts(index * 2 + 1))
					ElseIf parts(index * 2) = LicenseFieldNames.LicenseULongKey Then
						Identifier = ParseULong(parts(index * 2 + 1))
					ElseIf parts(index * 2) = LicenseFieldNames.LicenseDateKeyStart Then
						StartDate = ParseDate(parts(index * 2 + 1))
					ElseIf parts(index * 2) = LicenseFieldNames.LicenseDateKeyEnd Then
						EndDate = ParseDate(parts(index * 2 + 1))
					ElseIf parts(index * 2) = LicenseFieldNames.LicenseDateKeyCheck Then
						CheckDate = ParseDate(parts(index * 2 + 1))
					ElseIf parts(index * 2) = LicenseFieldNames.LicenseFlagKey Then
						IsActive = ParseBool(parts(index * 2 + 1))
					ElseIf parts(index * 2) = LicenseFieldNames.LicenseTextKeyOne Then
						' Text values are taken as they are, with no unescaping.
						Owner = parts(index * 2 + 1)
					ElseIf parts(index * 2) = LicenseFieldNames.LicenseTextKeyTwo Then
						Product = parts(index * 2 + 1)
					ElseIf parts(index * 2) = LicenseFieldNames.LicenseTextKeyThree Then
						Customer = parts(index * 2 + 1)
					End If
				Next
			Catch
				' Fields parsed before the failing pair keep their new values, so on False the
				' record may be partly updated.
				Return False
			End Try
			Return True
		End Function
		Friend Function ParseBool(value As String) As Boolean
			' Returns True only for an exact, case-sensitive match with the string AppendValue
			' writes for True; any other text gives False.
			If value = PhdOLomeEa(8508) Then
				Return True
			End If
			Return False
		End Function
		Friend Function ParseInt(value As String) As Integer
			' Convert.ToInt32 parses with the current culture; Nothing gives 0.
			Return Convert.ToInt32(value)
		End Function
		Friend Function ParseULong(value As String) As ULong
			Return Convert.ToUInt64(value)
		End Function
		Friend Function ParseDate(value As String) As DateTime
			' Expects fixed positions: characters 0-3 are the year, 4-5 the month and 6-7 the day.
			' Extra characters are ignored, while a shorter string or an invalid month or day
			' throws.
			Dim yearText As String = value.Substring(0, 4)
			Dim monthText As String = value.Substring(4, 2)
			Dim dayText As String = value.Substring(6, 2)
			Return New DateTime(Convert.ToInt32(yearText), Convert.ToInt32(monthText), Convert.ToInt32(dayText))
		End Function
		Friend Function EncryptToBase64(key() As Byte, iv() As Byte) As String
			' Cleared first so a second call does not append to the previous Base64 result left in
			' the buffer.
			_serializedPayload = ""
			' Fields are written in a fixed order. Because AppendFieldName adds a separator before
			' every name except the first and AppendValue adds one before every value, the text
			' reads name, value, name, value with no leading separator.
			AppendFieldName(LicenseFieldNames.LicenseIntKeyFirst)
			AppendValue(Quota)
			AppendFieldName(LicenseFieldNames.LicenseIntKeySecond)
			AppendValue(Limit)
			AppendFieldName(LicenseFieldNames.LicenseIntKeyThird)
			AppendValue(Version)
			AppendFieldName(LicenseFieldNames.LicenseIntKeyFourth)
			AppendValue(Tier)
			AppendFieldName(LicenseFieldNames.LicenseULongKey)
			AppendValue(Identifier)
			AppendFieldName(LicenseFieldNames.LicenseDateKeyStart)
			AppendValue(StartDate)
			AppendFieldName(LicenseFieldNames.LicenseDateKeyEnd)
			AppendValue(EndDate)
			AppendFieldName(LicenseFieldNames.LicenseDateKeyCheck)
			AppendValue(CheckDate)
			AppendFieldName(LicenseFieldNames.LicenseFlagKey)
			AppendValue(IsActive)
			AppendFieldName(LicenseFieldNames.LicenseTextKeyOne)
			AppendValue(Owner)
			AppendFieldName(LicenseFieldNames.LicenseTextKeyTwo)
			AppendValue(Product)
			AppendFieldName(LicenseFieldNames.LicenseTextKeyThree)
			AppendValue(Customer)
			Dim plainBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(_serializedPayload)
			Dim algorithm As SymmetricAlgorithm = YUFOjLD2Ke()
			algorithm.Mode = CipherMode.CBC
			Dim encryptor As ICryptoTransform = algorithm.CreateEncryptor(key, iv)
			Dim buffer As New IO.MemoryStream()
			Dim cryptoStream As New CryptoStream(buffer, encryptor, CryptoStreamMode.Write)
			cryptoStream.Write(plainBytes, 0, plainBytes.Length)
			cryptoStream.FlushFinalBlock()
			Dim cipherBytes() As Byte = buffer.ToArray()
			buffer.Close()
			cryptoStream.Close()
			' The Base64 result is also kept in _serializedPayload until the next call.
			_serializedPayload = System.Convert.ToBase64String(cipherBytes)
			Return _serializedPayload
		End Function
		''' <summary>
		''' The separator is skipped only while the buffer is empty, which is true just for the
		''' first name after the reset.
		''' </summary>
		Friend Sub AppendFieldName(name As String)
			If _serializedPayload.Length > 0 Then
				_serializedPayload += PhdOLomeEa(12230)
			End If
			_serializedPayload += name
		End Sub
		Friend Sub AppendValue(value As Object)
			' DecryptAndLoad splits on the "|" character, so loading works only if
			' PhdOLomeEa(12230) returns exactly that single character.
			_serializedPayload += PhdOLomeEa(12230)
			If TypeOf (value) Is Integer Then
				_serializedPayload += (CType(value, Integer)).ToString()
			ElseIf TypeOf (value) Is DateTime Then
				' Year, month and day are formatted with the strings from PhdOLomeEa(12236) and
				' (12244); ParseDate reads them back only if these give 4, 2 and 2 digits with no
				' other characters.
				_serializedPayload += CType(value, DateTime).Year.ToString(PhdOLomeEa(12236)) & CType(value, DateTime).Month.ToString(PhdOLomeEa(12244)) & CType(value, DateTime).Day.ToString(PhdOLomeEa(12244))
			ElseIf TypeOf (value) Is ULong Then
				_serializedPayload += (CType(value, ULong)).ToString()
			ElseIf TypeOf (value) Is String Then
				' Strings are not escaped, so a separator inside Owner, Product or Customer shifts
				' every later pair when the text is loaded.
				_serializedPayload += (CType(value, String)).ToString()
			ElseIf TypeOf (value) Is Boolean Then
				If CType(value, Boolean) = True Then
					_serializedPayload += PhdOLomeEa(8508)
				Else
					_serializedPayload += PhdOLomeEa(12252)
				End If
			Else
				' Any other runtime type, such as Long or Double, throws.
				Throw New Exception(PhdOLomeEa(12258))
			End If
		End Sub
	End Class
	Partial Friend Class LicenseLoader
		Friend Comment As String = ""
		''' <summary>
		''' Shared, so one value serves every LicenseLoader instance.
		''' </summary>
		Friend Shared CachedKeySet As LicenseKeySet
		Friend Entries As New ArrayList()
		Friend AllowTrial As Boolean = True
		Friend AllowExport As Boolean = True
		Friend AllowPrint As Boolean
		Friend AllowNetwork As Boolean
		Friend AllowOffline As Boolean
		Friend Edition As String = ""
		Friend Reference As String = ""
		Friend ShowWatermark As Boolean
		Friend ShowSplash As Boolean
		Friend EnableUpdates As Boolean = True
		Friend EnableLogging As Boolean
		Friend EnableTelemetry As Boolean
		Friend EnableNotifications As Boolean = True
		Friend AllowDiagnostics As Boolean
		Friend AllowTransfer As Boolean
		Friend AllowRoaming As Boolean
		Friend Note As String = ""
		Friend AllowSharing As Boolean = True
		Friend AllowDowngrade As Boolean
		Friend AllowMigration As Boolean
		Friend DefaultCulture As String = PhdOLomeEa(12294)
		Friend IsPerpetual As Boolean
		Friend GraceDays As Integer = 28
		''' <summary>
		''' Starts as LicenseDefaultKey, taken when the instance is created.
		''' </summary>
		Friend ActiveKeyName As String = LicenseFieldNames.LicenseDefaultKey
		Friend MaxUsers As Integer = 5
		Friend MaxDevices As Integer
		Friend AllowClones As Boolean
		Friend AllowVirtual As Boolean
		Friend ValidityDays As Integer = 31
		Friend AllowBeta As Boolean
		''' <summary>
		''' Set to one day after the moment the instance is created.
		''' </summary>
		Friend NextCheck As DateTime = DateTime.Now.AddDays(1)
		Friend AllowBackup As Boolean
		Friend MaxSessions As Integer = 20
		Friend AllowRemote As Boolean
		Friend RetryCount As Integer = 10
		Friend AllowPlugins As Boolean
		Friend TimeoutSeconds As Integer = 60
		Friend AllowScripts As Boolean
		Friend Priority As Integer = 1
		Friend AllowExtensions As Boolean
		Friend AllowReports As Boolean = True
		Friend AllowApi As Boolean = True
		Friend AllowImport As Boolean = True
		Friend AllowPrintPreview As Boolean = True
		Friend AllowCloud As Boolean = True
		Friend AllowSync As Boolean = True
		Friend AllowAutoUpdate As Boolean = True
		Friend AllowLicenseMove As Boolean = True
		Friend AllowReset As Boolean = True
		Friend AllowReinstall As Boolean = True
		Friend AllowSubscription As Boolean = True
		Friend AllowBundle As Boolean = True
		Friend AllowTemplates As Boolean
		Friend AllowCustomBranding As Boolean = True
		Friend AllowAddons As Boolean = True
		Friend AllowExternalData As Boolean = True
		Friend ProductLabel As String = PhdOLomeEa(12312)
		Friend LicenseeName As String = PhdOLomeEa(12624)
		Friend SupportUrl As String = PhdOLomeEa(12846)
		Friend HelpUrl As String = PhdOLomeEa(13274)
		Friend ContactUrl As String = PhdOLomeEa(13544)
		Friend PurchaseUrl As String = PhdOLomeEa(13718)
		Friend RenewUrl As String = PhdOLomeEa(14052)
		Friend ValidationUrl As String = PhdOLomeEa(14106)
		Friend ActivationUrl As String = PhdOLomeEa(14268)
		Friend DeactivationUrl As String = PhdOLomeEa(14460)
		Friend StatusUrl As String = PhdOLomeEa(14646)
		Friend AllowOfflineGrace As Boolean = True
		Friend GracePeriodDays As Integer = 90
		Friend LastError As String = ""
		Friend Footer As String = PhdOLomeEa(14756)
		Friend Tokens As New Hashtable()
		''' <summary>
		''' Expects a 4-byte Int32 signature length L, then L signature bytes, then the content as
		''' all remaining bytes. For 300 bytes with L = 256, the content is 300 - 4 - 256 = 40
		''' bytes.
		''' </summary>
		Friend Function VerifySignature(data() As Byte) As Boolean
			Try
				Dim stream As New IO.MemoryStream(data)
				Dim reader As New IO.BinaryReader(stream)
				stream.Position = 0
				' A negative length makes ReadBytes throw, which ends in the Catch and returns
				' False.
				Dim signature() As Byte = reader.ReadBytes(reader.ReadInt32())
				Dim content() As Byte = reader.ReadBytes(CInt(stream.Length - 4 - signature.Length))
				reader.Close()
				' Any exception from building the verifier or from checking the signature also
				' returns False, so callers cannot tell a malformed input from a bad signature.
				If ActivationLicenseProvider.VerifySignature(ActivationLicenseProvider.CreateVerifier(PhdOLomeEa(8808), 2048), content, signature) Then
					Return True
				End If
				Return False
			Catch
				Return False
			End Try
		End Function
		''' <summary>
		''' Reads a block with a one-byte length prefix, so a block holds 0 to 255 bytes. If
		''' data(offset) is 3, the next 3 bytes are copied and offset moves forward by 4. A prefix
		''' of 0 gives an empty array, and a block that runs past the end of data throws.
		''' </summary>
		Private Shared Function ReadBlock(ByRef offset As Integer, data() As Byte) As Byte()
			Dim block(data(offset) - 1) As Byte
			Array.Copy(data, offset + 1, block, 0, block.Length)
			offset = offset + 1 + block.Length
			Return block
		End Function
	End Class
End Class
End Namespace
