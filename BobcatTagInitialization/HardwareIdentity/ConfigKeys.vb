' Declares an empty nested ConfigKeys class with a parameterless constructor.
Namespace HardwareIdentity
Partial Friend Class ActivationLicenseProvider

	Partial Friend Class ConfigKeys

		Public Sub New()

		End Sub

	End Class

End Class
End Namespace
