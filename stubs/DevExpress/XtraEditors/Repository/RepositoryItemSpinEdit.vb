' Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit (DevExpress WinForms), which can't be
' had here: the settings of a SpinEdit (limits, font, buttons, formats), applied to the spin box that owns them.
Imports System.Windows.Forms

Namespace DevExpress.XtraEditors.Repository

    Public Class RepositoryItemSpinEdit
        Implements System.ComponentModel.ISupportInitialize

        Private ReadOnly mOwner As SpinEdit

        Public Sub New(ByVal owner As SpinEdit)
            mOwner = owner
            Appearance = New AppearanceObject(owner)
        End Sub

        Public ReadOnly Property Appearance As AppearanceObject
        Public ReadOnly Property Buttons As New List(Of Controls.EditorButton)
        ''' <summary>
        ''' DisplayFormat and Mask are only stored here, unlike DevExpress, which applies them to
        ''' the editor's text.
        ''' </summary>
        Public ReadOnly Property DisplayFormat As New FormatInfo
        Public ReadOnly Property Mask As New MaskProperties

        ' Kept as set; the box shows whole numbers (NumericUpDown's default of no decimal places).
        Public Property IsFloatValue As Boolean

        ''' <summary>
        ''' Both limits pass to NumericUpDown, so a MinValue and MaxValue of 0 pin the value to 0;
        ''' in DevExpress, both at 0 leave the value unlimited.
        ''' </summary>
        Public Property MinValue As Decimal
            Get
                Return mOwner.Minimum
            End Get
            Set(value As Decimal)
                mOwner.Minimum = value
            End Set
        End Property

        Public Property MaxValue As Decimal
            Get
                Return mOwner.Maximum
            End Get
            Set(value As Decimal)
                mOwner.Maximum = value
            End Set
        End Property

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
            mOwner.BeginInit()
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
            mOwner.EndInit()
        End Sub

        Public Class AppearanceObject
            Private ReadOnly mOwner As Control

            Public Sub New(ByVal owner As Control)
                mOwner = owner
            End Sub

            Public ReadOnly Property Options As New AppearanceOptions

            Public Property Font As System.Drawing.Font
                Get
                    Return mOwner.Font
                End Get
                Set(value As System.Drawing.Font)
                    mOwner.Font = value
                End Set
            End Property

            Public Class AppearanceOptions
                Public Property UseFont As Boolean
            End Class
        End Class

        Public Class FormatInfo
            Public Property FormatString As String
        End Class

        Public Class MaskProperties
            Public Property EditMask As String
        End Class

    End Class

End Namespace
