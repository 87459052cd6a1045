' Stand-in for the maker's data library (RenleTro.Data), which can't be had here: copying a table
' between two connections and reading reader values with defaults for DBNull.
Imports System.Data

Namespace RenleTro.Data

    Public NotInheritable Class Misc

        ''' <summary>
        ''' Copies every row of the table from the source connection into the same table of the
        ''' destination, column by column as parameters. False when the copy fails.
        ''' </summary>
        Public Shared Function CopyTable(ByVal source As IDbConnection, ByVal destination As IDbConnection, ByVal tableName As String) As Boolean
            Dim openedSource As Boolean = False
            Dim openedDestination As Boolean = False
            Try
                If source.State = ConnectionState.Closed Then source.Open() : openedSource = True
                If destination.State = ConnectionState.Closed Then destination.Open() : openedDestination = True
                Dim selectCommand As IDbCommand = source.CreateCommand()
                selectCommand.CommandText = String.Format("SELECT * FROM [{0}]", tableName)
                Using reader As IDataReader = selectCommand.ExecuteReader()
                    Dim names As New List(Of String)
                    For i As Integer = 0 To reader.FieldCount - 1
                        names.Add(reader.GetName(i))
                    Next
                    Dim insertText As String = String.Format("INSERT INTO [{0}] ([{1}]) VALUES ({2})", tableName, String.Join("], [", names), String.Join(", ", names.Select(Function(n, i) "@p" & i)))
                    While reader.Read()
                        Dim insertCommand As IDbCommand = destination.CreateCommand()
                        insertCommand.CommandText = insertText
                        For i As Integer = 0 To names.Count - 1
                            Dim parameter As IDbDataParameter = insertCommand.CreateParameter()
                            parameter.ParameterName = "@p" & i
                            parameter.Value = reader.GetValue(i)
                            insertCommand.Parameters.Add(parameter)
                        Next
                        insertCommand.ExecuteNonQuery()
                    End While
                End Using
                Return True
            Catch
                Return False
            Finally
                If openedSource Then source.Close()
                If openedDestination Then destination.Close()
            End Try
        End Function

    End Class

    Public NotInheritable Class SqlConnectionManager

        Public Shared Function GetIntegerValue(ByVal value As Object, ByVal defaultValue As Integer) As Integer
            If value Is Nothing OrElse value Is DBNull.Value Then Return defaultValue
            Return Convert.ToInt32(value)
        End Function

        Public Shared Function GetStringValue(ByVal value As Object, ByVal defaultValue As String, ByVal trim As Boolean) As String
            If value Is Nothing OrElse value Is DBNull.Value Then Return defaultValue
            Dim text As String = Convert.ToString(value)
            Return If(trim, text.Trim(), text)
        End Function

    End Class

End Namespace
