' Holds one license's state in fields that are reached through Get/Set method pairs or properties,
' most of which only store and return a value. GetLicenseStatus has real logic: while
' CheckingOnline is set, certain server failure statuses in _serverStatus take the place of the
' stored status. LoadLicenseData and SaveLicenseData read and write the license text through
' ActivationLicenseProvider storage. Both take StorageLock and call GenerateActivationKey(True).
' Both then load from the registry, the drives and common app data, in that order, before they
' touch TextValue1. Both swallow every exception, so callers see only an empty string or nothing
' at all.
Imports Licensing
Imports Support

Namespace IntelliLock.Licensing
    Friend Class License

#Region "Members"
        ''' <summary>
        ''' The expiration date defaults to the moment the instance is built, not to an empty date.
        ''' A license whose date is never set therefore reads as expiring at its creation time.
        ''' </summary>
        Private _objExpirationDate As DateTime = DateTime.Now
        Private _bActivated As Boolean
        Private _bOfflineAllowed As Boolean
        Private _iExpirationDays As Integer
        Private _iWarningDays As Integer
        Private _iExecutions As Integer
        Private _iRequiredVersion As Integer
        Private _iRuntimeValue As Integer
        Private _bTimeLimited As Boolean
        Private _bExecutionLimited As Boolean
        Private _iRuntime As Integer
        Private _bGlobalTimeLimited As Boolean
        Private _iGlobalTime As Integer
        Private _iInstanceCountLimit As Integer
        Private _iInstances As Integer
        Private _bInstanceLimited As Boolean
        Private _bHardwareBound As Boolean
        Private _bServerChecked As Boolean
        Private _sHardwareID As String = ActivationLicenseProvider.LicenseFieldNames.LicenseDefaultKey
        ''' <summary>
        ''' Each instance gets its own list. GetCustomValues can return Nothing only if
        ''' SetCustomValues was given Nothing.
        ''' </summary>
        Private _customValues As SortedList = New SortedList
        ''' <summary>
        ''' This field is returned by GetLicenseStatus unless the online override applies.
        ''' </summary>
        Private _licenseStatus As LicenseStatus
        Private _lastValidatedStatus As LicenseStatus
        ''' <summary>
        ''' This field is reached only through Get/SetServerStatus and plays no part in
        ''' GetLicenseStatus. The Friend _serverStatus field below is the one that can override the
        ''' returned status.
        ''' </summary>
        Private _lsServerStatus As LicenseStatus
        Private _licenseLocation As LicenseLocation
        Private _bFloatingLicenseRequested As Boolean
        ''' <summary>
        ''' The server name and the license data start from the same string resource entry.
        ''' </summary>
        Private _sLicenseServer As String = StringResources.GetString(8546)
        Private _bFloatingLicense As Boolean
        ''' <summary>
        ''' This in-memory value is separate from the stored text. LoadLicenseData returns the
        ''' stored text without writing it here, and SaveLicenseData does not read this field.
        ''' </summary>
        Private _sLicenseData As String = StringResources.GetString(8546)
        Private _bLicenseLoaded As Boolean
        Private _bUpgradable As Boolean
        Private _bEvaluation As Boolean
        Private _bSigned As Boolean
        Private _bTampered As Boolean
        Private _bRenewable As Boolean
        Private _bRevoked As Boolean

        ''' <summary>
        ''' When this is False, _serverStatus is ignored and GetLicenseStatus always returns
        ''' _licenseStatus.
        ''' </summary>
        Friend CheckingOnline As Boolean
        ''' <summary>
        ''' Within this class, only GetLicenseStatus reads this field.
        ''' </summary>
        Friend _serverStatus As LicenseStatus
