Imports Fennoren.Shopaid.Interfaces

''' <summary>
''' Does the POS program's part: creates Selratix as an IBillPrint, sets the bill's keys, prints
''' the bill and shows the result. Arguments: store code, date (yyyy-MM-dd), series, number, type,
''' folder.
''' </summary>
Module Program
    Function Main(Args As String()) As Integer
        Dim BillPrint As IBillPrint = New Fennoren.Bill.Transaction.Selratix
        BillPrint.StoreCode = CInt(Args(0))
        BillPrint.TransactionDate = Date.ParseExact(Args(1), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        BillPrint.TransactionSeries = Args(2)
        BillPrint.TransactionNumber = CInt(Args(3))
        BillPrint.Type = Args(4)
        BillPrint.FilePath = Args(5)
        Dim Result As String = BillPrint.CreatePrint
        Console.WriteLine(Result)
        Return If(Result = "1", 0, 1)
    End Function
End Module
