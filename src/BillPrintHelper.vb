Imports Fennoren.Shopaid.Data4Sql

Namespace Global.Fennoren.Web.Util4BillPrint
    Public Class BillPrintHelper
        ''' <summary>
        ''' The bill's header as XML: BillInfo/BillHeader, or no text when the bill does not exist.
        ''' </summary>
        Public Shared Function GetBillCopyHeader4Print(Con As DbConnection, ParamTable As Hashtable, Decimals As Integer) As String
            Return GetBillXml("ssp_BillCopyHeader4Print", Con, ParamTable, Decimals)
        End Function

        ''' <summary>
        ''' The bill's lines as XML: a BillInfo/Product a line, in line order.
        ''' </summary>
        Public Shared Function GetBillCopyDetail4Print(Con As DbConnection, ParamTable As Hashtable, Decimals As Integer) As String
            Return GetBillXml("ssp_BillCopyDetail4Print", Con, ParamTable, Decimals)
        End Function

        ''' <summary>
        ''' Calls the procedure with the table's entries as named parameters, and Decimals, the
        ''' number of decimals of money values.
        ''' </summary>
        Private Shared Function GetBillXml(ProcName As String, Con As DbConnection, ParamTable As Hashtable, Decimals As Integer) As String
            Using Cmd As DbCommand = Con.CreateCommand
                Cmd.CommandText = ProcName
                Cmd.CommandType = CommandType.StoredProcedure
                For Each Entry As DictionaryEntry In ParamTable
                    Cmd.Parameters.Add(Factory.CreateParameter(Con, Entry.Key, Entry.Value))
                Next
                Cmd.Parameters.Add(Factory.CreateParameter(Con, "Decimals", Decimals))
                Return Convert.ToString(Cmd.ExecuteScalar)
            End Using
        End Function

        ''' <summary>
        ''' The cash drawer code: the shop id holds the printer's character codes in decimal,
        ''' separated by commas, such as "27,112,0,25,250".
        ''' </summary>
        Public Shared Function GetCashDrawerSeq(ShopID As String) As String
            Dim Seq As New System.Text.StringBuilder
            For Each Code As String In ShopID.Split(",")
                Seq.Append(ChrW(CInt(Code)))
            Next
            Return Seq.ToString
        End Function

        Public Shared Function GetBillItemHeader(StoreCode As Integer, Con As DbConnection) As String
            Return GetPrintSetting("ItemHeader", StoreCode, Con)
        End Function

        Public Shared Function GetBillItemFooter(StoreCode As Integer, Con As DbConnection) As String
            Return GetPrintSetting("ItemFooter", StoreCode, Con)
        End Function

        ''' <summary>
        ''' A column of the store's print settings, "" when there is none.
        ''' </summary>
        Private Shared Function GetPrintSetting(Column As String, StoreCode As Integer, Con As DbConnection) As String
            Using Cmd As DbCommand = Con.CreateCommand
                Cmd.CommandText = "SELECT " & Column & " FROM PrintSettings WHERE StoreCode = @StoreCode"
                Cmd.Parameters.Add(Factory.CreateParameter(Con, "StoreCode", StoreCode))
                Return Convert.ToString(Cmd.ExecuteScalar)
            End Using
        End Function
    End Class
End Namespace
