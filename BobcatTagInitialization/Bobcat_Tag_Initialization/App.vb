' Holds the application's settings (installed resource code, verbose logging, RG900 serial number
' and transmit power) and stores them as JSON under the shared application data folder through the
' Westwind configuration library. App exposes one shared AppConfig instance. App's shared
' constructor initializes that instance, and OnCreateDefaultProvider supplies the file path and
' section the library uses.
Namespace Bobcat_Tag_Initialization
Public Class AppConfig
    Inherits Westwind.Utilities.Configuration.AppConfiguration


    Private Const CONFIG_SECTION_NAME As String = "BobcatTagInitialization"
    Private Const ENCRYPTION_KEY As String = "<ENCRYPTION_KEY>"
    Private Const ENABLE_ENCRYPT_PROPERTIES As Boolean = False

    Private Const DEFAULT_LOCAL_SERIAL_NUMBER As String = "RG900-0293"
    Private Const DEFAULT_LOCAL_TX_POWER As Double = 13

    Public Property InstalledResourceCode As String

    Public Property VerboseLoggingEnabled As Boolean

    Public Property RG900_SerialNumber As String

    Public Property RG900_TxPower_dBm As Double


    ''' <summary>
    ''' Called from the constructor, so every new instance holds these values before Initialize
    ''' loads anything.
    ''' </summary>
    Public Sub SetDefaults()
        InstalledResourceCode = String.Empty
        VerboseLoggingEnabled = False
        RG900_SerialNumber = DEFAULT_LOCAL_SERIAL_NUMBER
        RG900_TxPower_dBm = DEFAULT_LOCAL_TX_POWER
    End Sub


    Public Sub New()
        Me.SetDefaults()
    End Sub


    Protected Overrides Function OnCreateDefaultProvider(sectionName As String, configData As Object) As Westwind.Utilities.Configuration.IConfigurationProvider

        Dim provider As New Westwind.Utilities.Configuration.ConfigurationFileConfigurationProvider(Of AppConfig)()


        ' The folder is created before the provider is pointed at a file inside it, so saving the
        ' file has a directory to write to.
        If Not System.IO.Directory.Exists(Bobcat_Tag_Initialization.GlobalFunctions.GetAppDataFolder()) Then

            System.IO.Directory.CreateDirectory(Bobcat_Tag_Initialization.GlobalFunctions.GetAppDataFolder())

        End If

        provider.ConfigurationSection = sectionName
        provider.ConfigurationFile = System.IO.Path.Combine(Bobcat_Tag_Initialization.GlobalFunctions.GetAppDataFolder(), "Bobcat_Tag_Initialization.config.json")  ' where to store the configuration file
        provider.EncryptionKey = ENCRYPTION_KEY

        provider.PropertiesToEncrypt = ""

        Return provider

    End Function

End Class


Public Class App
    ''' <summary>
    ''' The instance is created with defaults when the type is first used, and then initialized once
    ''' by the shared constructor below.
    ''' </summary>
    Public Shared Configuration As New AppConfig()

    Shared Sub New()

        Configuration.Initialize()

    End Sub

End Class
End Namespace