#End Region

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' This method and SetFloatingLicense go through the FloatingLicense property, so they
        ''' share _bFloatingLicense with it.
        ''' </summary>
        Public Function GetFloatingLicense() As Boolean
            Return FloatingLicense
        End Function

        Public Sub SetFloatingLicense(ByVal value As Boolean)
            FloatingLicense = value
        End Sub

        Public Function GetLicenseData() As String
            Return _sLicenseData
        End Function

        Public Sub SetLicenseData(ByVal value As String)
            _sLicenseData = value
        End Sub

        ''' <summary>
        ''' The server status wins only when CheckingOnline is True and _serverStatus is one of the
        ''' four failure values listed. For example, if CheckingOnline is True and _serverStatus is
        ''' FloatingLicenseServerTimeout, that value is returned. If _serverStatus holds any other
        ''' value, or CheckingOnline is False, _licenseStatus is returned.
        ''' </summary>
        Public Function GetLicenseStatus() As LicenseStatus
            If CheckingOnline Then
                If _serverStatus = LicenseStatus.ServerValidationFailed OrElse _
                        _serverStatus = LicenseStatus.FloatingLicenseUserExceeded OrElse _
                        _serverStatus = LicenseStatus.FloatingLicenseServerTimeout OrElse _
                        _serverStatus = LicenseStatus.FloatingLicenseServerError Then

                    Return _serverStatus
                End If
            End If

            Return _licenseStatus
        End Function

        ''' <summary>
        ''' This writes only _licenseStatus. While the online override applies, a new value here
        ''' does not show in GetLicenseStatus.
        ''' </summary>
        Public Sub SetLicenseStatus(ByVal value As LicenseStatus)
            _licenseStatus = value
        End Sub

        Public Function GetLastValidatedStatus() As LicenseStatus
            Return _lastValidatedStatus
        End Function

        Public Sub SetLastValidatedStatus(ByVal value As LicenseStatus)
            _lastValidatedStatus = value
        End Sub

        Public Function GetServerStatus() As LicenseStatus
            Return _lsServerStatus
        End Function

        Public Sub SetServerStatus(ByVal value As LicenseStatus)
            _lsServerStatus = value
        End Sub

        Public Function GetLicenseLocation() As LicenseLocation
            Return _licenseLocation
        End Function

        Public Sub SetLicenseLocation(ByVal value As LicenseLocation)
            _licenseLocation = value
        End Sub

        Public Function GetFloatingLicenseRequested() As Boolean
            Return _bFloatingLicenseRequested
        End Function

        Public Sub SetFloatingLicenseRequested(ByVal value As Boolean)
            _bFloatingLicenseRequested = value
        End Sub

#Region "Properties"

        Public Property FloatingLicense() As Boolean
            Get
                Return _bFloatingLicense
            End Get
            Set(ByVal value As Boolean)
                _bFloatingLicense = value
            End Set
        End Property

        Public Property LicenseServer() As String
            Get
                Return _sLicenseServer
            End Get
            Set(ByVal value As String)
                _sLicenseServer = value
            End Set
        End Property

        Public Property ExpirationDate() As DateTime
            Get
                Return _objExpirationDate
            End Get
            Set(ByVal value As DateTime)
                _objExpirationDate = value
            End Set
        End Property

