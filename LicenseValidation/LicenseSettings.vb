' Holds license-related settings and checks signed data. Most members are fields with defaults,
' many of them true or fixed texts, read by other parts of the provider. VerifySignature splits a
' byte blob into a length-prefixed signature block and a trailing payload, then passes both to
' VerifyData with a public key built from a crypto-factory string. CachedKeys is Shared, so one
' value is seen by all settings instances.
Imports System.IO
Imports System.Collections

Partial Friend Class KeyLicenseProvider

#Region " Obfuscated "
    Partial Friend Class LicenseSettings

        Friend LicenseKey As String = ""
        ''' <summary>
        ''' An untyped ArrayList, so each item's type is fixed only by whoever adds it.
        ''' </summary>
        Friend PendingEntries As New ArrayList
        Friend AllowOffline As Boolean = True
        Friend AllowTrial As Boolean = True
        Friend IsActivated As Boolean
        Friend CheckOnStart As Boolean
        Friend UseProxy As Boolean
        Friend ProductName As String = ""
        Friend ProductCode As String = ""
        Friend ShowWarnings As Boolean
        Friend LogEvents As Boolean
        Friend ValidateChecksum As Boolean = True
        Friend AutoRenew As Boolean
        Friend ReportUsage As Boolean
        Friend AllowExport As Boolean = True
        Friend EnableTelemetry As Boolean
        Friend RequireNetwork As Boolean
        Friend ClockCheck As Boolean
        Friend LegacySetting As String = ""
        Friend ShowNagScreen As Boolean = True
        Friend AllowReinstall As Boolean
        Friend UseLocalCache As Boolean
        ''' <summary>
        ''' Despite its name, this field holds an edition label, not an address.
        ''' </summary>
        Friend ServerUrl As String = "Professional Edition"
        Friend UseSsl As Boolean
        Friend GracePeriodDays As Integer = 28
        ''' <summary>
        ''' Picks up the LookupStrings value when each instance is created. Reassigning the shared
        ''' field later does not change instances that already exist.
        ''' </summary>
        Friend DefaultProductLabel As String = KeyLicenseProvider.LookupStrings.DefaultProductKey
        Friend WarningDays As Integer = 5
        Friend RetryCount As Integer
        Friend UseFallbackServer As Boolean
        Friend CacheResponses As Boolean
        Friend TrialDays As Integer = 31
        Friend IsOnline As Boolean
        ''' <summary>
        ''' Unlike the date-only values in LicenseInfo, this keeps the current time of day, so it is
        ''' exactly 24 hours after construction.
        ''' </summary>
        Friend NextCheckOn As Date = Date.Now.AddDays(1)
        Friend IsLocked As Boolean
        Friend ConnectTimeout As Integer = 20
        Friend EnableLogging As Boolean
        Friend ReadTimeout As Integer = 10
        Friend AllowDebug As Boolean
        Friend CacheMinutes As Integer = 60
        Friend IsRegistered As Boolean
        Friend MaxRetries As Integer = 1

        Friend AllowTrialExtension As Boolean
        Friend AllowStartup As Boolean = True
        Friend AllowSync As Boolean = True
        Friend AllowUpdates As Boolean = True
        Friend AllowImport As Boolean = True
        Friend AllowBackup As Boolean = True
        Friend AllowHeartbeat As Boolean = True
        Friend AllowOfflineRenew As Boolean = True
        Friend AllowLegacyKeys As Boolean = True
        Friend AllowPrereleases As Boolean = True
        Friend AllowPortable As Boolean = True
        Friend AllowMultiSession As Boolean = True
        Friend AllowAnonymousCheck As Boolean = True
        Friend IsExpired As Boolean
        Friend AllowSilentMode As Boolean = True
        Friend AllowRestore As Boolean = True
        Friend AllowRepair As Boolean = True
        ''' <summary>
        ''' These text fields hold descriptions of feature access areas, whatever their names
        ''' suggest.
        ''' </summary>
        Friend StatusMessage As String = "Access for accessing the RFID application, toolbars, menu items."
        Friend HelpUrl As String = "Epc for accessing Epc Code Manager."
        Friend ErrorMessage As String = "EpcUsdod for accessing DoD Epc Code Manager."
        Friend ExpiredMessage As String = "EpcAreas for adding and deleting custom Epc Code access codes."
        Friend TrialMessage As String = "EpcList for configuring the Epc Code lists."
        Friend UpgradeUrl As String = "EpcUsdodList for configuring DoD Epc Code lists."
        Friend PurchaseUrl As String = "EpcReadCode for specifying the read codes."
        Friend RenewUrl As String = "Tags for accessing the Tag Manager."
        Friend LogoPath As String = "BackupRestore for accessing the backup and restore functions."
        Friend SupportPhone As String = "TagsOptions for changing Tag Manager options."
        Friend LicenseFilePath As String = "TagsLockKill for locking and killing tags with access passwords, other than DoD."
        Friend IsEnabled As Boolean = True
        Friend RenewalWindowDays As Integer = 90
        Friend LastError As String = ""
        Friend FooterText As String = "NO SECURITY"
        Friend ResponseCache As New Hashtable
        Friend Shared CachedKeys As LicenseKeyParts

        ''' <summary>
        ''' The layout is a little-endian Int32 length L, then L leading bytes, then the rest as
        ''' payload. For a 20-byte blob with L = 6, p gets 6 bytes and q gets 20 − 4 − 6 = 10. Any
        ''' exception, such as a blob shorter than four bytes or a negative L, gives False.
        ''' </summary>
        Friend Function VerifySignature(ByVal e() As Byte) As Boolean
            Try
                Dim n As New MemoryStream(e)
                Dim o As New BinaryReader(n)
                Dim p() As Byte
                Dim q() As Byte
                n.Position = 0
                p = o.ReadBytes(o.ReadInt32())
                ' Uses the length actually read. If L exceeds the remaining bytes, ReadBytes
                ' returns fewer, and q becomes empty rather than overlapping p.
                q = o.ReadBytes(CInt(n.Length - 4 - p.Length))
                o.Close()
                If VerifyData(CreatePublicKey(StringCrypto.CryptoFactory.GetString(1596), 2048), q, p) Then
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Reads a one-byte length at offset e, copies that many following bytes, and advances e
        ''' past both. With e = 0 and n(0) = 3, it copies n(1) to n(3) and leaves e = 4. A zero
        ''' length gives an empty array and moves e by one. Too few bytes after the prefix makes
        ''' Array.Copy throw.
        ''' </summary>
        Private Shared Function ReadLengthPrefixed(ByRef e As Integer, ByVal n() As Byte) As Byte()
            Dim o() As Byte
            ReDim o(CInt(n(e)) - 1)
            Array.Copy(n, e + 1, o, 0, o.Length)
            e += o.Length + 1
            Return o
        End Function

    End Class
#End Region

End Class
