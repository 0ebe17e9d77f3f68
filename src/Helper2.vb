Imports Fennoren.Shopaid.Data4Sql
Imports Fennoren.Web.Help

Namespace Global.Fennoren.Web.Help2
    Public Class Helper2
        ''' <summary>
        ''' Writes the terms and conditions kept for the store and location, in line order, each
        ''' after FontStyle and cut to Width columns.
        ''' </summary>
        Public Shared Sub TermsAndConditions(Writer As System.IO.TextWriter, FontStyle As String, StoreCode As Integer, LocationCode As Integer, Width As Integer)
            Using Con As DbConnection = Helper.GetConnection, Cmd As DbCommand = Con.CreateCommand
                Con.Open()
                Cmd.CommandText = "SELECT TermText FROM Terms WHERE StoreCode = @StoreCode AND LocationCode = @LocationCode ORDER BY LineNo"
                Cmd.Parameters.Add(Factory.CreateParameter(Con, "StoreCode", StoreCode))
                Cmd.Parameters.Add(Factory.CreateParameter(Con, "LocationCode", LocationCode))
                Using Reader As DbDataReader = Cmd.ExecuteReader
                    While Reader.Read
                        Writer.WriteLine(FontStyle & Left(Reader.GetString(0), Width))
                    End While
                End Using
            End Using
        End Sub
    End Class
End Namespace
