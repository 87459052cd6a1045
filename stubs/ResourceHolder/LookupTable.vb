' Stand-in for the hidden-string table of the licence store code (ResourceHolder.LookupTable),
' which the source does not hold. It decodes nothing: string lookups give String.Empty; assembly
' paths are resolved for real.
Namespace ResourceHolder

    Public NotInheritable Class LookupTable

        Public Shared Function GetString(ByVal id As Integer) As String
            Return String.Empty
        End Function

        Public Shared Function GetAssemblyPath(ByVal asm As System.Reflection.Assembly) As String
            Return asm.Location
        End Function

    End Class

End Namespace
