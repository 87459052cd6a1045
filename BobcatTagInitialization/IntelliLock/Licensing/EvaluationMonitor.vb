Imports Licensing

Namespace IntelliLock.Licensing

    ''' <summary>
    ''' Value 0 is read by the program as an expired evaluation.
    ''' </summary>
    Friend Enum LicenseStatus
        EvaluationExpired = 0
        Licensed
        HardwareNotMatched
        LicenseFileNotFound
        ServerValidationFailed
        FloatingLicenseUserExceeded
        FloatingLicenseServerTimeout
        FloatingLicenseServerError
    End Enum

    Friend Enum LicenseLocation
        None = 0
    End Enum

    ''' <summary>
    ''' Holds the one licence of the process, looked up on first use through the provider's
    ''' loaders. Only licence data carrying the maker's signature counts as Licensed; anything
    ''' else reports LicenseFileNotFound.
    ''' </summary>
    Friend NotInheritable Class EvaluationMonitor

        Private Shared ReadOnly _instance As New EvaluationMonitor()
        Private Shared ReadOnly _lock As New Object()
        Private Shared _license As License

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Instance() As EvaluationMonitor
            Get
                Return _instance
            End Get
        End Property

        Public Shared Function GetLicense() As License
            SyncLock _lock
                If _license Is Nothing Then
                    ActivationLicenseProvider.InitializeProvider(False)
                    Dim found As New License()
                    found.SetLicenseData(found.LoadLicenseData())
                    found.SetIsLicenseLoaded(found.GetLicenseData().Length > 0)
                    found.SetIsSigned(ActivationLicenseProvider.IsSignedKey(found.GetLicenseData(), AddressOf ActivationLicenseProvider.LicenseLoader.ValidateLicense))
                    found.SetLicenseStatus(If(found.GetIsSigned(), LicenseStatus.Licensed, LicenseStatus.LicenseFileNotFound))
                    _license = found
                End If
                Return _license
            End SyncLock
        End Function

        Public Function GetLicenseStatus() As LicenseStatus
            Return GetLicense().GetLicenseStatus()
        End Function

    End Class

End Namespace
