Namespace Bobcat_Tag_Initialization
''' <summary>
''' Asks the operator for the options password. The caller compares it with the stored one.
''' </summary>
Public Class frmEnterPassword
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    ''' <summary>
    ''' Every control is built and placed here with fixed pixel positions, so moving or resizing one
    ''' means checking it still fits the 284 by 79 client area.
    ''' </summary>
    Public Sub New()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.txtPassword.Location = New System.Drawing.Point(12, 12)
        Me.txtPassword.Size = New System.Drawing.Size(260, 20)
        Me.txtPassword.UseSystemPasswordChar = True
        Me.btnOK.Location = New System.Drawing.Point(116, 44)
        Me.btnOK.Text = "OK"
        ' Because each button carries a DialogResult, clicking it closes a modal ShowDialog with
        ' that result without any Click handler. Enter and Esc reach the same buttons through
        ' AcceptButton and CancelButton.
        Me.btnOK.DialogResult = DialogResult.OK
        Me.btnCancel.Location = New System.Drawing.Point(197, 44)
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.DialogResult = DialogResult.Cancel
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(284, 79)
        Me.Controls.AddRange(New Control() {Me.txtPassword, Me.btnOK, Me.btnCancel})
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "Enter Password"
    End Sub

    ''' <summary>
    ''' This returns the typed text as it is. The stored options password is a SHA-256 hex string,
    ''' so the text goes through EncryptStringSHA256 before the comparison.
    ''' </summary>
    Public ReadOnly Property Password As String
        Get
            Return txtPassword.Text
        End Get
    End Property

End Class
End Namespace
