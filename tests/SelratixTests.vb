Imports Fennoren.Shopaid.Interfaces

''' <summary>
''' Prints bills of db/sample.sql through IBillPrint, as the POS program does, into a fresh folder.
''' </summary>
Public Class SelratixTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test prints into its own empty folder;
    ''' the last test's check that no file was written depends on this.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory.FullName
    ''' <summary>
    ''' These are the same codes as the comma list in GetCashDrawerSeq's comment: 112 is "p", giving
    ''' ESC, p, 0, 25, 250.
    ''' </summary>
    Private ReadOnly Drawer As String = ChrW(27) & "p" & ChrW(0) & ChrW(25) & ChrW(250)

    ''' <summary>
    ''' TerminalNumber and Mode keep their defaults, as in the example program. The result is "1" on
    ''' success, or else text ending with the failed step.
    ''' </summary>
    Private Function Print(StoreCode As Integer, BillDate As Date, Series As String, Number As Integer, Type As String) As String
        Dim BillPrint As IBillPrint = New Selratix
        BillPrint.StoreCode = StoreCode
        BillPrint.TransactionDate = BillDate
        BillPrint.TransactionSeries = Series
        BillPrint.TransactionNumber = Number
        BillPrint.Type = Type
        BillPrint.FilePath = Folder
        Return BillPrint.CreatePrint
    End Function

    ''' <summary>
    ''' Trim strips only outer whitespace, so a leading escape code keeps the spaces after it, as
    ''' the store-2 header check expects.
    ''' </summary>
    Private Function Lines(Name As String) As String()
        Return File.ReadAllLines(Path.Combine(Folder, Name)).Select(Function(Line) Line.Trim).ToArray
    End Function

    <Fact>
    Sub BillPrintsInvoiceCopy()
        ' The POS program prints many bills in one run; each print gives its connection back.
        For Count = 1 To 100
            ' Each run rewrites A125.txt, which is named by series and number.
            Assert.Equal("1", Print(1, #12/1/2026#, "A", 125, "Bill"))
        Next
        Dim Bill As String() = Lines("A125.txt")
        Assert.StartsWith(ChrW(27) & "G", Bill(0))
        Assert.Equal("InvoiceCopy", Bill(4))
        For Each Line In {"Basmati Rice 5kg    245.00    1   245.00", "Milk 1L              28.00    2    56.00",
                          "Grand Total  :  301.00", "Cash      :200.00", "Card      :101.00", "Prices include all taxes",
                          "Exchange within 7 days with this bill", "Subject to Chennai jurisdiction", "E. & O.E."}
            Assert.Contains(Line, Bill)
        Next
    End Sub

    <Fact>
    Sub InvoiceOpensCashDrawerFirst()
        Assert.Equal("1", Print(1, #12/1/2026#, "A", 125, "Invoice"))
        Dim Bill As String() = Lines("A125.txt")
        Assert.Equal(Drawer, Bill(0))
        Assert.Equal("TAX INVOICE", Bill(5))
    End Sub

    <Fact>
    Sub DiscountsReturnsAndStoreFallbacks()
        Assert.Equal("1", Print(1, #12/1/2026#, "A", 126, "Invoice"))
        Dim Bill As String() = Lines("A126.txt")
        For Each Line In {"Total Amount :  400.00", "Credit Amt   :  -30.00", "Discount     :            10", "Grand Total  :     360.00"}
            Assert.Contains(Line, Bill)
        Next
        Assert.Equal("1", Print(2, #12/2/2026#, "B", 1, "Invoice"))
        Bill = Lines("B1.txt")
        Assert.Equal(ChrW(27) & "G           Green Leaf Retail", Bill(0))
        Assert.Equal("-641001", Bill(1))
        Assert.Contains("Grand Total  :  110.00", Bill)
    End Sub

    <Fact>
    Sub FailuresReturnTheStepAndWriteNoFile()
        ' Bill 999 does not exist. Store 9 gets further and fails at step 8, in the store-details
        ' procedure.
        Assert.EndsWith("Error For Selratix : 5", Print(1, #12/1/2026#, "A", 999, "Invoice"))
        Dim Result As String = Print(9, #12/3/2026#, "C", 1, "Invoice")
        Assert.Contains("ssp_GetStoreDetails4PrintOut", Result)
        Assert.EndsWith("Error For Selratix : 8", Result)
        Assert.Empty(Directory.GetFiles(Folder))
    End Sub
End Class
