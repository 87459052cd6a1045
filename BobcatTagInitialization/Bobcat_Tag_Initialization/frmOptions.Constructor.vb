Namespace Bobcat_Tag_Initialization
Partial Public Class frmOptions
    Inherits System.Windows.Forms.Form

    Private _isViewOnly As Boolean = False

    ''' <summary>
    ''' Builds the dialog. The ViewOnly argument is kept in _isViewOnly.
    ''' </summary>
    Public Sub New(ViewOnly As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _isViewOnly = ViewOnly
        ' The test connection button starts hidden for every caller, whether or not the dialog is
        ' view-only.
        btnTestConnection.Visible = False
        ' Both reader labels start blank, so no status or info shows until something sets them.
        lblRG900Status.Text = Nothing
        lblRG900Info.Text = Nothing
    End Sub
End Class
End Namespace
