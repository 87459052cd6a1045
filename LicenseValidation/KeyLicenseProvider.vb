' Builds license key strings from byte arrays returned by StringCrypto.CryptoFactory.TShQlqvdp,
' writing selected bytes as text with the format string from zwKBqQIGg(1122) and separating groups
' with zwKBqQIGg(188). BuildLicenseKey assembles six two-byte segments. For each segment, its flag
' chooses between the text of a helper method and the key built so far, which makes later segments
' depend on earlier ones. ComputeFormattedKey encrypts a fixed string with EncryptToBase64 and
' formats the first sixteen bytes of the result. When asked, it caches that key in CachedKey.
Partial Friend Class KeyLicenseProvider
	Inherits System.ComponentModel.LicenseProvider

	''' <summary>
	''' Shared by every caller. BuildLicenseKey holds it for its whole run, so reading _licenseKey
	''' and building the key never interleave across threads.
	''' </summary>
	Friend Shared [SyncLock] As Object = New Object()

	''' <summary>
	''' Used only by ComputeFormattedKey, and only when storeResult is True and this is non-empty.
	''' </summary>
	Friend Shared KeyPrefix As String = ""

	Private Shared _licenseKey As String

	''' <summary>
	''' Written only by ComputeFormattedKey(True).
	''' </summary>
	Friend Shared CachedKey As String

	Friend Shared Function BuildLicenseKey( _
	  ByVal useSegment2 As Boolean, _
	  ByVal useSegment3 As Boolean, _
	  ByVal useSegment4 As Boolean, _
	  ByVal useSegment5 As Boolean, _
	  ByVal useSegment1 As Boolean, _
	  ByVal useSegment6 As Boolean, _
	  ByVal applyStoredKey As Boolean) As String

		SyncLock [SyncLock]
			' The stored key is applied only when requested and at least 29 characters long.
			' Nothing or a shorter key leaves the flags to U1r3ad6u2p untouched.
			If (applyStoredKey AndAlso _licenseKey IsNot Nothing AndAlso _licenseKey.Length >= 29) Then
				U1r3ad6u2p(_licenseKey, useSegment2, useSegment3, useSegment4, useSegment5, useSegment1, useSegment6)
			End If

			Dim r As String = ""

			' The first segment sets r's start. When its flag is off, r begins with the string
			' from zwKBqQIGg(2900) instead.
			If useSegment1 Then
				' Bytes 3 and 11 are read, so the returned array must hold at least twelve
				' elements.
				Dim bytes As Byte() = StringCrypto.CryptoFactory.TShQlqvdp(System.Text.Encoding.Unicode.GetBytes(ldi3BOYDuF()))

				r = bytes(3).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
				r = r & bytes(11).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122)) & StringCrypto.CryptoFactory.zwKBqQIGg(188)
			Else
				r = StringCrypto.CryptoFactory.zwKBqQIGg(2900)
			End If

			If useSegment2 Then
				Dim bytes As Byte() = StringCrypto.CryptoFactory.TShQlqvdp(System.Text.Encoding.Unicode.GetBytes(RNQ3uDskNv()))

				r &= bytes(3).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
				r = r & bytes(11).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122)) & StringCrypto.CryptoFactory.zwKBqQIGg(188)
			Else
				' With the flag off, this segment comes from bytes 6 and 7 of the transform of r
				' itself, so it changes whenever any earlier segment changes.
				Dim bytes As Byte() = StringCrypto.CryptoFactory.TShQlqvdp(System.Text.Encoding.Unicode.GetBytes(r))
				r &= bytes(6).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
				r = r & bytes(7).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122)) & StringCrypto.CryptoFactory.zwKBqQIGg(188)
			End If

			If useSegment3 Then
				Dim bytes As Byte() = StringCrypto.CryptoFactory.TShQlqvdp(System.Text.Encoding.Unicode.GetBytes(zbO38FqfbV()))

				r &= bytes(3).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
				r = r & bytes(11).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122)) & StringCrypto.CryptoFactory.zwKBqQIGg(188)
			Else
				Dim bytes As Byte() = StringCrypto.CryptoFactory.TShQlqvdp(System.Text.Encoding.Unicode.GetBytes(r))
				' Reading byte 15 needs an array of at least sixteen elements.
				r &= bytes(15).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
				r = r & bytes(7).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122)) & StringCrypto.CryptoFactory.zwKBqQIGg(188)
			End If

			If useSegment4 Then
				Dim bytes As Byte() = StringCrypto.CryptoFactory.TShQlqvdp(System.Text.Encoding.Unicode.GetBytes(eu535RKd7o()))

				r &= bytes(3).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
				r = r & bytes(11).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122)) & StringCrypto.CryptoFactory.zwKBqQIGg(188)
			Else
				Dim bytes As Byte() = StringCrypto.CryptoFactory.TShQlqvdp(System.Text.Encoding.Unicode.GetBytes(r))
				r &= bytes(2).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
				r = r & bytes(14).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122)) & StringCrypto.CryptoFactory.zwKBqQIGg(188)
			End If

			If useSegment5 Then
				Dim bytes As Byte() = StringCrypto.CryptoFactory.TShQlqvdp(System.Text.Encoding.Unicode.GetBytes(mNF30YM4UG()))

				r &= bytes(3).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
				r = r & bytes(11).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122)) & StringCrypto.CryptoFactory.zwKBqQIGg(188)
			Else
				Dim bytes As Byte() = StringCrypto.CryptoFactory.TShQlqvdp(System.Text.Encoding.Unicode.GetBytes(r))
				r &= bytes(1).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
				r = r & bytes(9).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122)) & StringCrypto.CryptoFactory.zwKBqQIGg(188)
			End If

			' Unlike the others, the last segment adds no trailing separator, so the key ends on
			' formatted bytes.
			If useSegment6 Then
				Dim bytes As Byte() = StringCrypto.CryptoFactory.TShQlqvdp(System.Text.Encoding.Unicode.GetBytes(Pxy3qNOYjA()))

				r &= bytes(3).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
				r &= bytes(11).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
			Else
				Dim bytes As Byte() = StringCrypto.CryptoFactory.TShQlqvdp(System.Text.Encoding.Unicode.GetBytes(r))
				r &= bytes(6).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
				r &= bytes(8).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
			End If

			Return r
		End SyncLock
	End Function

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
	Friend Shared Function EncryptToBase64(ByVal value As String) As String
		' Key and IV placeholders.
		Dim key As Byte() = New Byte(31) {}
		' Sizes are 32 bytes for the key and 16 for the IV. The algorithm from Hcb8msj6Z must
		' accept them, or CreateEncryptor throws.
		Dim iv As Byte() = New Byte(15) {}

		Dim algorithm As System.Security.Cryptography.SymmetricAlgorithm = StringCrypto.CryptoFactory.Hcb8msj6Z()
		algorithm.Mode = System.Security.Cryptography.CipherMode.CBC

		Dim encryptor As System.Security.Cryptography.ICryptoTransform = algorithm.CreateEncryptor(key, iv)
		Dim memory As New System.IO.MemoryStream()
		Dim crypto As New System.Security.Cryptography.CryptoStream(memory, encryptor, System.Security.Cryptography.CryptoStreamMode.Write)
		Dim data As Byte() = System.Text.Encoding.Unicode.GetBytes(value)
		crypto.Write(data, 0, data.Length)
		' Writes the final padded block. Without it, ToArray would miss the last block.
		crypto.FlushFinalBlock()
		Dim result As Byte() = memory.ToArray()
		' ToArray has already copied the bytes, so closing memory before crypto loses nothing.
		memory.Close()
		crypto.Close()

		Return System.Convert.ToBase64String(result)
	End Function

	Friend Overloads Shared Function ComputeFormattedKey(ByVal storeResult As Boolean) As String
		If storeResult Then
			all32hex2Q()
		End If

		Dim r As String = StringCrypto.CryptoFactory.zwKBqQIGg(2930)

		If storeResult AndAlso KeyPrefix.Length > 0 Then
			r = KeyPrefix & r
		End If

		r = EncryptToBase64(r)

		' UTF-16 gives two bytes per Base64 character: the character code, then zero. For example,
		' "Q" becomes 0x51, 0x00. The sixteen bytes read below therefore cover the first eight
		' characters.
		Dim bytes As Byte() = System.Text.Encoding.Unicode.GetBytes(r)
		r = ""

		' Needs at least eight Base64 characters. Any non-empty ciphertext block yields that many.
		For i As Integer = 0 To 15
			r &= bytes(i).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
		Next

		r = StringCrypto.CryptoFactory.zwKBqQIGg(3014) & r & StringCrypto.CryptoFactory.zwKBqQIGg(3020)

		' Each position is counted on the string as already changed by earlier inserts, so these
		' four must stay in this order.
		r = r.Insert(9, StringCrypto.CryptoFactory.zwKBqQIGg(188))
		r = r.Insert(14, StringCrypto.CryptoFactory.zwKBqQIGg(188))
		r = r.Insert(19, StringCrypto.CryptoFactory.zwKBqQIGg(188))
		r = r.Insert(24, StringCrypto.CryptoFactory.zwKBqQIGg(188))

		' CachedKey is replaced only when storing is requested. Otherwise the key is returned
		' without side effects, apart from the encryption call.
		If storeResult Then
			CachedKey = r
		End If

		Return r
	End Function

End Class
