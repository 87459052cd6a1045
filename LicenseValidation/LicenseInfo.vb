' Turns a license record into an encrypted Base64 string and reads it back. SaveState builds
' "key|value|key|value…" text through WriteKey and WriteValue, using the tags from LookupStrings.
' It encodes that text as UTF-16, encrypts it in CBC mode with a caller-supplied key and IV, and
' returns Base64. LoadState reverses these steps and maps each tag back onto its field through the
' Parse* helpers. Both methods must receive the same key and IV, and each value's text format must
' match its parser.
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

Partial Friend Class KeyLicenseProvider

#Region " Obfuscated "
    Friend Class LicenseInfo
        ''' <summary>
        ''' Date-only values are used because dates are serialized with year, month and day alone,
        ''' so a time part would be lost on a round trip.
        ''' </summary>
        Friend IssuedOn As Date = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day)
        Friend LastCheckedOn As Date = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day)
        ''' <summary>
        ''' Keeps this placeholder value unless the loaded text carries an ExpiresOn pair.
        ''' </summary>
        Friend ExpiresOn As Date = New DateTime(1700, 1, 1)
        Friend MaxUsers As Integer
        Friend MaxDevices As Integer
        Friend FormatVersion As Integer = 1
        Friend LicenseId As ULong
        Friend Edition As Integer
        Friend CustomerName As String = ""
        Friend IsTrial As Boolean = True
        Friend CompanyName As String = ""
        Friend Signature As String = ""
        ''' <summary>
        ''' Accumulates the plain "key|value" text while SaveState runs. Afterwards it holds the
        ''' final Base64 result.
        ''' </summary>
        Dim _serializedBuffer As String = ""
        ''' <summary>
        ''' Decrypts with key n and IV o, then pairs up tokens. Failures during Base64 decoding or
        ''' decryption happen outside the Try, so they reach the caller instead of returning False.
        ''' </summary>
        Friend Function LoadState(ByVal e As String, ByVal n() As Byte, ByVal o() As Byte) As Boolean
            Dim p() As Byte = Convert.FromBase64String(e)
            Dim q As SymmetricAlgorithm = StringCrypto.CryptoFactory.CreateAlgorithm()
            q.Mode = CipherMode.CBC
            Dim r As ICryptoTransform = q.CreateDecryptor(n, o)
            Dim s As New MemoryStream
            Dim t As New CryptoStream(s, r, CryptoStreamMode.Write)
            t.Write(p, 0, p.Length)
            t.FlushFinalBlock()
            Dim u() As Byte = s.ToArray()
            s.Close()
            t.Close()
            ' UTF-16 here matches Encoding.Unicode in SaveState. Any other encoding would garble
            ' every token.
            e = System.Text.Encoding.Unicode.GetString(u, 0, u.Length)
            Try
                ' A value that itself contains "|" splits into extra tokens and shifts every later
                ' key/value pair out of alignment.
                Dim v() As String = e.Split("|"c)
                Dim w As Integer
                ' Tokens are read in pairs, and an odd trailing token is ignored. SaveState writes
                ' 13 pairs, which gives 26 tokens, so w runs from 0 to 12. Unknown tags are
                ' skipped, and absent tags leave their fields at their defaults.
                For w = 0 To v.Length \ 2 - 1
                    If v(w * 2) = KeyLicenseProvider.LookupStrings.KeyFirstCount Then
                        MaxUsers = ParseInt(v(w * 2 + 1))
                    ElseIf v(w * 2) = KeyLicenseProvider.LookupStrings.KeySecondCount Then
                        MaxDevices = ParseInt(v(w * 2 + 1))
                    ElseIf v(w * 2) = KeyLicenseProvider.LookupStrings.KeyFormatVersion Then
                        FormatVersion = ParseInt(v(w * 2 + 1))
                    ElseIf v(w * 2) = KeyLicenseProvider.LookupStrings.KeyEdition Then
                        Edition = ParseInt(v(w * 2 + 1))
                    ElseIf v(w * 2) = KeyLicenseProvider.LookupStrings.KeyLicenseId Then
                        LicenseId = ParseULong(v(w * 2 + 1))
                    ElseIf v(w * 2) = KeyLicenseProvider.LookupStrings.KeyIssuedOn Then
                        IssuedOn = ParseDate(v(w * 2 + 1))
                    ElseIf v(w * 2) = KeyLicenseProvider.LookupStrings.KeyLastCheckedOn Then
                        LastCheckedOn = ParseDate(v(w * 2 + 1))
                    ElseIf v(w * 2) = KeyLicenseProvider.LookupStrings.KeyExpiresOn Then
                        ExpiresOn = ParseDate(v(w * 2 + 1))
                    ElseIf v(w * 2) = KeyLicenseProvider.LookupStrings.KeyIsTrial Then
                        IsTrial = ParseBool(v(w * 2 + 1))
                    ElseIf v(w * 2) = KeyLicenseProvider.LookupStrings.KeyCustomerName Then
                        CustomerName = v(w * 2 + 1)
                    ElseIf v(w * 2) = KeyLicenseProvider.LookupStrings.KeyCompanyName Then
                        CompanyName = v(w * 2 + 1)
                    ElseIf v(w * 2) = KeyLicenseProvider.LookupStrings.KeySignature Then
                        Signature = v(w * 2 + 1)
                    End If
                Next
            Catch
                ' Parse failures, such as non-numeric text or a date shorter than eight
                ' characters, end up here. Fields assigned before the failure keep their new
                ' values.
                Return False
            End Try

            Return True
        End Function
        ''' <summary>
        ''' Only the exact, case-sensitive text "True" gives True, which matches what WriteValue
        ''' emits.
        ''' </summary>
        Friend Function ParseBool(ByVal e As String) As Boolean
            If e = "True" Then
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Text that is not numeric throws FormatException, and out-of-range text throws
        ''' OverflowException. LoadState catches both.
        ''' </summary>
        Friend Function ParseInt(ByVal e As String) As Integer
            Return Convert.ToInt32(e)
        End Function
        Friend Function ParseULong(ByVal e As String) As ULong
            Return Convert.ToUInt64(e)
        End Function
        ''' <summary>
        ''' Reads the first four characters as the year, the next two as the month and the next two
        ''' as the day, the layout WriteValue produces. Shorter input or an invalid day or month
        ''' throws.
        ''' </summary>
        Friend Function ParseDate(ByVal e As String) As Date
            Dim n As String = e.Substring(0, 4)
            Dim o As String = e.Substring(4, 2)
            Dim p As String = e.Substring(6, 2)
            Return New DateTime(Convert.ToInt32(n), Convert.ToInt32(o), Convert.ToInt32(p))
        End Function
        ''' <summary>
        ''' e is the key and n is the IV. Every field is written. LoadState matches by tag rather
        ''' than position, so the order of pairs here is free.
        ''' </summary>
        Friend Function SaveState(ByVal e() As Byte, ByVal n() As Byte) As String
            _serializedBuffer = ""
            WriteKey(KeyLicenseProvider.LookupStrings.KeyFirstCount)
            WriteValue(MaxUsers)
            WriteKey(KeyLicenseProvider.LookupStrings.KeySecondCount)
            WriteValue(MaxDevices)
            WriteKey(KeyLicenseProvider.LookupStrings.KeyFormatVersion)
            WriteValue(FormatVersion)
            WriteKey(KeyLicenseProvider.LookupStrings.KeyEdition)
            WriteValue(Edition)
            WriteKey(KeyLicenseProvider.LookupStrings.KeyLicenseId)
            WriteValue(LicenseId)
            WriteKey(KeyLicenseProvider.LookupStrings.KeyIssuedOn)
            WriteValue(IssuedOn)
            WriteKey(KeyLicenseProvider.LookupStrings.KeyLastCheckedOn)
            WriteValue(LastCheckedOn)
            WriteKey(KeyLicenseProvider.LookupStrings.KeyExpiresOn)
            WriteValue(ExpiresOn)
            WriteKey(KeyLicenseProvider.LookupStrings.KeyIsTrial)
            WriteValue(IsTrial)
            WriteKey(KeyLicenseProvider.LookupStrings.KeyCustomerName)
            WriteValue(CustomerName)
            WriteKey(KeyLicenseProvider.LookupStrings.KeyCompanyName)
            WriteValue(CompanyName)
            WriteKey(KeyLicenseProvider.LookupStrings.KeySignature)
            WriteValue(Signature)
            ' Encoding.Unicode must match the decoding in LoadState.
            Dim o() As Byte = Encoding.Unicode.GetBytes(_serializedBuffer)
            Dim p As SymmetricAlgorithm = StringCrypto.CryptoFactory.CreateAlgorithm()
            p.Mode = CipherMode.CBC
            Dim q As ICryptoTransform = p.CreateEncryptor(e, n)
            Dim r As New MemoryStream
            Dim s As New CryptoStream(r, q, CryptoStreamMode.Write)
            s.Write(o, 0, o.Length)
            s.FlushFinalBlock()
            Dim t() As Byte = r.ToArray()
            r.Close()
            s.Close()
            _serializedBuffer = Convert.ToBase64String(t)
            Return _serializedBuffer
        End Function
        ''' <summary>
        ''' A separator is added only when the buffer is non-empty, so the text never starts with
        ''' "|".
        ''' </summary>
        Friend Sub WriteKey(ByVal e As String)
            If _serializedBuffer.Length > 0 Then
                _serializedBuffer = _serializedBuffer & "|"
            End If
            _serializedBuffer = _serializedBuffer & e
        End Sub
        ''' <summary>
        ''' Always prepends "|", so each call must directly follow its WriteKey to keep keys and
        ''' values alternating.
        ''' </summary>
        Friend Sub WriteValue(ByVal e As Object)
            _serializedBuffer = _serializedBuffer & "|"

            If TypeOf e Is Integer Then
                _serializedBuffer = _serializedBuffer & CType(e, Integer).ToString()
            ElseIf TypeOf e Is DateTime Then
                ' A four-digit year plus a two-digit month and day always gives eight characters,
                ' which is the fixed layout ParseDate slices.
                _serializedBuffer = _serializedBuffer & CType(e, DateTime).Year.ToString("0000") & CType(e, DateTime).Month.ToString("00") & CType(e, DateTime).Day.ToString("00")
            ElseIf TypeOf e Is ULong Then
                _serializedBuffer = _serializedBuffer & CType(e, ULong).ToString()
            ElseIf TypeOf e Is String Then
                _serializedBuffer = _serializedBuffer & CType(e, String).ToString()
            ElseIf TypeOf e Is Boolean Then
                If CType(e, Boolean) Then
                    ' These exact literals are what ParseBool recognizes.
                    _serializedBuffer = _serializedBuffer & "True"
                Else
                    _serializedBuffer = _serializedBuffer & "False"
                End If
            Else
                ' Any other runtime type, for example Long or Nothing, stops serialization with
                ' this exception.
                Throw New Exception("Invalid message item object")
            End If
        End Sub
    End Class
#End Region
End Class
