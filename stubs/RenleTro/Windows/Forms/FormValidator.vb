' Stand-in for the maker's RenleTro.Windows.Forms.FormValidator, which can't be had here: text boxes are
' registered with a start value, a numeric range and flags; input outside the range is marked with an error
' provider and the focus is kept on the box until it is mended, though never so as to keep its form from closing.
Imports System.Windows.Forms

Namespace RenleTro.Windows.Forms

    Public Class FormValidator

        ''' <summary>Raised before the validator puts the focus on an invalid control.</summary>
        Public Event MovingFocusToControl(ByVal Ctrl As Control)

        Private Class NumberRule
            Public IsInteger As Boolean
            Public MinValue As Double
            Public MaxValue As Double
            Public DecimalPlaces As Integer
            Public AllowEmpty As Boolean
        End Class

        Private ReadOnly mRules As New Dictionary(Of Control, NumberRule)
        Private ReadOnly mErrorProvider As New ErrorProvider()
        Private ReadOnly mForms As New List(Of Form)
        Private mHeldFocus As Boolean

        Public Sub AddInteger(ByVal Ctrl As TextBox, ByVal StartValue As Integer, ByVal MinValue As Integer, ByVal MaxValue As Integer, ByVal AllowEmpty As Boolean, ByVal [ReadOnly] As Boolean)
            Me.Add(Ctrl, StartValue.ToString(), New NumberRule With {.IsInteger = True, .MinValue = MinValue, .MaxValue = MaxValue, .AllowEmpty = AllowEmpty}, [ReadOnly])
        End Sub

        Public Sub AddDouble(ByVal Ctrl As TextBox, ByVal StartValue As Double, ByVal MinValue As Double, ByVal MaxValue As Double, ByVal DecimalPlaces As Integer, ByVal AllowEmpty As Boolean, ByVal [ReadOnly] As Boolean)
            Me.Add(Ctrl, StartValue.ToString(), New NumberRule With {.MinValue = MinValue, .MaxValue = MaxValue, .DecimalPlaces = DecimalPlaces, .AllowEmpty = AllowEmpty}, [ReadOnly])
        End Sub

        ''' <summary>
        ''' True when the control holds valid input (a control with no rule always does). Otherwise the
        ''' error is shown and the focus is moved to the control.
        ''' </summary>
        Public Function IsControlValid(ByVal Ctrl As Control) As Boolean
            If Not mRules.ContainsKey(Ctrl) Then Return True
            If Me.CheckControl(Ctrl) Then Return True
            RaiseEvent MovingFocusToControl(Ctrl)
            Ctrl.Focus()
            Return False
        End Function

        Private Sub Add(ByVal Ctrl As TextBox, ByVal StartText As String, ByVal Rule As NumberRule, ByVal [ReadOnly] As Boolean)
            If Not mRules.ContainsKey(Ctrl) Then AddHandler Ctrl.Validating, AddressOf OnValidating
            Dim frm As Form = Ctrl.FindForm()
            If frm IsNot Nothing AndAlso Not mForms.Contains(frm) Then
                mForms.Add(frm)
                AddHandler frm.FormClosing, AddressOf OnFormClosing
            End If
            mRules(Ctrl) = Rule
            Ctrl.Text = StartText
            Ctrl.ReadOnly = [ReadOnly]
            mErrorProvider.SetError(Ctrl, String.Empty)
        End Sub

        Private Sub OnValidating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
            mHeldFocus = Not Me.CheckControl(CType(sender, Control))
            If mHeldFocus Then e.Cancel = True
        End Sub

        ' Closing validates the active control first; a bad entry it holds marks the box but does not stop the close.
        Private Sub OnFormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
            If mHeldFocus Then e.Cancel = False
            mHeldFocus = False
        End Sub

        ' Checks the text against the control's rule and sets or clears its error mark.
        Private Function CheckControl(ByVal Ctrl As Control) As Boolean
            Dim rule As NumberRule = mRules(Ctrl)
            Dim text As String = Ctrl.Text.Trim()
            Dim message As String = String.Empty
            If text.Length = 0 Then
                If Not rule.AllowEmpty Then message = "A value is required."
            Else
                Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
                Dim number As Double
                Dim whole As Integer
                If rule.IsInteger AndAlso Integer.TryParse(text, Globalization.NumberStyles.Integer, culture, whole) Then
                    number = whole
                ElseIf rule.IsInteger OrElse Not Double.TryParse(text, Globalization.NumberStyles.Float, culture, number) Then
                    message = If(rule.IsInteger, "Enter a whole number.", "Enter a number.")
                End If
                If message.Length = 0 AndAlso (number < rule.MinValue OrElse number > rule.MaxValue) Then
                    message = String.Format("Enter a value from {0} to {1}.", rule.MinValue, rule.MaxValue)
                End If
                If message.Length = 0 AndAlso Not rule.IsInteger Then
                    Dim point As Integer = text.IndexOf(culture.NumberFormat.NumberDecimalSeparator, StringComparison.Ordinal)
                    If point >= 0 AndAlso text.Length - point - culture.NumberFormat.NumberDecimalSeparator.Length > rule.DecimalPlaces Then
                        message = String.Format("Enter at most {0} decimal places.", rule.DecimalPlaces)
                    End If
                End If
            End If
            mErrorProvider.SetError(Ctrl, message)
            Return message.Length = 0
        End Function

    End Class

End Namespace
