' Stand-in for the maker's about box (RenleTro.Windows.Forms.AboutBoxDialog), which can't be had
' here: a dialog with the read-only validation-code text box the program fills and a button that
' closes it.
Imports System.Windows.Forms

Namespace RenleTro.Windows.Forms

    Public Class AboutBoxDialog
        Inherits Form

        Public txtValicationCode As TextBox
        Public btnClose As Button

        Public Sub New()
            txtValicationCode = New TextBox()
            txtValicationCode.ReadOnly = True
            txtValicationCode.SetBounds(12, 12, 360, 20)
            btnClose = New Button()
            btnClose.Text = "OK"
            btnClose.DialogResult = DialogResult.OK
            btnClose.SetBounds(297, 44, 75, 23)
            Controls.Add(txtValicationCode)
            Controls.Add(btnClose)
            AcceptButton = btnClose
            CancelButton = btnClose
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New System.Drawing.Size(384, 79)
        End Sub

    End Class

End Namespace