#End Region

        Public Function GetActivated() As Boolean
            Return _bActivated
        End Function

        Public Sub SetActivated(ByVal value As Boolean)
            _bActivated = value
        End Sub

        Public Function GetOfflineAllowed() As Boolean
            Return _bOfflineAllowed
        End Function

        Public Sub SetOfflineAllowed(ByVal value As Boolean)
            _bOfflineAllowed = value
        End Sub

        Public Property ExpirationDays() As Integer
            Get
                Return _iExpirationDays
            End Get
            Set(ByVal value As Integer)
                _iExpirationDays = value
            End Set
        End Property

        Public Function GetWarningDays() As Integer
            Return _iWarningDays
        End Function

        Public Sub SetWarningDays(ByVal value As Integer)
            _iWarningDays = value
        End Sub

        Public Property Executions() As Integer
            Get
                Return _iExecutions
            End Get
            Set(ByVal value As Integer)
                _iExecutions = value
            End Set
        End Property

        Public Function GetRuntimeValue() As Integer
            Return _iRuntimeValue
        End Function

        Public Sub SetRuntimeValue(ByVal value As Integer)
            _iRuntimeValue = value
        End Sub

        Public Function GetIsTimeLimited() As Boolean
            Return _bTimeLimited
        End Function

        Public Sub SetIsTimeLimited(ByVal value As Boolean)
            _bTimeLimited = value
        End Sub

        Public Function GetIsExecutionLimited() As Boolean
            Return _bExecutionLimited
        End Function

        Public Sub SetIsExecutionLimited(ByVal value As Boolean)
            _bExecutionLimited = value
        End Sub

        Public Property Runtime() As Integer
            Get
                Return _iRuntime
            End Get
            Set(ByVal value As Integer)
                _iRuntime = value
            End Set
        End Property

        Public Function GetIsGlobalTimeLimited() As Boolean
            Return _bGlobalTimeLimited
        End Function

        Public Sub SetIsGlobalTimeLimited(ByVal value As Boolean)
            _bGlobalTimeLimited = value
        End Sub

        Public Property GlobalTime() As Integer
            Get
                Return _iGlobalTime
            End Get
            Set(ByVal value As Integer)
                _iGlobalTime = value
            End Set
        End Property

        ''' <summary>
        ''' The limit, the Instances count and the IsInstanceLimited flag are stored separately, and
        ''' this class never compares them.
        ''' </summary>
        Public Function GetInstanceCountLimit() As Integer
            Return _iInstanceCountLimit
        End Function

        Public Sub SetInstanceCountLimit(ByVal value As Integer)
            _iInstanceCountLimit = value
        End Sub

        Public Property Instances() As Integer
            Get
                Return _iInstances
            End Get
            Set(ByVal value As Integer)
                _iInstances = value
            End Set
        End Property

        Public Function GetIsInstanceLimited() As Boolean
            Return _bInstanceLimited
        End Function

        Public Sub SetIsInstanceLimited(ByVal value As Boolean)
            _bInstanceLimited = value
        End Sub

        Public Function GetIsHardwareBound() As Boolean
            Return _bHardwareBound
        End Function

        Public Sub SetIsHardwareBound(ByVal value As Boolean)
            _bHardwareBound = value
        End Sub

        ''' <summary>
        ''' The result is the stored TextValue1 after the character replacement. It is "" on any
        ''' exception, which callers cannot tell apart from stored empty text.
        ''' </summary>
        Public Function LoadLicenseData() As String
            Dim record As HardwareIdentity.ActivationLicenseProvider.UsageRecord
            Try
                ' Load and save share this lock, so a load never runs between another thread's
                ' load and SaveLicense calls.
                SyncLock ActivationLicenseProvider.StorageLock
                    ' Both storage methods make this call inside the lock before any load. The
                    ' same order is kept here and in SaveLicenseData.
                    ActivationLicenseProvider.GenerateActivationKey(True)
                    ' The record is cleared so that only what the loaders supply is used.
                    record = Nothing
                    ' The record is passed ByRef to each loader in turn, so a later loader sees
                    ' whatever an earlier one left in it.
                    HardwareIdentity.ActivationLicenseProvider.LoadFromRegistry(record, Nothing, True)
                    HardwareIdentity.ActivationLicenseProvider.LoadFromDrives(record, Me.GetType(), Nothing)
                    HardwareIdentity.ActivationLicenseProvider.LoadFromCommonAppData(record, Nothing, True)
                    ' If no source supplied a record, an empty one is used, so the TextValue1 read
                    ' below works on a default instance.
                    If record Is Nothing Then
                        record = New HardwareIdentity.ActivationLicenseProvider.UsageRecord()
                    End If
                    ' This replacement is the reverse of the one in SaveLicenseData. Both pairs
                    ' must stay inverse or saved text will not read back unchanged. If TextValue1 is
                    ' Nothing the call throws, and the method returns "".
                    Return record.TextValue1.Replace(StringResources.GetString(17224), StringResources.GetString(12230))
                End SyncLock
            Catch
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Nothing is written unless flag 100 is set. Exceptions are swallowed, so a failed save is
        ''' silent. A value of Nothing throws at the Replace, which is caught, and nothing is saved.
        ''' </summary>
        Public Sub SaveLicenseData(ByVal value As String)
            Dim record As HardwareIdentity.ActivationLicenseProvider.UsageRecord
            If StringResources.CheckFlag(100) Then
                Try
                    SyncLock ActivationLicenseProvider.StorageLock
                        ActivationLicenseProvider.GenerateActivationKey(True)
                        record = Nothing
                        ' The existing record is loaded first, so saving changes only TextValue1 and
                        ' keeps every other stored field.
                        HardwareIdentity.ActivationLicenseProvider.LoadFromRegistry(record, Nothing, True)
                        HardwareIdentity.ActivationLicenseProvider.LoadFromDrives(record, Me.GetType(), Nothing)
                        HardwareIdentity.ActivationLicenseProvider.LoadFromCommonAppData(record, Nothing, True)
                        If record Is Nothing Then
                            record = New HardwareIdentity.ActivationLicenseProvider.UsageRecord()
                        End If
                        record.TextValue1 = value.Replace(StringResources.GetString(12230), StringResources.GetString(17224))
                        ' The type passed here is the same one given to LoadFromDrives in both
                        ' methods.
                        HardwareIdentity.ActivationLicenseProvider.SaveLicense(record, Me.GetType(), True, Nothing)
                    End SyncLock
                Catch
                End Try
            End If
        End Sub

        Public Function GetIsServerChecked() As Boolean
            Return _bServerChecked
        End Function

        Public Sub SetIsServerChecked(ByVal value As Boolean)
            _bServerChecked = value
        End Sub

        Public Property HardwareID() As String
            Get
                Return _sHardwareID
            End Get
            Set(ByVal value As String)
                _sHardwareID = value
            End Set
        End Property

        ''' <summary>
        ''' The list itself is returned, not a copy, so a caller who edits it changes this license's
        ''' custom values.
        ''' </summary>
        Public Function GetCustomValues() As SortedList
            Return _customValues
        End Function

        Public Sub SetCustomValues(ByVal value As SortedList)
            _customValues = value
        End Sub

        Public Function GetIsLicenseLoaded() As Boolean
            Return _bLicenseLoaded
        End Function

        Public Sub SetIsLicenseLoaded(ByVal value As Boolean)
            _bLicenseLoaded = value
        End Sub

        Public Function GetIsUpgradable() As Boolean
            Return _bUpgradable
        End Function

        Public Sub SetIsUpgradable(ByVal value As Boolean)
            _bUpgradable = value
        End Sub

        Public Function GetIsEvaluation() As Boolean
            Return _bEvaluation
        End Function

        Public Sub SetIsEvaluation(ByVal value As Boolean)
            _bEvaluation = value
        End Sub

        Public Function GetIsSigned() As Boolean
            Return _bSigned
        End Function

        Public Sub SetIsSigned(ByVal value As Boolean)
            _bSigned = value
        End Sub

        Public Function GetIsTampered() As Boolean
            Return _bTampered
        End Function

        Public Sub SetIsTampered(ByVal value As Boolean)
            _bTampered = value
        End Sub

        Public Function GetIsRenewable() As Boolean
            Return _bRenewable
        End Function

        Public Sub SetIsRenewable(ByVal value As Boolean)
            _bRenewable = value
        End Sub

        Public Function GetIsRevoked() As Boolean
            Return _bRevoked
        End Function

        Public Sub SetIsRevoked(ByVal value As Boolean)
            _bRevoked = value
        End Sub

        Public Function GetRequiredVersion() As Integer
            Return _iRequiredVersion
        End Function

        Public Sub SetRequiredVersion(ByVal value As Integer)
            _iRequiredVersion = value
        End Sub

    End Class

End Namespace
