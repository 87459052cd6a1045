Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Text

Namespace Licensing
Partial Friend Class ActivationLicenseProvider

    ''' <summary>
    ''' Held while a stored licence is loaded, changed and saved.
    ''' </summary>
    Friend Shared ReadOnly StorageLock As New Object()

    ''' <summary>
    ''' Sets the key prefix the key builders read, once, or again when reinitialize is set.
    ''' </summary>
    Friend Shared Sub InitializeProvider(ByVal reinitialize As Boolean)
        If reinitialize OrElse KeyPrefix Is Nothing Then
            KeyPrefix = ""
        End If
    End Sub

    ''' <summary>
    ''' Each flag switches on the component whose segment ValidateKey reports under the same name
    ''' (NIC = CPU segment, HD = MAC, boards = baseboard, volume = disk, compound = registry,
    ''' dynamic = BIOS), so a code decodes to the flags it was built with.
    ''' </summary>
    Friend Shared Function ComputeHardwareId(ByVal useBoards As Boolean, ByVal useHD As Boolean, ByVal useVolume As Boolean, ByVal useNIC As Boolean, ByVal compound As Boolean, ByVal dynamic As Boolean) As String
        Return BuildFingerprint(useNIC, useHD, useBoards, useVolume, compound, dynamic, False)
    End Function

    ''' <summary>
    ''' The loader's flags are those of the key holder ValidateSegments reads, under other names.
    ''' </summary>
    Friend Shared Function ValidateKey(ByVal tolerance As Integer, ByVal loader As LicenseLoader, ByRef match1 As Boolean, ByRef match2 As Boolean, ByRef match3 As Boolean, ByRef match4 As Boolean, ByRef match5 As Boolean, ByRef match6 As Boolean) As Boolean
        InitializeProvider(False)
        Dim holder As New HardwareIdentity.ActivationLicenseProvider.EmbeddedKeyHolder
        holder.ShowNotice = loader.EnableValidation
        holder.IsTampered = loader.EnableLogging
        holder.UseSecureStore = loader.EnableTelemetry
        holder.AllowEdit = loader.AllowSharing
        holder.AllowExport = loader.EnableUpdates
        holder.IsDemo = loader.EnableHardwareCheck
        holder.DefaultKeyName = loader.ActiveKeyName
        holder.GraceDays = loader.MaxDevices
        Return HardwareIdentity.ActivationLicenseProvider.ValidateSegments(tolerance, holder, match1, match2, match3, match4, match5, match6)
    End Function

    ''' <summary>
    ''' True when the key equals this machine's fingerprint built from the same components.
    ''' </summary>
    Friend Shared Function VerifyFingerprint(ByVal key As String, ByVal useCpu As Boolean, ByVal useMac As Boolean, ByVal useBaseboard As Boolean, ByVal useDisk As Boolean, ByVal useRegistry As Boolean, ByVal useBios As Boolean) As Boolean
        Return key = BuildFingerprint(useCpu, useMac, useBaseboard, useDisk, useRegistry, useBios, False)
    End Function

    ''' <summary>
    ''' The first four bytes of the hash of product, serial and hash text.
    ''' </summary>
    Friend Shared Function CalculateCheckValue(ByVal Product As String, ByVal SN As String, ByVal Hash As String) As UInteger
        Return BitConverter.ToUInt32(Support.StringResources.ComputeHash(Encoding.Unicode.GetBytes(Product & SN & Hash)), 0)
    End Function

    ''' <summary>
    ''' Decrypts the Base64 serial with a key taken from the hash of the hash text.
    ''' </summary>
    Friend Shared Function DecodeSafeString(ByVal SN As String, ByVal Hash As String) As String
        Dim key As Byte() = Support.StringResources.ComputeHash(Encoding.Unicode.GetBytes(Hash))
        Array.Resize(key, 16)
        Dim algorithm As SymmetricAlgorithm = Support.StringResources.CreateCipher()
        algorithm.Mode = CipherMode.CBC
        Dim cipherBytes As Byte() = Convert.FromBase64String(SN)
        Dim plainBytes As Byte() = algorithm.CreateDecryptor(key, New Byte(15) {}).TransformFinalBlock(cipherBytes, 0, cipherBytes.Length)
        Return Encoding.Unicode.GetString(plainBytes)
    End Function

    ''' <summary>
    ''' A key only from the licence context, and only one signed with the maker's key; otherwise
    ''' refused.
    ''' </summary>
    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        Dim key As String = Nothing
        If context IsNot Nothing Then key = context.GetSavedLicenseKey(type, Nothing)
        If key IsNot Nothing AndAlso IsSignedKey(key, AddressOf LicenseLoader.ValidateLicense) Then Return New KeyLicense(key)
        If allowExceptions Then Throw New LicenseException(type)
        Return Nothing
    End Function

    Friend Shared Function IsSignedKey(ByVal key As String, ByVal validate As Func(Of Byte(), Boolean)) As Boolean
        Try
            Return validate(Convert.FromBase64String(key))
        Catch
            Return False
        End Try
    End Function

    Friend Class KeyLicense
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

    Partial Friend Class LicenseLoader
        Friend EnableValidation As Boolean
        Friend EnableHardwareCheck As Boolean
    End Class

    ''' <summary>
    ''' An RSA public key (private parts kept when given); verifies PKCS#1 SHA-1 signatures.
    ''' </summary>
    Friend Class LicenseKeySet
        Private ReadOnly _keySize As Integer
        Friend Modulus As BigUnsignedNumber
        Friend Exponent As BigUnsignedNumber
        Friend P As BigUnsignedNumber
        Friend Q As BigUnsignedNumber
        Friend DP As BigUnsignedNumber
        Friend DQ As BigUnsignedNumber
        Friend InverseQ As BigUnsignedNumber
        Friend D As BigUnsignedNumber

        Friend Sub New(ByVal keySize As Integer)
            _keySize = keySize
        End Sub

        Friend Sub FromXmlString(ByVal xml As String)
            Using rsa As New RSACryptoServiceProvider(_keySize)
                rsa.FromXmlString(xml)
                Dim parameters As RSAParameters = rsa.ExportParameters(False)
                Modulus = New BigUnsignedNumber(parameters.Modulus)
                Exponent = New BigUnsignedNumber(parameters.Exponent)
            End Using
        End Sub

        Friend Function VerifyMessage(ByVal data As Byte(), ByVal signature As Byte()) As Boolean
            Dim parameters As New RSAParameters()
            parameters.Modulus = Modulus.GetBytes()
            parameters.Exponent = Exponent.GetBytes()
            Using rsa As New RSACryptoServiceProvider(_keySize)
                rsa.ImportParameters(parameters)
                Return rsa.VerifyData(data, "SHA1", signature)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' An unsigned number as big-endian bytes.
    ''' </summary>
    Friend Class BigUnsignedNumber
        Private ReadOnly _bytes As Byte()

        Friend Sub New(ByVal bytes As Byte())
            _bytes = bytes
        End Sub

        Friend Function GetBytes() As Byte()
            Return _bytes
        End Function
    End Class

    ''' <summary>
    ''' A native 64-bit time stamp (FILETIME layout).
    ''' </summary>
    Friend Structure NativeTime
        Public LowDateTime As UInteger
        Public HighDateTime As UInteger
    End Structure

End Class
End Namespace
