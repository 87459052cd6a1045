' Stand-in for the maker's RenleTro.Windows.Forms.BigMessageBox, which can't be had here:
' it hands on to the standard MessageBox.
Imports System.Windows.Forms

Namespace RenleTro.Windows.Forms

    Public Class BigMessageBox

        Public Shared Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton, ByVal options As MessageBoxOptions) As DialogResult
            Return MessageBox.Show(text, caption, buttons, icon, defaultButton, options)
        End Function

    End Class

End Namespace
