Namespace Global.Fennoren.Shopaid.Interfaces
    ''' <summary>
    ''' A bill-print plug-in: the POS program sets the bill's keys and calls CreatePrint.
    ''' </summary>
    Public Interface IBillPrint
        Function CreatePrint() As Object
        Property StoreCode As Integer
        Property TerminalNumber As Integer
        Property TransactionNumber As Integer
        Property TransactionDate As Date
        Property TransactionSeries As String
        Property Type As String
        Property FilePath As String
        Property Mode As String
    End Interface
End Namespace
