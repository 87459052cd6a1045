' Collects hardware identifiers from WMI, the network interface list and the native adapter table,
' and caches each one in a shared field paired with a loaded flag, so later calls return the
' cached string without querying again. GetMacAddress and GetDiskId also fill the shared
' _macHashes and _cpuHashes tables with short codes derived through CryptoHelper.iXxCZtdNf.
' IsMacHashKnown and IsCpuHashKnown read those tables, so they only see entries after the matching
' getter has run. GetProcessorId tries GetAdapterMacAddress first and queries WMI only when that
' is empty. Helpers read and write whole files through streams or native handles.
Imports System.IO
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Text

Namespace HardwareIdentity
Partial Friend Class ActivationLicenseProvider
	Inherits System.ComponentModel.LicenseProvider

	''' <summary>
	''' Access flags passed to CreateFile by WriteStreamBytes and ReadStreamText.
	''' </summary>
	Private Const GenericWrite As UInteger = &H40000000UI
	Private Const GenericRead As UInteger = &H80000000UI
	''' <summary>
	''' Each cache is paired with a Loaded flag. The flag, not an empty cache, records that the
	''' lookup ran, so an empty or failed result is not retried.
	''' </summary>
	Private Shared _biosSerialCache As String
	Private Shared _biosSerialLoaded As Boolean
	Private Shared _baseBoardCache As String
	Private Shared _baseBoardLoaded As Boolean
	Private Shared _cpuIdCache As String
	Private Shared _cpuIdLoaded As Boolean
	Private Shared _macAddressCache As String
	Private Shared _macAddressLoaded As Boolean
	''' <summary>
	''' Filled by GetMacAddress with one code per qualifying interface. Hashtable.Add throws on a
	''' repeated key, which drops that method into its Catch.
	''' </summary>
	Private Shared _macHashes As New Hashtable
	Private Shared _systemIdCache As String
	Private Shared _systemIdLoaded As Boolean
	Private Shared _diskSerialCache As String
	Private Shared _diskSerialLoaded As Boolean
	Private Shared _smartSerialCache As String
	Private Shared _smartSerialLoaded As Boolean
	''' <summary>
	''' Filled by GetDiskId from disk serials, one code per matched drive.
	''' </summary>
	Private Shared _cpuHashes As New Hashtable
	Private Shared _diskIdCache As String
	Private Shared _diskIdLoaded As Boolean
	Private Shared _driveNameCache As String
	Private Shared _driveNameLoaded As Boolean

	''' <summary>
	''' Loops because Read may return fewer bytes than requested. The Long length goes through CInt,
	''' so a file longer than Integer.MaxValue bytes raises an overflow.
	''' </summary>
	Friend Shared Function ReadAllBytes(ByVal path As String) As Byte()
		Dim buffer As Byte() = Nothing
		Using fileStream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
			Dim offset As Integer = 0
			Dim length As Long = fileStream.Length
			Dim toRead As Integer = CInt(length)
			' New Byte(toRead - 1) holds exactly toRead bytes. An empty file gives a zero-length
			' array and skips the loop.
			buffer = New Byte(toRead - 1) {}
			While toRead > 0
				Dim read As Integer = fileStream.Read(buffer, offset, toRead)
				offset += read
				toRead -= read
			End While
		End Using
		Return buffer
	End Function

	''' <summary>
	''' FileMode.Create truncates an existing file. FileShare.Read still lets other readers open it
	''' during the write.
	''' </summary>
	Public Shared Sub WriteAllBytes(ByVal path As String, ByVal binStream As Byte())
		Using fileStream As New FileStream(path, FileMode.Create, FileAccess.Write, FileShare.Read)
			fileStream.Write(binStream, 0, binStream.Length)
		End Using
	End Sub

	''' <summary>
	''' Builds the path as folder, a looked-up separator and fileName, then reads the whole file
	''' through a native handle. The bytes are decoded as ASCII, so any byte above 127 becomes '?'.
	''' </summary>
	Private Shared Function ReadStreamText(ByVal folder As String, ByVal fileName As String) As String
		Dim hFile As UInteger = CreateFile(folder & StringLookup.CryptoHelper.j3UeLM7KS(5290) & fileName, GenericRead, 1, IntPtr.Zero, 3, 0, IntPtr.Zero)

		' A failed CreateFile handle has all bits set, which is UInteger.MaxValue. On failure the
		' exception message carries only the folder.
		If hFile <> UInteger.MaxValue Then
			Dim size As UInteger = GetFileSize(hFile, IntPtr.Zero)
			' The buffer is sized from GetFileSize, so exactly one ReadFile call covers the file.
			Dim byteBuf() As Byte = New Byte(CInt(size) - 1) {}
			Dim read As UInteger = 0

			ReadFile(hFile, byteBuf, size, read, IntPtr.Zero)
			CloseHandle(hFile)

			Return Encoding.ASCII.GetString(byteBuf, 0, byteBuf.Length)
		Else
			Throw New System.Exception(folder)
		End If
	End Function

	''' <summary>
	''' ASCII-encodes text and writes it through a native handle. Returns the count written, or
	''' &amp;H21 when wt6XlIOaba reports failure.
	''' </summary>
	Private Shared Function WriteStreamBytes(ByVal text As String, ByVal folder As String, ByVal fileName As String) As UInteger
		Dim written As UInteger = 0
		Dim byteBuf() As Byte = Encoding.ASCII.GetBytes(text)
		Dim hFile As UInteger = CreateFile(folder & StringLookup.CryptoHelper.j3UeLM7KS(5290) & fileName, GenericWrite, 2, IntPtr.Zero, 2, 0, IntPtr.Zero)
		Dim res As Boolean = wt6XlIOaba(hFile, byteBuf, CUInt(byteBuf.Length), written, IntPtr.Zero)

		' The handle is closed before the result is checked, so it is released on both paths.
		CloseHandle(hFile)

		If Not res Then
			Return &H21
		End If

		Return written
	End Function

	''' <summary>
	''' Takes the first instance of a looked-up WMI class whose looked-up property is non-empty. An
	''' instance whose property is null throws inside the inner Try and is skipped.
	''' </summary>
	Friend Shared Function GetBiosSerial() As String
		If Not _biosSerialLoaded Then
			Try
				Dim serial As String = String.Empty
				Dim mc As New ManagementClass(StringLookup.CryptoHelper.j3UeLM7KS(7550))
				Dim moc As ManagementObjectCollection = mc.GetInstances()

				For Each mo As ManagementObject In moc
					If serial = String.Empty Then
						' only return info from first one
						Try
							serial = mo.Properties(StringLookup.CryptoHelper.j3UeLM7KS(7584)).Value.ToString()
							If serial.Length = 0 Then
								serial = String.Empty
							Else
								Exit For
							End If
						Catch
						End Try
					End If
				Next

				' A failure in the query leaves the cache as Nothing, and the flag below is still
				' set.
				_biosSerialCache = serial
			Catch
			End Try

			_biosSerialLoaded = True
		End If

		' In VB a string comparison treats Nothing as equal to String.Empty, so a cache left as
		' Nothing is turned into "".
		If _biosSerialCache = String.Empty Then
			_biosSerialCache = ""
		End If
		Return _biosSerialCache
	End Function

	Friend Shared Function GetBaseBoardId() As String
		If Not _baseBoardLoaded Then
			' The flag is set before the query, so a throwing query is never repeated.
			_baseBoardLoaded = True
			Try
				Dim moc As ManagementObjectCollection = QueryWmiClass(StringLookup.CryptoHelper.j3UeLM7KS(7610))

				' Joins three properties, each taken from the first instance that has it. A
				' missing property adds "" instead of failing the whole value, e.g. "A" & "" & "C"
				' gives "AC".
				_baseBoardCache = ReadFirstProperty(moc, StringLookup.CryptoHelper.j3UeLM7KS(7644)) & ReadFirstProperty(moc, StringLookup.CryptoHelper.j3UeLM7KS(7662)) & ReadFirstProperty(moc, StringLookup.CryptoHelper.j3UeLM7KS(7690))
			Catch
			End Try

			If _baseBoardCache = String.Empty Then
				_baseBoardCache = ""
			End If
		End If
		Return _baseBoardCache
	End Function

	Friend Shared Function GetProcessorId() As String
		If Not _cpuIdLoaded Then
			Try
				' The adapter bytes take priority. WMI is queried only when GetAdapterMacAddress
				' returns empty.
				Dim id As String = GetAdapterMacAddress()
				If id.Length = 0 Then
					id = String.Empty
					Dim mc As New ManagementClass(StringLookup.CryptoHelper.j3UeLM7KS(7718))
					Dim moc As ManagementObjectCollection = mc.GetInstances()

					For Each mo As ManagementObject In moc
						' Stops at the first instance that set id.
						If Not (id = String.Empty) Then
							Exit For
						End If
						Try
							' An instance qualifies only when one looked-up property converts to
							' True and another is non-empty. That value is upper-cased and
							' stripped of the looked-up separator.
							If mo(StringLookup.CryptoHelper.j3UeLM7KS(7788)) IsNot Nothing AndAlso CBool(mo(StringLookup.CryptoHelper.j3UeLM7KS(7788))) AndAlso mo(StringLookup.CryptoHelper.j3UeLM7KS(7810)) IsNot Nothing AndAlso mo(StringLookup.CryptoHelper.j3UeLM7KS(7810)).ToString().Length > 0 Then
								id = mo(StringLookup.CryptoHelper.j3UeLM7KS(7810)).ToString().ToUpper()
								id = id.Replace(StringLookup.CryptoHelper.j3UeLM7KS(5290), "")
							End If
						Catch
						End Try
					Next
				End If

				_cpuIdCache = id
			Catch
			End Try

			_cpuIdLoaded = True
		End If

		If _cpuIdCache = String.Empty Then
			_cpuIdCache = ""
		End If
		Return _cpuIdCache
	End Function

	''' <summary>
	''' Exact-key lookup. It is only meaningful after GetMacAddress has filled _macHashes.
	''' </summary>
	Friend Shared Function IsMacHashKnown(ByVal myMac As String) As Boolean
		If _macHashes.Contains(myMac) Then

			Return True
		End If

		Return False
	End Function

	Friend Shared Function GetMacAddress() As String

		If Not _macAddressLoaded Then
			Try
				Dim allMacs As New List(Of String)()

				' The first pass collects addresses from WMI rows whose one property contains a
				' looked-up substring, with the separator removed. This lets them match
				' PhysicalAddress.ToString, which has no separators.
				Dim mos As New ManagementObjectSearcher(StringLookup.CryptoHelper.j3UeLM7KS(7834))

				For Each mo As ManagementObject In mos.Get()
					If mo(StringLookup.CryptoHelper.j3UeLM7KS(8062)).ToString().Contains(StringLookup.CryptoHelper.j3UeLM7KS(8088)) Then
						Dim cm As String = mo(StringLookup.CryptoHelper.j3UeLM7KS(8100)).ToString().Replace(StringLookup.CryptoHelper.j3UeLM7KS(5290), "")
						allMacs.Add(cm)
					End If
				Next

				Dim mainMacAddr As String = ""
				Dim mainMacAddrIndex As Integer = Integer.MaxValue
				Dim mac As String = ""

				For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()

					' Only Ethernet-type interfaces that support IPv4 are considered.
					If nic.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse nic.NetworkInterfaceType = NetworkInterfaceType.FastEthernetFx OrElse nic.NetworkInterfaceType = NetworkInterfaceType.FastEthernetT Then
						If nic.Supports(NetworkInterfaceComponent.IPv4) Then

							Dim temp As String = nic.GetPhysicalAddress().ToString()

							If temp IsNot Nothing AndAlso temp.Length > 0 Then
								mac = ""
								If temp.Length > 0 Then
									' Joins character pairs with the looked-up separator, so a
									' 12-character address becomes six pairs with five separators.
									For ii As Integer = 0 To (temp.Length \ 2) - 1

										If ii > 0 Then
											mac &= StringLookup.CryptoHelper.j3UeLM7KS(5666)
										End If
										mac &= temp.Substring(ii * 2, 2)
									Next ii
									' The separated form is passed to CryptoHelper.iXxCZtdNf. Only
									' bytes 3 and 11 of the result are formatted and joined into
									' the key, so the result must be at least 12 bytes long.
									Dim bb As Byte() = StringLookup.CryptoHelper.iXxCZtdNf(Encoding.Unicode.GetBytes(mac))
									Dim c0 As String = bb(3).ToString(StringLookup.CryptoHelper.j3UeLM7KS(7332))
									c0 &= bb(11).ToString(StringLookup.CryptoHelper.j3UeLM7KS(7332))
									_macHashes.Add(c0, c0)

								End If
							End If

							' Among interfaces also seen by WMI, the one with the smallest IPv4
							' index wins. The index starts at Integer.MaxValue, so the first match
							' always takes it.
							If allMacs.Contains(temp) Then

								Dim ipProps As IPv4InterfaceProperties = nic.GetIPProperties().GetIPv4Properties()
								If ipProps IsNot Nothing AndAlso ipProps.Index < mainMacAddrIndex Then
									mainMacAddrIndex = ipProps.Index
									mainMacAddr = temp
								End If
							End If
						End If

					End If

				Next

				' mac is reset before the chosen address is formatted the same way as above.
				mac = ""

				If mainMacAddr.Length > 0 Then
					For ii As Integer = 0 To (mainMacAddr.Length \ 2) - 1

						If ii > 0 Then
							mac &= StringLookup.CryptoHelper.j3UeLM7KS(5666)
						End If

						mac &= mainMacAddr.Substring(ii * 2, 2)

					Next ii
					_macAddressCache = mac

				Else
					_macAddressCache = ""

				End If

			Catch
				' Any exception, including a repeated key in _macHashes, leaves an empty cache.
				_macAddressCache = ""
			End Try

			_macAddressLoaded = True
			If _macAddressCache = String.Empty Then
				_macAddressCache = ""

			End If

		End If
		Return _macAddressCache

	End Function

	''' <summary>
	''' Returns the property from the first instance where the read and ToString succeed. A null
	''' value throws and moves on to the next instance, and any failure to enumerate gives "".
	''' </summary>
	Friend Shared Function QueryWmiProperty(ByVal wmiClass As String, _
	 ByVal wmiProp As String) As String

		Dim ret As String = ""

		Try
			Dim mc As New ManagementClass(wmiClass)

			Dim moc As ManagementObjectCollection = mc.GetInstances()

			For Each mo As ManagementObject In moc
				If ret = "" Then
					' only return info from first one
					Try
						ret = mo(wmiProp).ToString()
						Exit For
					Catch
						ret = ""
					End Try
				End If
			Next

		Catch
			ret = ""
		End Try

		Return ret

	End Function

	' used when there's more than one data field you're trying to access
	Friend Shared Function ReadFirstProperty(ByVal moc As ManagementObjectCollection, _
	 ByVal propName As String) As String

		' Uses the same first-success rule as QueryWmiProperty but over an already fetched
		' collection, so one query serves several properties.
		Dim ret As String = ""

		Try

			For Each mo As ManagementObject In moc
				If ret = "" Then
					' only return info from first one
					Try
						ret = mo(propName).ToString()
						Exit For
					Catch
						ret = ""
					End Try
				End If
			Next

		Catch
			ret = ""
		End Try

		Return ret

	End Function

	Friend Shared Function QueryWmiClass(ByVal wmiClass As String) As ManagementObjectCollection

		' There is no error handling here. GetBaseBoardId and GetSystemId call it inside a Try.
		Dim mc As New ManagementClass(wmiClass)

		Dim moc As ManagementObjectCollection = mc.GetInstances()

		Return moc

	End Function

	Friend Shared Function GetSystemId() As String

		If Not _systemIdLoaded Then
			Try
				' The flag is set first, so a throwing query is not repeated and the cache is
				' reset to "".
				_systemIdLoaded = True

				Dim moc As ManagementObjectCollection = QueryWmiClass(StringLookup.CryptoHelper.j3UeLM7KS(8124))
				' Joins four properties from the same collection. Each missing one adds "".
				_systemIdCache = ReadFirstProperty(moc, StringLookup.CryptoHelper.j3UeLM7KS(7662)) & ReadFirstProperty(moc, StringLookup.CryptoHelper.j3UeLM7KS(8148)) & ReadFirstProperty(moc, StringLookup.CryptoHelper.j3UeLM7KS(8186)) & ReadFirstProperty(moc, StringLookup.CryptoHelper.j3UeLM7KS(8212))

			Catch
				_systemIdCache = ""

			End Try

		End If
		Return _systemIdCache

	End Function

	Friend Shared Function GetDiskSerial() As String

		If Not _diskSerialLoaded Then
			Try
				_diskSerialLoaded = True

				' QueryWmiProperty already turns failures into "". The outer Try only guards the
				' argument lookups.
				_diskSerialCache = QueryWmiProperty(StringLookup.CryptoHelper.j3UeLM7KS(8230), StringLookup.CryptoHelper.j3UeLM7KS(7690))

			Catch
				_diskSerialCache = ""
			End Try

		End If

		Return _diskSerialCache

	End Function

	''' <summary>
	''' Keeps the identifiers of drives whose type property is present and differs from two
	''' looked-up values. For each in turn, it returns the trimmed serial of the first media row
	''' whose tag equals that identifier.
	''' </summary>
	Private Shared Function GetSmartSerial() As String
		If _smartSerialLoaded Then
			Return _smartSerialCache
		End If
		' The flag and empty cache are set up front, so a throwing query still yields "" on every
		' later call.
		_smartSerialLoaded = True
		_smartSerialCache = ""

		Try
			Dim deviceIds As New ArrayList()
			Dim searcher As New ManagementObjectSearcher(StringLookup.CryptoHelper.j3UeLM7KS(8276))

			For Each drive As ManagementObject In searcher.Get()
				If drive(StringLookup.CryptoHelper.j3UeLM7KS(8338)) IsNot Nothing AndAlso drive(StringLookup.CryptoHelper.j3UeLM7KS(8358)) IsNot Nothing AndAlso drive(StringLookup.CryptoHelper.j3UeLM7KS(8358)).ToString() <> StringLookup.CryptoHelper.j3UeLM7KS(8388) AndAlso drive(StringLookup.CryptoHelper.j3UeLM7KS(8358)).ToString() <> StringLookup.CryptoHelper.j3UeLM7KS(8398) Then
					deviceIds.Add(drive(StringLookup.CryptoHelper.j3UeLM7KS(8338)).ToString())
				End If
			Next

			searcher = New ManagementObjectSearcher(StringLookup.CryptoHelper.j3UeLM7KS(8410))
			Dim media As ManagementObjectCollection = searcher.Get()

			For Each deviceId As String In deviceIds
				For Each medium As ManagementObject In media
					If medium(StringLookup.CryptoHelper.j3UeLM7KS(8480)) IsNot Nothing Then
						Dim tag As String = medium(StringLookup.CryptoHelper.j3UeLM7KS(8480)).ToString()
						If tag = deviceId AndAlso medium(StringLookup.CryptoHelper.j3UeLM7KS(7690)) IsNot Nothing Then
							Dim serial As Object = medium(StringLookup.CryptoHelper.j3UeLM7KS(7690))
							' A serial that is empty or starts with character code 31 ends the
							' search for this device only. The outer loop moves on to the next
							' one.
							If serial Is Nothing OrElse serial.ToString() = String.Empty OrElse serial.ToString()(0) = Convert.ToChar(31) Then
								Exit For
							End If
							_smartSerialCache = serial.ToString().Trim()
							Return _smartSerialCache
						End If
					End If
				Next
			Next
		Catch
			_smartSerialCache = ""
		End Try

		' Reached when no device produced a serial. The cache keeps its empty value.
		Return ""
	End Function

	Friend Shared Function IsCpuHashKnown(ByVal hash As String) As Boolean
		' Exact-key lookup. It is only meaningful after GetDiskId has filled _cpuHashes.
		If _cpuHashes.Contains(hash) Then

			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' Applies the same drive filter as GetSmartSerial, but the serial comes from the drive rows
	''' and is stored per identifier. Media rows only confirm which identifiers to use, and in which
	''' order.
	''' </summary>
	Friend Shared Function GetDiskId() As String
		If _diskIdLoaded Then
			Return _diskIdCache
		End If
		_diskIdLoaded = True
		_diskIdCache = ""
		Dim found As Boolean = False

		Try
			Dim deviceIds As New ArrayList()
			Dim serials As New Dictionary(Of String, String)()
			Dim searcher As New ManagementObjectSearcher(StringLookup.CryptoHelper.j3UeLM7KS(8276))

			For Each drive As ManagementObject In searcher.Get()
				If drive(StringLookup.CryptoHelper.j3UeLM7KS(8338)) IsNot Nothing AndAlso drive(StringLookup.CryptoHelper.j3UeLM7KS(8358)) IsNot Nothing AndAlso drive(StringLookup.CryptoHelper.j3UeLM7KS(8358)).ToString() <> StringLookup.CryptoHelper.j3UeLM7KS(8388) AndAlso drive(StringLookup.CryptoHelper.j3UeLM7KS(8358)).ToString() <> StringLookup.CryptoHelper.j3UeLM7KS(8398) Then
					deviceIds.Add(drive(StringLookup.CryptoHelper.j3UeLM7KS(8338)).ToString())
					' Blank serials are not stored, so those drives are skipped in the matching
					' loop.
					If drive(StringLookup.CryptoHelper.j3UeLM7KS(7690)) IsNot Nothing AndAlso drive(StringLookup.CryptoHelper.j3UeLM7KS(7690)).ToString().Trim().Length > 0 Then
						serials(drive(StringLookup.CryptoHelper.j3UeLM7KS(8338)).ToString()) = drive(StringLookup.CryptoHelper.j3UeLM7KS(7690)).ToString().Trim()
					End If
				End If
			Next

			searcher = New ManagementObjectSearcher(StringLookup.CryptoHelper.j3UeLM7KS(8410))
			Dim media As ManagementObjectCollection = searcher.Get()

			For Each deviceId As String In deviceIds
				For Each medium As ManagementObject In media
					If medium(StringLookup.CryptoHelper.j3UeLM7KS(8480)) IsNot Nothing Then
						Dim tag As String = medium(StringLookup.CryptoHelper.j3UeLM7KS(8480)).ToString()
						' Every matched drive adds a code to _cpuHashes, but only the first sets
						' the returned serial. A drive matched twice throws on the second Add,
						' which ends both loops while keeping any serial already found.
						If tag = deviceId AndAlso serials.ContainsKey(tag) Then
							Dim bb As Byte() = StringLookup.CryptoHelper.iXxCZtdNf(Encoding.Unicode.GetBytes(serials(tag)))
							Dim c0 As String = bb(3).ToString(StringLookup.CryptoHelper.j3UeLM7KS(7332))
							c0 &= bb(11).ToString(StringLookup.CryptoHelper.j3UeLM7KS(7332))
							_cpuHashes.Add(c0, c0)
							If Not found Then
								found = True
								_diskIdCache = serials(tag)
							End If
						End If
					End If
				Next
			Next
		Catch
		End Try

		' found decides the result, so a run that matched nothing returns "".
		If found Then
			Return _diskIdCache
		End If
		Return ""
	End Function

	''' <summary>
	''' The name comes from the first instance whose looked-up name property is non-empty and lacks
	''' a looked-up substring, and whose type property is neither excluded value. It is then cut to
	''' the text after its last backslash, e.g. "A\B\C" becomes "C".
	''' </summary>
	Private Shared Function GetDriveName() As String
		If Not _driveNameLoaded Then
			_driveNameLoaded = True
			Try
				Dim name As String = String.Empty
				Dim mc As New ManagementClass(StringLookup.CryptoHelper.j3UeLM7KS(8490))
				Dim moc As ManagementObjectCollection = mc.GetInstances()

				For Each mo As ManagementObject In moc
					Try
						If name = String.Empty AndAlso mo.Properties(StringLookup.CryptoHelper.j3UeLM7KS(8524)) IsNot Nothing AndAlso mo.Properties(StringLookup.CryptoHelper.j3UeLM7KS(8524)).Value IsNot Nothing Then
							name = mo.Properties(StringLookup.CryptoHelper.j3UeLM7KS(8524)).Value.ToString()
							If name.Length > 0 AndAlso name.IndexOf(StringLookup.CryptoHelper.j3UeLM7KS(8550)) >= 0 Then
								name = ""
							End If
							If mo.Properties(StringLookup.CryptoHelper.j3UeLM7KS(8358)) IsNot Nothing AndAlso mo.Properties(StringLookup.CryptoHelper.j3UeLM7KS(8358)).Value IsNot Nothing Then
								If mo.Properties(StringLookup.CryptoHelper.j3UeLM7KS(8358)).Value.ToString() = StringLookup.CryptoHelper.j3UeLM7KS(8388) Then
									name = ""
								End If
								If mo.Properties(StringLookup.CryptoHelper.j3UeLM7KS(8358)).Value.ToString() = StringLookup.CryptoHelper.j3UeLM7KS(8398) Then
									name = ""
								End If
							End If
							If name.Length = 0 Then
								name = String.Empty
							Else
								Exit For
							End If
						End If
					Catch
					End Try
				Next

				If name = String.Empty Then
					name = ""
				End If
				_driveNameCache = name

				If _driveNameCache.Length > 0 Then
					' A name with no backslash splits into one part and stays whole.
					Dim parts As String() = _driveNameCache.Split("\"c)
					_driveNameCache = parts(parts.Length - 1)
				End If
			Catch
				_driveNameCache = ""
			End Try
		End If
		Return _driveNameCache
	End Function

	''' <summary>
	''' Sizes the buffer for one NativeRecord. A status of 111 triggers one reallocation to the
	''' length GetAdaptersInfo wrote back to OutBufLen, followed by a retry. Only the first record
	''' is read.
	''' </summary>
	Friend Shared Function GetAdapterMacAddress() As String
		Dim mac As String = String.Empty
		Try
			Dim OutBufLen As Long = Marshal.SizeOf(GetType(Licensing.ActivationLicenseProvider.NativeRecord))
			Dim pArray As IntPtr = Marshal.AllocHGlobal(New IntPtr(OutBufLen))
			Dim stat As Integer = GetAdaptersInfo(pArray, OutBufLen)
			' OutBufLen is passed by reference so the first call can report the size it needs.
			If stat = 111 Then
				pArray = Marshal.ReAllocHGlobal(pArray, New IntPtr(OutBufLen))
				stat = GetAdaptersInfo(pArray, OutBufLen)
			End If
			If stat = 0 Then
				Dim pAI As IntPtr = pArray

				Dim AI As Licensing.ActivationLicenseProvider.NativeRecord = CType(Marshal.PtrToStructure(pAI, GetType(Licensing.ActivationLicenseProvider.NativeRecord)), Licensing.ActivationLicenseProvider.NativeRecord)
				Dim i As Integer = 0
				' Each of the first AI._flags bytes is formatted with j3UeLM7KS(7332) and
				' appended with no separator.
				While i < CLng(AI._flags)
					mac = mac & AI._digest(i).ToString(StringLookup.CryptoHelper.j3UeLM7KS(7332))
					i += 1
				End While
				' The buffer is freed after the record has been copied into AI, whose fields are
				' then no longer tied to unmanaged memory.
				Marshal.FreeHGlobal(pArray)
			Else
				Marshal.FreeHGlobal(pArray)
			End If
		Catch
		End Try
		' An empty result, from a failed call or an exception, is returned as "".
		If mac = String.Empty Then
			mac = ""
		End If
		Return mac
	End Function

	Private _version As UInteger = 1UI

	Public Sub New()
	End Sub

	''' <summary>
	''' These return fixed constants and have no other effect.
	''' </summary>
	Friend Shared Function ReturnTrueA() As Boolean
		Return True
	End Function

	Friend Shared Function ReturnFalseA() As Boolean
		Return False
	End Function

	Friend Shared Function ReturnTrueB() As Boolean
		Return True
	End Function

	Friend Shared Function ReturnFalseB() As Boolean
		Return False
	End Function

	Friend Shared Function ReturnTrueC() As Boolean
		Return True
	End Function

	Friend Shared Function ReturnFalseC() As Boolean
		Return False
	End Function

End Class
End Namespace
