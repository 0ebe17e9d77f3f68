Namespace Global.Fennoren.Shopaid.Data4Sql
    Public Class Factory
        ''' <summary>
        ''' A parameter of the connection's own provider.
        ''' </summary>
        Public Shared Function CreateParameter(Con As DbConnection, Name As String, Value As Object) As DbParameter
            Dim Param As DbParameter = DbProviderFactories.GetFactory(Con).CreateParameter
            Param.ParameterName = Name
            Param.Value = Value
            Return Param
        End Function
    End Class

    Public Class Setup
        ''' <summary>
        ''' The client name kept in the setup table.
        ''' </summary>
        Public Shared Function GetClientName(Con As DbConnection) As String
            Using Cmd As DbCommand = Con.CreateCommand
                Cmd.CommandText = "SELECT ClientName FROM Setup"
                Return Cmd.ExecuteScalar
            End Using
        End Function
    End Class
End Namespace
