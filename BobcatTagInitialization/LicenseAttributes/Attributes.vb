' Declares two marker attributes. ComponentLicenseAttribute exposes its settings only through
' Get/Set methods, not properties, so attribute syntax cannot set them. Where it is applied, it
' carries the constructor defaults until code calls the setters on a fetched instance.
' DialogBoxAttribute has no members, so its presence on a class or struct is the only information
' it gives.
Namespace LicenseAttributes
    ''' <summary>
    ''' AllowMultiple lets several of these attributes sit on one target. Inherited:=False keeps
    ''' derived types from reporting their base's attributes.
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Assembly Or AttributeTargets.Class Or AttributeTargets.Struct Or AttributeTargets.Enum Or AttributeTargets.Method Or AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Event Or AttributeTargets.Interface Or AttributeTargets.Parameter Or AttributeTargets.Delegate, AllowMultiple:=True, Inherited:=False)> _
    <System.Runtime.InteropServices.ComVisible(True)> _
    Friend NotInheritable Class ComponentLicenseAttribute
        Inherits System.Attribute

        Private _requiresActivation As Boolean
        Private _allowsTrial As Boolean
        Private _allowsOffline As Boolean
        Private _productName As String

        Public Function GetRequiresActivation() As Boolean
            Return _requiresActivation
        End Function

        Public Sub SetRequiresActivation(ByVal value As Boolean)
            _requiresActivation = value
        End Sub

        Public Function GetAllowsTrial() As Boolean
            Return _allowsTrial
        End Function

        Public Sub SetAllowsTrial(ByVal value As Boolean)
            _allowsTrial = value
        End Sub

        Public Function GetProductName() As String
            Return _productName
        End Function

        Public Sub SetProductName(ByVal value As String)
            _productName = value
        End Sub

        Public Function GetAllowsOffline() As Boolean
            Return _allowsOffline
        End Function

        Public Sub SetAllowsOffline(ByVal value As Boolean)
            _allowsOffline = value
        End Sub

        ''' <summary>
        ''' The defaults are: activation required, trial allowed, offline allowed, and an empty
        ''' product name.
        ''' </summary>
        Public Sub New()
            _requiresActivation = True
            _allowsTrial = True
            _allowsOffline = True
            _productName = ""
        End Sub
    End Class
End Namespace

Namespace IntelliLock
    ''' <summary>
    ''' This attribute may appear at most once on a class or struct, and derived types do not
    ''' inherit it.
    ''' </summary>
    <System.AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct, AllowMultiple:=False, Inherited:=False)> _
    Friend NotInheritable Class DialogBoxAttribute
        Inherits System.Attribute

    End Class

End Namespace
