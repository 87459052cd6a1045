Imports System.Windows.Forms
Imports Bobcat_Tag_Initialization

' The licence check (J2) and the types it protects: no licence exists here, so every check refuses.
Public Class LicenceTests

    <Fact>
    Public Sub CheckLicense_RefusesWithMessage()
        Dim msg As String = Nothing
        Assert.False(New clsIntelliLockLicense().CheckLicense(msg))
        Assert.Equal("Software License Expired or Software is incorrectly configured.", msg)
        Assert.Equal(msg, clsIntelliLockLicense.mMessage)
    End Sub

    <Fact>
    Public Sub GetValidationCode_IsStableAndCached()
        Dim lic As New clsIntelliLockLicense()
        Dim first As String = lic.GetValidationCode()
        Assert.False(String.IsNullOrEmpty(first))
        Assert.Equal(first, lic.GetValidationCode())
        Assert.Equal(first, clsIntelliLockLicense.ValidationCode)
    End Sub

    <Fact>
    Public Sub DisplayHardwareKey_ShowsCodeInAboutBox()
        Dim shown As String = Nothing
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
        closer.Dispose()
        Assert.False(String.IsNullOrEmpty(shown))
        Assert.Equal(clsIntelliLockLicense.ValidationCode, shown)
    End Sub

End Class
