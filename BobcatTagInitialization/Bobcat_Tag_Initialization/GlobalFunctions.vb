' Supplies shared helpers: a per-process cached path to the application's data folder, and a SQL
' Server connection string built from instance, database and credential arguments.
Namespace Bobcat_Tag_Initialization
Module GlobalFunctions

    Friend Function GetAppDataFolder() As String
        ' A Static local keeps its value between calls, so the path is computed only on the first
        ' call.
        Static oDataFolderPath As String = Nothing

        If oDataFolderPath Is Nothing Then
            oDataFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            ' Trim strips invalid path characters only from the ends of the company and product
            ' names, not from the middle, giving CommonApplicationData\CompanyName\ProductName.
            oDataFolderPath = System.IO.Path.Combine(oDataFolderPath, My.Application.Info.CompanyName.Trim(IO.Path.GetInvalidPathChars))
            oDataFolderPath = System.IO.Path.Combine(oDataFolderPath, My.Application.Info.ProductName.Trim(IO.Path.GetInvalidPathChars))
        End If

        Return oDataFolderPath
    End Function

    Friend Function BuildSqlConnectionString( _
      ByVal SqlInstance As String, _
      ByVal DefaultDatabase As String, _
      ByVal IntegratedSecurity As Boolean, _
      ByVal SqlUsername As String, _
      ByVal SqlPassword As String) _
      As String

        Dim objSqlConnectionStringBuilder As New System.Data.SqlClient.SqlConnectionStringBuilder
        With objSqlConnectionStringBuilder
            .ApplicationName = My.Application.Info.ProductName
            ' A five-second timeout makes an unreachable server fail quickly.
            .ConnectTimeout = 5
            .DataSource = SqlInstance
            .InitialCatalog = DefaultDatabase
            ' With integrated security the username and password arguments are ignored and left
            ' out of the string.
            If IntegratedSecurity Then
                .IntegratedSecurity = True
            Else
                .IntegratedSecurity = False
                .UserID = SqlUsername
                .Password = SqlPassword
            End If
        End With

        Return objSqlConnectionStringBuilder.ConnectionString

    End Function

End Module
End Namespace
