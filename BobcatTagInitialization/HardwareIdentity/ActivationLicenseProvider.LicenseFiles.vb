' Loads and saves a UsageRecord license in several stores, and checks a stored hardware key
' against a freshly built fingerprint. The stores are HKCU registry values, a file beside the
' owning assembly, files in letter-named directories under the Personal folder and on qualifying
' drives, and a file under CommonApplicationData. Every loader decrypts with the shared EntropyKey
' and EntropySalt and merges into one ByRef license, keeping whichever record has the larger
' UlongValue, so callers can chain loaders in any order. Failures in a store are caught and leave
' the license unchanged. SaveLicense writes the same encrypted record back to each store, and
' ValidateSegments turns per-segment mismatches into a pass or fail.
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Win32
Imports System.Text

Namespace HardwareIdentity
Partial Friend Class ActivationLicenseProvider
    Inherits LicenseProvider
    ' Key and IV of the stored records (placeholders).
    Friend Shared EntropyKey As Byte() = New Byte(31) {}
    ''' <summary>
    ''' Both arrays go to every DecryptAndLoad and SerializeEncrypted call in this file, so the save
    ''' and load paths stay in step only while the key and salt contents are the same on both sides.
    ''' </summary>
    Friend Shared EntropySalt As Byte() = New Byte(15) {}
    ''' <summary>
    ''' Prefixes the registry subkey name and names the license files; LoadFromDrives and
    ''' SaveLicense fall back to it when given a null or empty productName.
    ''' </summary>
    Friend Shared DefaultProductName As String = System.Windows.Forms.Application.ProductName
    ''' <summary>
    ''' Simple name of the assembly that defines this class, used for the extra registry and file
    ''' copies handled when includeSecondary is True.
    ''' </summary>
    Friend Shared SecondaryProductName As String = GetType(ActivationLicenseProvider).Assembly.GetName().Name


    ''' <summary>
    ''' Compares six four-character segments of keyHolder.DefaultKeyName with a fingerprint from
    ''' BuildFingerprint. Each keyHolder flag decides whether its segment counts toward mismatches.
    ''' If GraceDays is exceeded, the count is redone up to two more times and then replaced by a
    ''' whole-key check. Returns False when the fingerprint is not 29 characters or when tolerance
    ''' minus the final count is negative.
    ''' </summary>
    Friend Shared Function ValidateSegments(tolerance As Integer, keyHolder As EmbeddedKeyHolder, ByRef segment2Match As Boolean, ByRef segment3Match As Boolean, ByRef segment4Match As Boolean, ByRef segment5Match As Boolean, ByRef segment1Match As Boolean, ByRef segment6Match As Boolean) As Boolean
        ' All out flags start False, so a fingerprint of the wrong length returns with every
        ' segment reported unmatched.
        segment2Match = False
        segment3Match = False
        segment4Match = False
        segment5Match = False
        segment1Match = False
        segment6Match = False

        Dim hardwareKey As String
        hardwareKey = Licensing.ActivationLicenseProvider.BuildFingerprint(keyHolder.IsTampered, keyHolder.UseSecureStore, keyHolder.AllowEdit, keyHolder.AllowExport, keyHolder.ShowNotice, keyHolder.IsDemo, True)
        ' 29 characters hold six four-character segments at offsets 0, 5, 10, 15, 20 and 25 with
        ' one character between each; DefaultKeyName is cut at the same offsets, so it needs at
        ' least 29 characters for Substring to succeed.
        If hardwareKey.Length = 29 Then
            Dim mismatches As Integer
            mismatches = 0
            ' The gates pair up as ShowNotice with segment 1, IsTampered with 2, UseSecureStore
            ' with 3, AllowEdit with 4, AllowExport with 5 and IsDemo with 6. A False gate keeps
            ' that segment out of the count, but its match flag is still set.
            If keyHolder.ShowNotice = True Then
                If keyHolder.DefaultKeyName.Substring(0, 4) <> hardwareKey.Substring(0, 4) Then mismatches += 1
            End If
            If keyHolder.DefaultKeyName.Substring(0, 4) = hardwareKey.Substring(0, 4) Then segment1Match = True
            If keyHolder.IsTampered = True Then
                If keyHolder.DefaultKeyName.Substring(5, 4) <> hardwareKey.Substring(5, 4) Then mismatches += 1
            End If
            If keyHolder.DefaultKeyName.Substring(5, 4) = hardwareKey.Substring(5, 4) Then segment2Match = True
            If keyHolder.UseSecureStore = True Then
                If keyHolder.DefaultKeyName.Substring(10, 4) <> hardwareKey.Substring(10, 4) Then
                    If IsMacHashKnown(keyHolder.DefaultKeyName.Substring(10, 4)) = False Then mismatches += 1
                End If
            End If
            If keyHolder.DefaultKeyName.Substring(10, 4) = hardwareKey.Substring(10, 4) Then
                segment3Match = True
            Else
                If IsMacHashKnown(keyHolder.DefaultKeyName.Substring(10, 4)) = True Then segment3Match = True
            End If
            If keyHolder.AllowEdit = True Then
                If keyHolder.DefaultKeyName.Substring(15, 4) <> hardwareKey.Substring(15, 4) Then mismatches += 1
            End If
            If keyHolder.DefaultKeyName.Substring(15, 4) = hardwareKey.Substring(15, 4) Then segment4Match = True
            If keyHolder.AllowExport = True Then
                If keyHolder.DefaultKeyName.Substring(20, 4) <> hardwareKey.Substring(20, 4) Then
                    If IsCpuHashKnown(keyHolder.DefaultKeyName.Substring(20, 4)) = False Then mismatches += 1
                End If
            End If
            If keyHolder.DefaultKeyName.Substring(20, 4) = hardwareKey.Substring(20, 4) Then
                segment5Match = True
            Else
                If IsCpuHashKnown(keyHolder.DefaultKeyName.Substring(20, 4)) = True Then segment5Match = True
            End If
            If keyHolder.IsDemo = True Then
                If keyHolder.DefaultKeyName.Substring(25, 4) <> hardwareKey.Substring(25, 4) Then mismatches += 1
            End If
            If keyHolder.DefaultKeyName.Substring(25, 4) = hardwareKey.Substring(25, 4) Then segment6Match = True
            ' GraceDays is the allowance before a retry. With GraceDays 1, one mismatch gives 0
            ' and skips the retry, while two give -1 and force a rebuilt fingerprint and recount.
            If (keyHolder.GraceDays - mismatches) < 0 Then
                hardwareKey = Licensing.ActivationLicenseProvider.BuildFingerprint(keyHolder.IsTampered, keyHolder.UseSecureStore, keyHolder.AllowEdit, keyHolder.AllowExport, keyHolder.ShowNotice, keyHolder.IsDemo, True)
                If hardwareKey.Length = 29 Then
                    ' The recount starts from zero and has no known-hash exemption for segments 3
                    ' and 5. The segment match flags keep their first-pass values, and if the
                    ' rebuilt fingerprint is not 29 long the previous count stands.
                    mismatches = 0
                    If keyHolder.ShowNotice = True Then
                        If keyHolder.DefaultKeyName.Substring(0, 4) <> hardwareKey.Substring(0, 4) Then mismatches += 1
                    End If
                    If keyHolder.IsTampered = True Then
                        If keyHolder.DefaultKeyName.Substring(5, 4) <> hardwareKey.Substring(5, 4) Then mismatches += 1
                    End If
                    If keyHolder.UseSecureStore = True Then
                        If keyHolder.DefaultKeyName.Substring(10, 4) <> hardwareKey.Substring(10, 4) Then mismatches += 1
                    End If
                    If keyHolder.AllowEdit = True Then
                        If keyHolder.DefaultKeyName.Substring(15, 4) <> hardwareKey.Substring(15, 4) Then mismatches += 1
                    End If
                    If keyHolder.AllowExport = True Then
                        If keyHolder.DefaultKeyName.Substring(20, 4) <> hardwareKey.Substring(20, 4) Then mismatches += 1
                    End If
                    If keyHolder.IsDemo = True Then
                        If keyHolder.DefaultKeyName.Substring(25, 4) <> hardwareKey.Substring(25, 4) Then mismatches += 1
                    End If
                End If
                ' The third attempt uses the same GraceDays rule and the same unexempted recount.
                If (keyHolder.GraceDays - mismatches) < 0 Then
                    hardwareKey = Licensing.ActivationLicenseProvider.BuildFingerprint(keyHolder.IsTampered, keyHolder.UseSecureStore, keyHolder.AllowEdit, keyHolder.AllowExport, keyHolder.ShowNotice, keyHolder.IsDemo, True)
                    If hardwareKey.Length = 29 Then
                        mismatches = 0
                        If keyHolder.ShowNotice = True Then
                            If keyHolder.DefaultKeyName.Substring(0, 4) <> hardwareKey.Substring(0, 4) Then mismatches += 1
                        End If
                        If keyHolder.IsTampered = True Then
                            If keyHolder.DefaultKeyName.Substring(5, 4) <> hardwareKey.Substring(5, 4) Then mismatches += 1
                        End If
                        If keyHolder.UseSecureStore = True Then
                            If keyHolder.DefaultKeyName.Substring(10, 4) <> hardwareKey.Substring(10, 4) Then mismatches += 1
                        End If
                        If keyHolder.AllowEdit = True Then
                            If keyHolder.DefaultKeyName.Substring(15, 4) <> hardwareKey.Substring(15, 4) Then mismatches += 1
                        End If
                        If keyHolder.AllowExport = True Then
                            If keyHolder.DefaultKeyName.Substring(20, 4) <> hardwareKey.Substring(20, 4) Then mismatches += 1
                        End If
                        If keyHolder.IsDemo = True Then
                            If keyHolder.DefaultKeyName.Substring(25, 4) <> hardwareKey.Substring(25, 4) Then mismatches += 1
                        End If
                    End If
                    If (keyHolder.GraceDays - mismatches) < 0 Then
                        ' As a last step the whole stored key is compared with RefreshLicenseCode.
                        ' An exact match clears the count unless the key equals lookup string
                        ' 18886; otherwise the count from the third attempt stays.
                        hardwareKey = Licensing.ActivationLicenseProvider.RefreshLicenseCode()
                        If keyHolder.DefaultKeyName = hardwareKey Then
                            If hardwareKey <> ResourceHolder.LookupTable.GetString(18886) Then
                                mismatches = 0
                            End If
                        End If
                    End If
                End If
            End If
            ' Tolerance is applied apart from GraceDays: with tolerance 1, a final count of 1
            ' gives 0 and returns True, while 2 gives -1 and returns False.
            If (tolerance - mismatches) < 0 Then
                Return False
            End If
        Else
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' The secondary copy is read first. ReadRegistryLicense replaces only on a strictly larger
    ''' UlongValue, so on a tie the secondary record stays.
    ''' </summary>
    Friend Shared Sub LoadFromRegistry(ByRef license As UsageRecord, basePath As String, includeSecondary As Boolean)
        If includeSecondary Then ReadRegistryLicense(license, basePath, SecondaryProductName)
        ReadRegistryLicense(license, basePath, DefaultProductName)
    End Sub

    ''' <summary>
    ''' Opens HKCU read-only at a path plus productName plus a lookup suffix. With no basePath it
    ''' tries ConfigString01 and then ConfigString03. Any exception, from a missing value to a
    ''' failed decrypt, is swallowed and leaves license as it was.
    ''' </summary>
    Friend Shared Sub ReadRegistryLicense(ByRef license As UsageRecord, basePath As String, productName As String)
        Try
            Dim primaryPath As String
            primaryPath = SerializationKeys.ConfigString01
            Dim alternatePath As String
            alternatePath = SerializationKeys.ConfigString03
            Dim subKeyName As String
            subKeyName = productName + ResourceHolder.LookupTable.GetString(18940)
            Dim rootKey As RegistryKey
            rootKey = Nothing
            rootKey = Registry.CurrentUser
            Dim licenseKey As RegistryKey
            licenseKey = Nothing
            ' The alternate path is tried only when the primary key is absent, not when its value
            ' fails to load.
            If basePath Is Nothing Then
                licenseKey = rootKey.OpenSubKey(primaryPath + subKeyName, False)
                If licenseKey Is Nothing Then
                    licenseKey = rootKey.OpenSubKey(alternatePath + subKeyName, False)
                End If
            Else
                licenseKey = rootKey.OpenSubKey(basePath + subKeyName, False)
            End If
            If licenseKey IsNot Nothing Then
                Dim loaded As UsageRecord
                loaded = New UsageRecord
                loaded.DecryptAndLoad(CStr(licenseKey.GetValue(ResourceHolder.LookupTable.GetString(18946))), EntropyKey, EntropySalt)
                ' Merge rule shared by every loader here: an empty license takes the loaded
                ' record; otherwise the loaded one wins only with a strictly greater UlongValue.
                If license Is Nothing Then license = loaded
                If loaded.UlongValue > license.UlongValue Then license = loaded
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads from the owning assembly's directory first, then scans the Personal folder and each
    ''' qualifying drive for a letter-named directory. Every record found is merged by UlongValue
    ''' into license.
    ''' </summary>
    Friend Shared Sub LoadFromDrives(ByRef license As UsageRecord, ownerType As System.Type, productName As String)
        Dim name As String
        name = DefaultProductName
        If productName IsNot Nothing AndAlso productName.Length > 0 Then
            name = productName
        End If

        Try
            ' The assembly path must be non-empty and must exist before its directory is handed to
            ' ReadStreamText with the chosen name.
            If ResourceHolder.LookupTable.GetAssemblyPath(ownerType.Assembly).ToString().Length > 0 AndAlso System.IO.File.Exists(ResourceHolder.LookupTable.GetAssemblyPath(ownerType.Assembly).ToString()) Then
                Dim loaded As UsageRecord
                loaded = New UsageRecord
                Dim streamText As String
                streamText = ReadStreamText(IO.Path.GetDirectoryName(ResourceHolder.LookupTable.GetAssemblyPath(ownerType.Assembly).ToString()), name)
                If streamText IsNot Nothing AndAlso streamText.Length > 0 Then
                    loaded.DecryptAndLoad(streamText, EntropyKey, EntropySalt)
                    If license Is Nothing Then license = loaded
                    If loaded.UlongValue > license.UlongValue Then license = loaded
                End If
            End If
        Catch
        End Try

        Try
            Dim startLetter As Integer
            ' The start letter comes from the first UTF-8 byte of name. For "Tag", 'T' is 84,
            ' which is above 26, so 84 And 15 gives 4, and adding 64 gives 68 ('D'). An empty name
            ' makes this index throw, and the outer Catch then skips the whole scan.
            startLetter = Encoding.UTF8.GetBytes(name)(0)
            startLetter = startLetter And 255
            If startLetter > 26 Then startLetter = startLetter And 15
            startLetter += 64 'CHR A=65

            ' The Personal folder is scanned before any drive, so a record there is seen even when
            ' no drive qualifies.
            ScanDirectoryForLicense(Environment.GetFolderPath(Environment.SpecialFolder.Personal), name, startLetter, license)

            Dim drives() As DriveInfo
            drives = DriveInfo.GetDrives

            For Each drive As DriveInfo In drives
                ' Each drive has its own Try, so a drive that throws on IsReady or DriveFormat
                ' does not end the loop.
                Try
                    If drive.IsReady AndAlso drive.DriveFormat = ResourceHolder.LookupTable.GetString(18952) AndAlso drive.DriveType.ToString.ToUpper = ResourceHolder.LookupTable.GetString(18964) Then
                        ScanDirectoryForLicense(drive.Name, name, startLetter, license)
                    End If
                Catch
                End Try
            Next

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Probes up to 26 letters for a directory named by a letter plus a lookup suffix, and reads
    ''' the license stream from the first one found. An exception from GetDirectories ends the scan
    ''' through the outer Catch.
    ''' </summary>
    Private Shared Sub ScanDirectoryForLicense(rootPath As String, productName As String, startLetter As Integer, ByRef license As UsageRecord)

        Try
            Dim letter As Byte = CByte(startLetter)

            For index As Integer = 0 To 25
                ' The letter is increased before its first use and wraps from 'Z' (90) to 'A'
                ' (65), so 26 passes visit each letter once. A startLetter of 68 probes 'E'
                ' through 'Z' and then 'A' through 'D'.
                letter += CByte(1)
                If letter > 90 Then letter = 65
                Dim directories() As String
                directories = IO.Directory.GetDirectories(rootPath, System.Text.Encoding.ASCII.GetString(New Byte() {letter}) + ResourceHolder.LookupTable.GetString(18978))
                If directories IsNot Nothing AndAlso directories.Length > 0 Then
                    Try
                        Dim loaded As UsageRecord
                        loaded = New UsageRecord
                        Dim streamText As String
                        streamText = ReadStreamText(directories(0), productName)
                        If streamText IsNot Nothing AndAlso streamText.Length > 0 Then
                            loaded.DecryptAndLoad(streamText, EntropyKey, EntropySalt)
                            If license Is Nothing Then license = loaded
                            If loaded.UlongValue > license.UlongValue Then license = loaded
                        End If
                        ' Only the first directory of the first matching letter is read, and the
                        ' loop ends even if that stream is empty.
                        Exit For 'only look for one valid directory
                    Catch
                        Exit For
                    End Try


                End If
            Next

        Catch
        End Try


    End Sub

    ''' <summary>
    ''' The default file is read before the secondary one, so on equal UlongValue the default record
    ''' stays.
    ''' </summary>
    Friend Shared Sub LoadFromCommonAppData(ByRef license As UsageRecord, basePath As String, includeSecondary As Boolean)
        ReadLicenseFile(license, basePath, DefaultProductName)
        If includeSecondary Then ReadLicenseFile(license, basePath, SecondaryProductName)
    End Sub

    ''' <summary>
    ''' The path is plain concatenation of CommonApplicationData, folder and productName, so folder
    ''' must carry its own separators. The bytes are decoded as UTF-16, matching how SaveLicense
    ''' writes them.
    ''' </summary>
    Friend Shared Sub ReadLicenseFile(ByRef license As UsageRecord, basePath As String, productName As String)
        Try
            Dim folder As String
            folder = SerializationKeys.ConfigString04
            If basePath IsNot Nothing Then folder = basePath
            If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + folder + productName) Then
                Dim loaded As UsageRecord
                loaded = New UsageRecord
                loaded.DecryptAndLoad(Encoding.Unicode.GetString(ReadAllBytes(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + folder + productName)), EntropyKey, EntropySalt)
                If license Is Nothing Then license = loaded
                If loaded.UlongValue > license.UlongValue Then license = loaded
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes the record to the registry (secondary name too when asked), beside the owning
    ''' assembly, into letter directories and into CommonApplicationData. Each store has its own Try
    ''' so one failure does not block the rest. Registry copies always go under ConfigString01 and
    ''' the file under ConfigString04, whatever paths the loaders were given.
    ''' </summary>
    Friend Shared Sub SaveLicense(ByRef license As UsageRecord, ownerType As System.Type, includeSecondary As Boolean, productName As String)
        Dim name As String
        name = DefaultProductName
        If productName IsNot Nothing AndAlso productName.Length > 0 Then
            name = productName
        End If

        If includeSecondary Then
            Try
                Dim basePath As String = SerializationKeys.ConfigString01
                Dim subKeyName As String = SecondaryProductName + ResourceHolder.LookupTable.GetString(18940)
                Dim rootKey As RegistryKey = Registry.CurrentUser
                ' The key is opened read-only to test that it exists, created if missing, then
                ' reopened writable for SetValue.
                Dim licenseKey As RegistryKey = rootKey.OpenSubKey(basePath + subKeyName, False)
                If licenseKey Is Nothing Then
                    rootKey = Registry.CurrentUser
                    licenseKey = rootKey.CreateSubKey(basePath + subKeyName)
                End If
                rootKey = Registry.CurrentUser
                licenseKey = rootKey.OpenSubKey(basePath + subKeyName, True)
                If licenseKey IsNot Nothing Then
                    Dim encrypted As String = license.SerializeEncrypted(EntropyKey, EntropySalt)
                    licenseKey.SetValue(ResourceHolder.LookupTable.GetString(18946), encrypted)
                    licenseKey.Close()
                End If
            Catch

            End Try
        End If

        Try
            Dim basePath As String = SerializationKeys.ConfigString01
            Dim subKeyName As String = name + ResourceHolder.LookupTable.GetString(18940)
            Dim rootKey As RegistryKey = Registry.CurrentUser
            Dim licenseKey As RegistryKey = rootKey.OpenSubKey(basePath + subKeyName, False)
            If licenseKey Is Nothing Then
                rootKey = Registry.CurrentUser
                licenseKey = rootKey.CreateSubKey(basePath + subKeyName)
            End If
            rootKey = Registry.CurrentUser
            licenseKey = rootKey.OpenSubKey(basePath + subKeyName, True)
            If licenseKey IsNot Nothing Then
                Dim encrypted As String = license.SerializeEncrypted(EntropyKey, EntropySalt)
                licenseKey.SetValue(ResourceHolder.LookupTable.GetString(18946), encrypted)
                licenseKey.Close()
            End If
        Catch

        End Try

        Try
            If ResourceHolder.LookupTable.GetAssemblyPath(ownerType.Assembly).ToString().Length > 0 AndAlso File.Exists(ResourceHolder.LookupTable.GetAssemblyPath(ownerType.Assembly).ToString()) Then
                WriteStreamBytes(license.SerializeEncrypted(EntropyKey, EntropySalt), IO.Path.GetDirectoryName(ResourceHolder.LookupTable.GetAssemblyPath(ownerType.Assembly).ToString()), name)
            End If
        Catch
        End Try

        Try
            Dim startLetter As Integer
            ' This must match LoadFromDrives's derivation exactly; otherwise the scan would probe
            ' a different letter order and miss the copies saved here.
            startLetter = Encoding.UTF8.GetBytes(name)(0)
            startLetter = startLetter And 255
            If startLetter > 26 Then startLetter = startLetter And 15
            startLetter += 64 'CHR A=65

            Dim encrypted As String
            ' The record is serialized once and reused for the Personal folder and every
            ' qualifying drive.
            encrypted = license.SerializeEncrypted(EntropyKey, EntropySalt)
            SaveToDrive(Environment.GetFolderPath(Environment.SpecialFolder.Personal), name, encrypted, startLetter)

            Dim drives() As DriveInfo
            drives = DriveInfo.GetDrives
            For Each drive As DriveInfo In drives
                Try
                    If drive.IsReady AndAlso drive.DriveFormat = ResourceHolder.LookupTable.GetString(18952) AndAlso drive.DriveType.ToString.ToUpper = ResourceHolder.LookupTable.GetString(18964) Then
                        SaveToDrive(drive.Name, name, encrypted, startLetter)
                    End If
                Catch
                End Try
            Next

        Catch
        End Try

        Try
            ' FileMode.Create replaces any existing file, and the UTF-16 bytes match what
            ' ReadLicenseFile decodes.
            Dim stream As New FileStream(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + SerializationKeys.ConfigString04 + name, FileMode.Create, FileAccess.ReadWrite)
            Dim data() As Byte
            data = Encoding.Unicode.GetBytes(license.SerializeEncrypted(EntropyKey, EntropySalt))
            stream.Write(data, 0, data.Length)
            stream.Close()
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Follows ScanDirectoryForLicense's letter order but writes only into a directory that already
    ''' exists and never creates one. A failed write moves on to the next letter, and the first
    ''' successful write ends the loop.
    ''' </summary>
    Private Shared Sub SaveToDrive(rootPath As String, productName As String, encrypted As String, startLetter As Integer)

        Try
            Dim letter As Byte = CByte(startLetter)

            For index As Integer = 0 To 25
                letter += CByte(1)
                If letter > 90 Then letter = 65
                Dim directories() As String
                directories = IO.Directory.GetDirectories(rootPath, Encoding.ASCII.GetString(New Byte() {letter}) + ResourceHolder.LookupTable.GetString(18978))
                If directories IsNot Nothing AndAlso directories.Length > 0 Then
                    Try
                        WriteStreamBytes(encrypted, directories(0), productName)
                        Exit For
                    Catch
                    End Try
                End If
            Next

        Catch
        End Try

    End Sub

End Class
End Namespace
