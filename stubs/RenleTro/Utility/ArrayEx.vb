' Stand-in for ArrayEx of the maker's RenleTro.Utility library, which can't be had here:
' the two array helpers the tag library calls.
Namespace RenleTro.Utility

    Public NotInheritable Class ArrayEx

        ''' <summary>Returns a new array of Length elements copied from Source, starting at StartIndex.</summary>
        Public Shared Function GetSubset(Of T)(ByVal Source As T(), ByVal StartIndex As Integer, ByVal Length As Integer) As T()
            Dim Result(Length - 1) As T
            Array.Copy(Source, StartIndex, Result, 0, Length)
            Return Result
        End Function

        ''' <summary>Formats each element with Format and joins them with Separator.</summary>
        Public Shared Function AsString(Of T As IFormattable)(ByVal Source As T(), ByVal Format As String, ByVal Separator As String) As String
            Return String.Join(Separator, Source.Select(Function(v) v.ToString(Format, Globalization.CultureInfo.InvariantCulture)))
        End Function

        Private Sub New()
        End Sub

    End Class

End Namespace
