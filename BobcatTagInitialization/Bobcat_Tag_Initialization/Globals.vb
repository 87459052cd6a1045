Imports RenleTro.Logger

Namespace Bobcat_Tag_Initialization
Module Globals

    ''' <summary>
    ''' The log file lives in the program's data folder; verbose entries are written only while the
    ''' options turn verbose logging on.
    ''' </summary>
    Friend Sub ConfigureFileLogging()
        AppLogger.VerboseEnabled = App.Configuration.VerboseLoggingEnabled
        AppLogger.LogFile = System.IO.Path.Combine(GetAppDataFolder(), "Bobcat_Tag_Initialization.log")
    End Sub

End Module
End Namespace
