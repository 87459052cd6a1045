' Shows the About dialog modally with the validation code last stored by clsIntelliLockLicense,
' and disposes the dialog when it closes.
Imports System.Windows.Forms

Namespace Bobcat_Tag_Initialization
Public NotInheritable Class illAboutBox

    Public Shared Sub Show()
        'Show About Dialog
        Using aboutBox As Windows.Forms.AboutBoxDialog = New Windows.Forms.AboutBoxDialog()
            aboutBox.txtValicationCode.Text = clsIntelliLockLicense.ValidationCode
            aboutBox.ShowDialog()
        End Using
    End Sub

End Class
End Namespace
