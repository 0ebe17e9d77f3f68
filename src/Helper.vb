Imports Fennoren.Shopaid.Data4Sql
Imports Npgsql

Namespace Global.Fennoren.Web.Help
    Public Enum ErrorMsgFormat
        Detailed
    End Enum

    ''' <summary>
    ''' Connections to the shop database, a PostgreSQL database named by the setting
    ''' SHOPAID_CONNECTION (an environment variable).
    ''' </summary>
    Public Class Helper
        Shared Sub New()
            ' Npgsql sends CommandType.StoredProcedure as CALL; the shop's procedures are functions,
            ' called as SELECT * FROM f(...).
            AppContext.SetSwitch("Npgsql.EnableStoredProcedureCompatMode", True)
        End Sub

        ''' <summary>
        ''' A new connection to the shop database, not yet open.
        ''' </summary>
        Public Shared Function GetConnection() As DbConnection
            Return New NpgsqlConnection(Environment.GetEnvironmentVariable("SHOPAID_CONNECTION"))
        End Function

        Public Shared Function GetDataAdapter() As DbDataAdapter
            Return New NpgsqlDataAdapter
        End Function

        ''' <summary>
        ''' Calls the procedure on its own connection, with the values as positional parameters, and
        ''' returns its text, or the error's message when the call fails.
        ''' </summary>
        Public Shared Function GetResult4StoredProcedure(ProcName As String, ParamArray Values() As Object) As String
            Try
                Using Con As DbConnection = GetConnection(), Cmd As DbCommand = Con.CreateCommand
                    Con.Open()
                    Cmd.CommandText = ProcName
                    Cmd.CommandType = CommandType.StoredProcedure
                    For Each Value As Object In Values
                        Cmd.Parameters.Add(Factory.CreateParameter(Con, Nothing, Value))
                    Next
                    Return Cmd.ExecuteScalar
                End Using
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' The store's value of an option, or Nothing when it is not set.
        ''' </summary>
        Public Shared Function GetOptionValue(ModuleId As Integer, OptionId As Integer, StoreCode As Integer, Con As DbConnection, Tran As DbTransaction) As String
            Using Cmd As DbCommand = Con.CreateCommand
                Cmd.Transaction = Tran
                Cmd.CommandText = "SELECT OptionValue FROM StoreOptions WHERE ModuleId = @ModuleId AND OptionId = @OptionId AND StoreCode = @StoreCode"
                Cmd.Parameters.Add(Factory.CreateParameter(Con, "ModuleId", ModuleId))
                Cmd.Parameters.Add(Factory.CreateParameter(Con, "OptionId", OptionId))
                Cmd.Parameters.Add(Factory.CreateParameter(Con, "StoreCode", StoreCode))
                Return Cmd.ExecuteScalar
            End Using
        End Function

        Public Shared Function FormatErrorMessage(ex As Exception, Format As ErrorMsgFormat) As String
            Return ex.GetType.Name & ": " & ex.Message
        End Function
    End Class
End Namespace
