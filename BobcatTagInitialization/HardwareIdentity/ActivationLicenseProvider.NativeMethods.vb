Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace HardwareIdentity
Partial Friend Class ActivationLicenseProvider

    ' Windows file and adapter calls; on any other system they throw and the callers' Try blocks
    ' take that.
    Private Declare Auto Function CreateFile Lib "kernel32" (ByVal fileName As String, ByVal desiredAccess As UInteger, ByVal shareMode As UInteger, ByVal securityAttributes As IntPtr, ByVal creationDisposition As UInteger, ByVal flagsAndAttributes As UInteger, ByVal templateFile As IntPtr) As UInteger
    Private Declare Function GetFileSize Lib "kernel32" (ByVal file As UInteger, ByVal fileSizeHigh As IntPtr) As UInteger
    Private Declare Function ReadFile Lib "kernel32" (ByVal file As UInteger, ByVal buffer As Byte(), ByVal bytesToRead As UInteger, ByRef bytesRead As UInteger, ByVal overlapped As IntPtr) As Boolean
    Private Declare Function wt6XlIOaba Lib "kernel32" Alias "WriteFile" (ByVal file As UInteger, ByVal buffer As Byte(), ByVal bytesToWrite As UInteger, ByRef bytesWritten As UInteger, ByVal overlapped As IntPtr) As Boolean
    Private Declare Function CloseHandle Lib "kernel32" (ByVal file As UInteger) As Boolean
    Private Declare Function GetAdaptersInfo Lib "iphlpapi" (ByVal adapterInfo As IntPtr, ByRef bufferLength As Integer) As Integer

    ''' <summary>
    ''' A key only from the licence context, and only one signed with the maker's key; otherwise
    ''' refused, and LicenseManager.Validate throws.
    ''' </summary>
    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        Dim key As String = Nothing
        If context IsNot Nothing Then key = context.GetSavedLicenseKey(type, Nothing)
        If key IsNot Nothing AndAlso Licensing.ActivationLicenseProvider.IsSignedKey(key, AddressOf LicenseCheck.IsLicenseValid) Then Return New Licensing.ActivationLicenseProvider.KeyLicense(key)
        If allowExceptions Then Throw New LicenseException(type)
        Return Nothing
    End Function

End Class
End Namespace
