' Stand-in for the hidden type table of LicenseValidation (ResourceLocator), which the
' source does not hold: a type handle is resolved for real from a metadata token of the
' calling assembly's module.
Imports System.Reflection
Imports System.Runtime.CompilerServices

Public NotInheritable Class ResourceLocator

    Private Sub New()
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function GetTypeHandle(ByVal token As Integer) As RuntimeTypeHandle
        Return Assembly.GetCallingAssembly().ManifestModule.ResolveType(token).TypeHandle
    End Function

End Class
