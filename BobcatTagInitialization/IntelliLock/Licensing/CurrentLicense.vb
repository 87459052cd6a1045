' Returns the license held by EvaluationMonitor, and that license's status as worked out by its
' own GetLicenseStatus.
Namespace IntelliLock.Licensing
    Friend Module CurrentLicense

        Public Function GetCurrent() As License
            Return EvaluationMonitor.GetLicense()
        End Function

        Public Function GetCurrentStatus() As LicenseStatus
            Return EvaluationMonitor.GetLicense().GetLicenseStatus()
        End Function

    End Module

End Namespace
