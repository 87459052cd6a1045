' Stand-in for the maker's RenleTro.Logger library, which can't be had here:
' a plain application log written as lines of text into one file.
Namespace RenleTro.Logger

    Public Enum LogLevel
        Errors
        [Error]
        Warn
        Warning
        Info
        Debug
    End Enum

    Public NotInheritable Class AppLogger

        Private Shared ReadOnly mLock As New Object

        ' The file lines are appended to; Nothing writes nowhere.
        Public Shared Property LogFile As String

        ' LogMsg writes only while this is on; LogMsgUncond always writes.
        Public Shared Property VerboseEnabled As Boolean

        Public Shared Sub LogMsg(ByVal level As LogLevel, ByVal format As String, ParamArray args() As Object)
            If VerboseEnabled Then LogMsgUncond(level, format, args)
        End Sub

        Public Shared Sub LogMsgUncond(ByVal level As LogLevel, ByVal format As String, ParamArray args() As Object)
            If String.IsNullOrEmpty(LogFile) Then Return
            Dim text As String
            Try
                text = String.Format(format, args)
            Catch ex As FormatException
                text = format & " " & String.Join(" ", args)
            End Try
            SyncLock mLock
                Try
                    IO.File.AppendAllText(LogFile, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}{3}", DateTime.Now, level, text, Environment.NewLine))
                Catch ex As IO.IOException
                Catch ex As UnauthorizedAccessException
                End Try
            End SyncLock
        End Sub

    End Class

End Namespace
