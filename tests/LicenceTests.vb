Imports System.Windows.Forms
Imports Bobcat_Tag_Initialization

' The licence check and the types it protects: no licence exists here, so every check refuses.
Public Class LicenceTests

    <Fact>
    Public Sub CheckLicense_RefusesWithMessage()
        Dim msg As String = Nothing
        ' Without a licence, CheckLicense returns False and fills its ByRef message.
        Assert.False(New clsIntelliLockLicense().CheckLicense(msg))
        Assert.Equal("Software License Expired or Software is incorrectly configured.", msg)
        ' The same text is also kept in the shared mMessage.
        Assert.Equal(msg, clsIntelliLockLicense.mMessage)
    End Sub

    <Fact>
    Public Sub GetValidationCode_IsStableAndCached()
        Dim lic As New clsIntelliLockLicense()
        ' The code is computed once and cached in the shared ValidationCode, so repeated calls and
        ' the shared field agree.
        Dim first As String = lic.GetValidationCode()
        Assert.False(String.IsNullOrEmpty(first))
        Assert.Equal(first, lic.GetValidationCode())
        Assert.Equal(first, clsIntelliLockLicense.ValidationCode)
    End Sub

    <Fact>
    Public Sub DisplayHardwareKey_ShowsCodeInAboutBox()
        Dim shown As String = Nothing
        ' DisplayHardwareKey blocks in a modal about box. This timer still ticks there, reads the
        ' code field and closes the box, and only then does DisplayHardwareKey return.
        Dim closer As New Timer()
        closer.Interval = 200
        AddHandler closer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms
                                        If TypeOf f Is RenleTro.Windows.Forms.AboutBoxDialog Then
                                            shown = CType(f, RenleTro.Windows.Forms.AboutBoxDialog).txtValicationCode.Text
                                            f.Close()
                                            Exit For
                                        End If
                                    Next
                                End Sub
        closer.Start()
        Dim lic As New clsIntelliLockLicense()
        lic.DisplayHardwareKey()
        ' Disposed once the dialog has closed, so it cannot fire into later tests.
        closer.Dispose()
        Assert.False(String.IsNullOrEmpty(shown))
        Assert.Equal(clsIntelliLockLicense.ValidationCode, shown)
    End Sub

    <Fact>
    Public Sub DatabaseLookup_RefusedWithoutLicence()
        ' The refusal happens while the type is first set up, so it arrives as a
        ' TypeInitializationException wrapping the LicenseException.
        Dim ex As TypeInitializationException = Assert.Throws(Of TypeInitializationException)(
            Sub()
                Dim lookup As New RenleTro.GalaxyTrack.Bobcat.DatabaseLookup("Server=none", IO.Path.GetTempPath())
            End Sub)
        Assert.IsType(Of System.ComponentModel.LicenseException)(ex.InnerException)
    End Sub

    ' A key handed over by the licence context counts only when it carries the maker's signature.
    Private Class UnsignedKeyContext
        Inherits System.ComponentModel.LicenseContext

        ''' <summary>
        ''' Always hands back the same fixed Base64 key, whatever type or assembly is asked about.
        ''' </summary>
        Public Overrides Function GetSavedLicenseKey(ByVal type As Type, ByVal resourceAssembly As Reflection.Assembly) As String
            Dim blob(299) As Byte
            blob(0) = 128
            Return Convert.ToBase64String(blob)
        End Function
    End Class

    <Fact>
    Public Sub LicenceProvider_RefusesUnsignedContextKey()
        ' CurrentContext is process-wide, so the old context is saved and restored in Finally even
        ' if the assertion fails.
        Dim saved As System.ComponentModel.LicenseContext = System.ComponentModel.LicenseManager.CurrentContext
        Try
            System.ComponentModel.LicenseManager.CurrentContext = New UnsignedKeyContext()
            Assert.False(System.ComponentModel.LicenseManager.IsValid(GetType(RenleTro.GalaxyTrack.Bobcat.DatabaseLookup)))
        Finally
            System.ComponentModel.LicenseManager.CurrentContext = saved
        End Try
    End Sub

End Class
