Imports System.ComponentModel
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports Microsoft.Win32

Partial Friend Class KeyLicenseProvider
	Inherits LicenseProvider

	Friend Shared LicenseCode As String

	''' <summary>
	''' Sets each flag to whether the stored key's segment (offsets 0, 5, 10, 15, 20 and 25) is
	''' the one this machine gives for that component, so a rebuilt key takes the components the
	''' stored key was made from. A machine key that is not 29 characters leaves the flags as they
	''' are.
	''' </summary>
	Friend Shared Sub U1r3ad6u2p(ByVal storedKey As String, ByRef useSegment2 As Boolean, ByRef useSegment3 As Boolean, ByRef useSegment4 As Boolean, ByRef useSegment5 As Boolean, ByRef useSegment1 As Boolean, ByRef useSegment6 As Boolean)
		Dim machineKey As String = BuildLicenseKey(True, True, True, True, True, True, False)
		If machineKey.Length <> 29 Then Return

		useSegment1 = storedKey.Substring(0, 4) = machineKey.Substring(0, 4)
		useSegment2 = storedKey.Substring(5, 4) = machineKey.Substring(5, 4)
		useSegment3 = storedKey.Substring(10, 4) = machineKey.Substring(10, 4)
		useSegment4 = storedKey.Substring(15, 4) = machineKey.Substring(15, 4)
		useSegment5 = storedKey.Substring(20, 4) = machineKey.Substring(20, 4)
		useSegment6 = storedKey.Substring(25, 4) = machineKey.Substring(25, 4)
	End Sub

	' Registry id: the machine GUID Windows keeps.
	Private Shared Function ldi3BOYDuF() As String
		Try
			Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
				If key IsNot Nothing Then Return CStr(key.GetValue("MachineGuid", ""))
			End Using
		Catch
		End Try
		Return ""
	End Function

	' CPU id.
	Private Shared Function RNQ3uDskNv() As String
		Return ReadWmiValue("Win32_Processor", "ProcessorId")
	End Function

	' MAC address of the IPv4 Ethernet adapter with the lowest interface index.
	Private Shared Function zbO38FqfbV() As String
		Dim mac As String = ""
		Dim lowestIndex As Integer = Integer.MaxValue
		Try
			For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
				If nic.NetworkInterfaceType = NetworkInterfaceType.Ethernet AndAlso nic.Supports(NetworkInterfaceComponent.IPv4) Then
					Dim ipProps As IPv4InterfaceProperties = nic.GetIPProperties().GetIPv4Properties()
					If ipProps IsNot Nothing AndAlso ipProps.Index < lowestIndex Then
						lowestIndex = ipProps.Index
						mac = nic.GetPhysicalAddress().ToString()
					End If
				End If
			Next
		Catch
		End Try
		Return mac
	End Function

	' Baseboard id: maker, product and serial run together.
	Private Shared Function eu535RKd7o() As String
		Return ReadWmiValue("Win32_BaseBoard", "Manufacturer") & ReadWmiValue("Win32_BaseBoard", "Product") & ReadWmiValue("Win32_BaseBoard", "SerialNumber")
	End Function

	' Disk id.
	Private Shared Function mNF30YM4UG() As String
		Return ReadWmiValue("Win32_DiskDrive", "SerialNumber")
	End Function

	' BIOS id.
	Private Shared Function Pxy3qNOYjA() As String
		Return ReadWmiValue("Win32_BIOS", "SerialNumber")
	End Function

	''' <summary>
	''' The first non-empty value of the property over the class's instances; "" when there is
	''' none or WMI is not there (any machine but Windows).
	''' </summary>
	Private Shared Function ReadWmiValue(ByVal wmiClass As String, ByVal wmiProperty As String) As String
		Try
			For Each mo As ManagementObject In New ManagementClass(wmiClass).GetInstances()
				If mo(wmiProperty) IsNot Nothing AndAlso mo(wmiProperty).ToString().Trim().Length > 0 Then
					Return mo(wmiProperty).ToString().Trim()
				End If
			Next
		Catch
		End Try
		Return ""
	End Function

	''' <summary>
	''' Refreshes LicenseCode from the baseboard id (the CPU id when that is empty), laid out as
	''' ComputeFormattedKey lays out its key.
	''' </summary>
	Friend Shared Function all32hex2Q() As String
		LicenseCode = eu535RKd7o()
		If LicenseCode.Length = 0 Then LicenseCode = RNQ3uDskNv()

		If KeyPrefix.Length > 0 Then
			LicenseCode = KeyPrefix & LicenseCode
		End If

		Dim bytes As Byte() = System.Text.Encoding.Unicode.GetBytes(EncryptToBase64(LicenseCode))
		LicenseCode = ""
		For i As Integer = 0 To 15
			LicenseCode &= bytes(i).ToString(StringCrypto.CryptoFactory.zwKBqQIGg(1122))
		Next

		LicenseCode = StringCrypto.CryptoFactory.zwKBqQIGg(3014) & LicenseCode & StringCrypto.CryptoFactory.zwKBqQIGg(3020)
		For Each position As Integer In New Integer() {9, 14, 19, 24}
			LicenseCode = LicenseCode.Insert(position, StringCrypto.CryptoFactory.zwKBqQIGg(188))
		Next

		Return LicenseCode
	End Function

	''' <summary>
	''' The public key of an RSA key written as XML (RSAKeyValue).
	''' </summary>
	Friend Shared Function CreatePublicKey(ByVal xml As String, ByVal keySize As Integer) As LicenseKeyParts
		Dim keys As New LicenseKeyParts(keySize)
		Using rsa As New RSACryptoServiceProvider(keySize)
			rsa.FromXmlString(xml)
			Dim parameters As RSAParameters = rsa.ExportParameters(False)
			keys.Modulus = New KeyNumber(parameters.Modulus)
			keys.Exponent = New KeyNumber(parameters.Exponent)
		End Using
		Return keys
	End Function

	''' <summary>
	''' Checks an RSA (PKCS#1 v1.5, SHA-1) signature of data with the public part of keys.
	''' Nothing for keys throws.
	''' </summary>
	Friend Shared Function VerifyData(ByVal keys As LicenseKeyParts, ByVal data As Byte(), ByVal signature As Byte()) As Boolean
		Dim parameters As New RSAParameters()
		parameters.Modulus = keys.Modulus.Value
		parameters.Exponent = keys.Exponent.Value
		Using rsa As New RSACryptoServiceProvider(keys.KeySize)
			rsa.ImportParameters(parameters)
			Return rsa.VerifyData(data, "SHA1", signature)
		End Using
	End Function

	''' <summary>
	''' A key comes only from the licence context (licences compiled into the calling assembly),
	''' and counts only when LicenseSettings.ValidateLicense accepts it as a Base64 signed blob.
	''' Without one the licence is refused.
	''' </summary>
	Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
		Dim key As String = Nothing
		If context IsNot Nothing Then key = context.GetSavedLicenseKey(type, Nothing)

		Dim valid As Boolean = False
		Try
			valid = key IsNot Nothing AndAlso LicenseSettings.ValidateLicense(Convert.FromBase64String(key))
		Catch
		End Try

		If valid Then Return New KeyLicense(key)
		If allowExceptions Then Throw New LicenseException(type)
		Return Nothing
	End Function

	Private Class KeyLicense
		Inherits License

		Private ReadOnly _key As String

		Friend Sub New(ByVal key As String)
			_key = key
		End Sub

		Public Overrides ReadOnly Property LicenseKey As String
			Get
				Return _key
			End Get
		End Property

		Public Overrides Sub Dispose()
		End Sub
	End Class

End Class
