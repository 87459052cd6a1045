' Turns the licensing library's evaluation status into a user message and fetches a hardware
' identifier, keeping both in shared fields for the About box to read.
Imports Bobcat_Tag_Initialization
Imports IntelliLock.Licensing
Imports System.Security.Cryptography

Namespace Bobcat_Tag_Initialization
Public Class clsIntelliLockLicense

    Shared mValidationCode As String = String.Empty
    Public Shared ReadOnly Property ValidationCode
        Get
            Return mValidationCode
        End Get
    End Property

    Public Shared mMessage As String = String.Empty

    ''' <summary>
    ''' Returns True only for Licensed. Every other status sets Msg and mMessage to a matching text
    ''' and returns False, and an exception leaves Msg unchanged.
    ''' </summary>
    Public Function CheckLicense(ByRef Msg As String) As Boolean
        Dim rtn As Boolean = False

        Try
            If EvaluationMonitor.Instance.GetLicenseStatus() = LicenseStatus.Licensed Then
                Msg = "Application has been licensed."
                mMessage = Msg
                rtn = True
            ElseIf EvaluationMonitor.Instance.GetLicenseStatus() = CType(0, LicenseStatus) Then
                Msg = "Application evaluation period has expired."
                mMessage = Msg
            ElseIf EvaluationMonitor.Instance.GetLicenseStatus() = LicenseStatus.HardwareNotMatched Then
                Msg = "Software License does not match Hardware Configuration."
                mMessage = Msg
            ElseIf EvaluationMonitor.Instance.GetLicenseStatus() = LicenseStatus.LicenseFileNotFound Then
                Msg = "Software License Expired or Software is incorrectly configured."
                mMessage = Msg
            Else
                Msg = "Software License Error."
                mMessage = Msg
            End If
        Catch ex As Exception

        End Try

        Return rtn
    End Function

    ''' <summary>
    ''' GetValidationCode must run first because the dialog reads the shared ValidationCode.
    ''' </summary>
    Sub DisplayHardwareKey()
        GetValidationCode()
        illAboutBox.Show()
    End Sub

    ''' <summary>
    ''' On an exception it returns the empty string and the shared field keeps its old value.
    ''' </summary>
    Public Function GetValidationCode() As String
        Dim rtn As String = String.Empty

        Try
            mValidationCode = HardwareID.GetHardwareId(True, True, True, False, True, False)

            rtn = mValidationCode
        Catch ex As Exception

        End Try

        Return rtn
    End Function

End Class
End Namespace
