Imports System.Configuration
Imports System.Data.Common

Namespace Web.Help
    ''' <summary>
    ''' Database access through the provider and connection string named "Fennoren" in Web.config.
    ''' </summary>
    Public Class Helper

        ''' <summary>
        ''' A new connection, not yet opened.
        ''' </summary>
        Public Shared Function GetConnection() As DbConnection
            Dim setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("Fennoren")
            Dim con As DbConnection = DbProviderFactories.GetFactory(setting.ProviderName).CreateConnection()
            con.ConnectionString = setting.ConnectionString
            Return con
        End Function

        ''' <summary>
        ''' Runs the stored procedure with its one value on a connection of its own and returns the
        ''' text that it returns.
        ''' </summary>
        Public Shared Function GetResult4StoredProcedure(ByVal procedureName As String, ByVal value As Object) As String
            Using con As DbConnection = GetConnection()
                con.Open()
                Using cmd As DbCommand = Factory.CreateCommand(con)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = procedureName
                    Dim param As DbParameter = cmd.CreateParameter()
                    param.Value = value
                    cmd.Parameters.Add(param)
                    Return CStr(cmd.ExecuteScalar())
                End Using
            End Using
        End Function

        Public Shared Function FormatErrorMessage(ByVal ex As Exception, ByVal level As Integer) As String
            Return ex.Message
        End Function

        ''' <summary>
        ''' Runs a query that reads one value; each entry of values is the parameter "@" and its key.
        ''' </summary>
        Friend Shared Function ExecuteScalar(ByVal con As DbConnection, ByVal sql As String, ByVal values As Hashtable, Optional ByVal trans As DbTransaction = Nothing) As Object
            Using cmd As DbCommand = Factory.CreateCommand(con)
                cmd.CommandText = sql
                cmd.Transaction = trans
                For Each entry As DictionaryEntry In values
                    Dim param As DbParameter = cmd.CreateParameter()
                    param.ParameterName = "@" & entry.Key
                    param.Value = entry.Value
                    cmd.Parameters.Add(param)
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Class Factory
            ''' <summary>
            ''' A new command on the connection.
            ''' </summary>
            Public Shared Function CreateCommand(ByVal con As DbConnection) As DbCommand
                Return con.CreateCommand()
            End Function
        End Class

    End Class
End Namespace
