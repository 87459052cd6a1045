' Stand-in for DevExpress.XtraEditors.Controls.EditorButton (DevExpress WinForms), which can't be had here:
' a button entry of an editor; the spin box's own up/down buttons do its work.
Namespace DevExpress.XtraEditors.Controls

    Public Class EditorButton
    End Class

End Namespace
