Namespace Bobcat_Tag_Initialization
''' <summary>
''' Application settings read by clsDBManager.
''' </summary>
Friend NotInheritable Class ApexSettings
    Inherits System.Configuration.ApplicationSettingsBase

    Private Shared ReadOnly mDefault As ApexSettings = CType(System.Configuration.ApplicationSettingsBase.Synchronized(New ApexSettings()), ApexSettings)

    Public Shared ReadOnly Property [Default] As ApexSettings
        Get
            Return mDefault
        End Get
    End Property

    ''' <summary>
    ''' On: clsDBManager checks the database version file and creates the database when none is recorded.
    ''' </summary>
    <System.Configuration.ApplicationScopedSetting(), System.Configuration.DefaultSettingValue("True")>
    Public ReadOnly Property CheckForNewDB As Boolean
        Get
            Return CType(Me("CheckForNewDB"), Boolean)
        End Get
    End Property

End Class
End Namespace
