' Stand-in for DevExpress.XtraEditors.SpinEdit (DevExpress WinForms), which can't be had here:
' a numeric spin box built on the standard NumericUpDown, its limits and look set through Properties.
Namespace DevExpress.XtraEditors

    Public Class SpinEdit
        Inherits System.Windows.Forms.NumericUpDown

        Private ReadOnly mProperties As Repository.RepositoryItemSpinEdit

        Public Sub New()
            ' No limits until Properties.MinValue / MaxValue are set.
            Me.Minimum = Decimal.MinValue
            Me.Maximum = Decimal.MaxValue
            mProperties = New Repository.RepositoryItemSpinEdit(Me)
        End Sub

        Public ReadOnly Property Properties As Repository.RepositoryItemSpinEdit
            Get
                Return mProperties
            End Get
        End Property

        Public Property EditValue As Object
            Get
                Return Me.Value
            End Get
            Set(value As Object)
                Me.Value = Convert.ToDecimal(value)
            End Set
        End Property

    End Class

End Namespace
