' Builds a 40-column plain-text receipt for one stored bill and saves it as a .txt file in the
' folder named by FilePath. The caller sets the store, date, series, number, type and folder
' properties, then calls CreatePrint. CreatePrint reads the bill header and product lines as XML
' and the store details from a stored procedure. It then writes the receipt top to bottom in one
' pass: store block, title, item table, totals, payments, then terms and conditions. It opens and
' closes its own connection and returns "1" or an error text tagged with the last step marker
' reached.
Imports Fennoren.Shopaid.Interfaces
Imports System.Data.Common
Imports System.Text
Imports Fennoren.Shopaid.Data4Sql
Imports System.Xml
Imports System.IO
Imports Fennoren.Web.Help
''' <summary>
''' One instance holds one bill's keys in the Print_ fields; CreatePrint reads them, so every
''' property it uses must be set before the call.
''' </summary>
Public Class Selratix
    Implements Fennoren.Shopaid.Interfaces.IBillPrint
    Private Print_StoreCode, Print_TerminalNumber, Print_TransactionNumber As Integer
    Private Print_TransactionDate As DateTime
    Private Print_TransactionSeries, Print_Type, Print_FilePath, Print_Mode As String
    ''' <summary>
    ''' Set only in the Catch of CreatePrint, so once a call fails, later calls on the same instance
    ''' also return that error text.
    ''' </summary>
    Private PrintResult As String = "1"
    Private Con As DbConnection
    Private ParamTable As Hashtable
    Public Function CreatePrint() As Object Implements Fennoren.Shopaid.Interfaces.IBillPrint.CreatePrint
        Dim TotalAmount, CreditAmount As Double
        Dim TotalAmount_Quantity As Integer
        ' Receipt width in characters; centred lines are padded to compSpace/2 + length/2. For
        ' example, a 9-character name gives 20 + 4.5 = 24.5, which implicit conversion rounds to
        ' 24, so 15 spaces precede the name.
        Dim compSpace As Integer = 40
        Dim tempChar As String = ""
        Dim BillDiscount As Double
        Dim ExpiryCheck As String
        Dim ProPDiscount, ProMRPDiscount, TLMRPDiscount As Double
        Dim itemRowHeader, itemRowFooter As String

        Dim FontStyle As String = ""
        Dim testSplit() As String
        Dim Seqno As Integer
        ' Step marker updated as the method advances, so an error message shows how far the print
        ' got.
        Dim ErrorSeq As String = ""
        Dim fs As FileStream = Nothing
        Dim srWriter As StreamWriter = Nothing
        Try
            ErrorSeq = "1"
            If System.IO.Directory.Exists(Print_FilePath) = False Then
                System.IO.Directory.CreateDirectory(Print_FilePath)
            End If

            ' This overwrites Print_Type, and so the Type property. "Bill" becomes "InvoiceCopy"
            ' and anything else becomes "TAX INVOICE". The cash drawer check and the title line
            ' below read the rewritten value. A second call on the same instance turns
            ' "InvoiceCopy" into "TAX INVOICE". The caller's value is kept for the test print check.
            Dim CallerType As String = Print_Type
            If Print_Type = "Bill" Then
                Print_Type = "InvoiceCopy"
            Else : Print_Type = "TAX INVOICE"
            End If

            ErrorSeq = "2"
            Con = Helper.GetConnection
            ' Parsed as (Con.State = Open) = False, so Open is called only when the connection is
            ' not already open.
            If Con.State = ConnectionState.Open = False Then
                Con.Open()
            End If

            ErrorSeq = "3"
            ' The same four keys and values are passed again as parameters of
            ' ssp_BillPayments4Print further down.
            ParamTable = New Hashtable
            ParamTable.Add("BDate", Print_TransactionDate)
            ParamTable.Add("BSeries", Print_TransactionSeries)
            ParamTable.Add("BNumber", Print_TransactionNumber)
            ParamTable.Add("SCode", Print_StoreCode)

            ErrorSeq = "4"
            Dim Header As String = Fennoren.Web.Util4BillPrint.BillPrintHelper.GetBillCopyHeader4Print(Con, ParamTable, 2) 'giving temp xml file for bill header
            ErrorSeq = "5" 'giving temp xml file for bill detail
            Dim Data As String = Fennoren.Web.Util4BillPrint.BillPrintHelper.GetBillCopyDetail4Print(Con, ParamTable, 2)

            Dim XDocHeader As New XmlDocument
            XDocHeader.LoadXml(Header)
            Dim XDoc As New XmlDocument
            XDoc.LoadXml(Data)

            ErrorSeq = "6"
            ' Series and number joined without a separator, e.g. series "A" and number 105 give
            ' "A105". It is used for both the Bill No text and the archive file name.
            Dim TransactionNumber As String = Print_TransactionSeries & Print_TransactionNumber
            Dim BillNode As XmlNode = XDocHeader.DocumentElement.SelectSingleNode("//BillInfo/BillHeader")
            Dim SelectProductNode As XmlNodeList = XDoc.DocumentElement.SelectNodes("//BillInfo/Product")

            ErrorSeq = "7"
            Dim StoreContent As String = Fennoren.Web.Help.Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", Print_StoreCode)
            Dim StoreNode As XmlNode
            Dim ClientName As String
            ErrorSeq = "8"
            ' Any reply without a StoreDetails element is raised as an exception carrying the
            ' reply text, so it is reported with step "8".
            If StoreContent.Contains("<StoreDetails>") Then
                Dim XDoc1 As New XmlDocument
                XDoc1.LoadXml(StoreContent)
                StoreNode = XDoc1.DocumentElement.SelectSingleNode("//StoreDetails/Store")
            Else : Throw New ApplicationException(StoreContent & " - ssp_GetStoreDetails4PrintOut")
            End If

            ErrorSeq = "9"
            ' A non-empty store brand name takes precedence over the client name from setup.
            If StoreNode.Attributes("StoreBrandName").Value <> String.Empty Then
                ClientName = StoreNode.Attributes("StoreBrandName").Value
            Else : ClientName = Setup.GetClientName(Con)
            End If
            ErrorSeq = "11"
            Dim ArchiveFileName As String = Path.Combine(Print_FilePath, TransactionNumber & ".txt")
            ' FileMode.Create replaces any earlier receipt file for the same series and number.
            fs = New FileStream(ArchiveFileName, FileMode.Create, FileAccess.Write, FileShare.Write)
            srWriter = New StreamWriter(fs)

            ErrorSeq = "12"

            Dim TdShopID As String
            ' On a first call, Type is "InvoiceCopy" only when the caller passed "Bill", so the
            ' cash drawer sequence is considered for every other caller type. When written, it is
            ' the first line of the file, ahead of the store name.
            If Type <> "BillCopy" And Type <> "InvoiceCopy" Then
                Dim intCashDrawerEnable As Integer = Fennoren.Web.Help.Helper.GetOptionValue(2, 91, Print_StoreCode, Con, Nothing)
                If intCashDrawerEnable = 1 Then
                    If Fennoren.Web.Help.Helper.GetOptionValue(2, 154, Print_StoreCode, Con, Nothing) = 0 Then
                        TdShopID = Fennoren.Web.Help.Helper.GetOptionValue(2, 92, Print_StoreCode, Con, Nothing)
                        If TdShopID <> "" Then
                            srWriter.WriteLine(Fennoren.Web.Util4BillPrint.BillPrintHelper.GetCashDrawerSeq(TdShopID))
                        End If
                    End If
                End If
            End If

            'Print Store Name
            srWriter.WriteLine(ChrW(27) & "G" & ClientName.PadLeft((compSpace / 2) + (ClientName.Length / 2)))
            ErrorSeq = "13"

            Dim CityZip As New System.Text.StringBuilder
            ' City is compared as a number, so the city name is added only for a non-zero city.
            ' The pincode follows with a hyphen, e.g. "Springfield-12345", or stands alone when
            ' the city is skipped.
            If StoreNode.Attributes("City").Value <> 0 Then
                CityZip.Append(StoreNode.Attributes("CityName").Value)
            End If
            If StoreNode.Attributes("Pincode").Value <> "" Then
                CityZip.Append("-" & StoreNode.Attributes("Pincode").Value)
            End If

            srWriter.WriteLine(CityZip.ToString.PadLeft((compSpace / 2) + (CityZip.ToString.Length / 2)))

            ErrorSeq = "14"

            Dim Landline As New System.Text.StringBuilder
            If StoreNode.Attributes("LandLine").Value <> "" Then
                Landline.Append("PH: " & StoreNode.Attributes("LandLine").Value)
            End If

            ' Left cuts the centred phone line back to compSpace characters if the padding made it
            ' longer.
            srWriter.WriteLine(Left(Landline.ToString.PadLeft((compSpace / 2) + (Landline.ToString.Length / 2)), compSpace))

            ' The email line carries the same ESC "G" prefix as the store name line.
            srWriter.WriteLine(ChrW(27) & "G" & StoreNode.Attributes("Email").Value.PadLeft((compSpace / 2) + (StoreNode.Attributes("Email").Value.Length / 2)))

            ' On a first call the title is "TAX INVOICE": 20 + 5.5 = 25.5 rounds to 26, giving 15
            ' leading spaces.
            srWriter.WriteLine(Type.PadLeft((compSpace / 2) + (Type.Length / 2)))

            ErrorSeq = "15"
            Dim str1 As New System.Text.StringBuilder

            'Bill No. and Date line
            str1.Append("Bill No: " & TransactionNumber.PadRight(10) & " ")
            ' "Bill No: " plus a number padded to 10 and a space takes 20 characters, and the date
            ' part is padded to at least 13.
            str1.Append(("Date: " + BillNode.Attributes("BillDate").Value).PadLeft(13))
            srWriter.WriteLine(str1)

            'Bill Name line
            srWriter.WriteLine(Left("Cus Name  : " + BillNode.Attributes("CustomerName").Value, compSpace))

            ErrorSeq = "16"
            'For Table Lines
            Dim TaxTable As New Hashtable
            Dim i As Integer

            ' A full-width rule of compSpace dashes; the same loop variable i is reused for every
            ' rule below.
            For i = 1 To compSpace
                srWriter.Write("-")
            Next i
            srWriter.WriteLine()

            ErrorSeq = "17"

            ' Column widths 18+1+7+1+4+1+8 add up to 40 and match the item rows built in the
            ' product loop.
            tempChar = tempChar & "ProductName".PadRight(18) & " "
            tempChar = tempChar & "$".PadLeft(7) & " "
            tempChar = tempChar & "Qty".PadLeft(4) & " "
            tempChar = tempChar & "Amount".PadLeft(8)
            srWriter.WriteLine(tempChar)
            ErrorSeq = "18"
            'TestPrint
            Dim incrementValue As Integer
            ' A caller type such as "TestPrint|2" is split on "|": the first part becomes the font
            ' style given to the terms writer, and the second part must be an integer or Convert
            ' throws under step "18". Type is then left as "TestPrint" after the call.
            If Left(CallerType, 3) = "Tes" Then
                testSplit = CallerType.Split("|")
                FontStyle = testSplit(0)
                incrementValue = Convert.ToInt32(testSplit(1))
                Type = "TestPrint"
            End If
            ErrorSeq = "19"
            'Another table
            For i = 1 To compSpace
                srWriter.Write("-")
            Next i

            ErrorSeq = "20"

            srWriter.WriteLine()
            ' Optional store-specific text written above the items; an empty result writes
            ' nothing.
            itemRowHeader = Fennoren.Web.Util4BillPrint.BillPrintHelper.GetBillItemHeader(Print_StoreCode, Con)
            If itemRowHeader <> "" Then
                srWriter.WriteLine(itemRowHeader)
                srWriter.WriteLine("")
            End If

            ErrorSeq = "21"
            Dim ProdNode As XmlNode
            ' Lines with positive quantity add to TotalAmount and the quantity count, lines with
            ' negative quantity add to CreditAmount, and zero-quantity lines add to neither total
            ' but are still printed.
            For Each ProdNode In SelectProductNode
                Seqno += 1
                If Val(ProdNode.Attributes("Quantity").Value) > 0 Then
                    ' Amount is converted implicitly here, so a non-numeric value throws under
                    ' step "21", whereas Val on the credit path reads it as 0.
                    TotalAmount = TotalAmount + ProdNode.Attributes("Amount").Value
                    TotalAmount_Quantity = TotalAmount_Quantity + Val(ProdNode.Attributes("Quantity").Value)
                End If

                If Val(ProdNode.Attributes("Quantity").Value) < 0 Then
                    CreditAmount = CreditAmount + Val(ProdNode.Attributes("Amount").Value)
                End If

                If (ProdNode.Attributes("ExpiryDate").Value) <> "" Then
                    ' A date in dd/mm/yyyy form becomes "mm/yy"; a value with fewer than three "/"
                    ' parts throws.
                    Dim ExpiryFormat() As String = ProdNode.Attributes("ExpiryDate").Value.Split("/")
                    ExpiryCheck = ExpiryFormat(1) & "/" & Microsoft.VisualBasic.Right(ExpiryFormat(2), 2)
                End If

                ErrorSeq = "22"

                Dim TextItems As New System.Text.StringBuilder
                ' Only the product name is cut to its width; rate, quantity and amount longer than
                ' their padding push the later columns right.
                TextItems.Append(Left(ProdNode.Attributes("ProductFullName").Value.PadRight(18), 18) + " ")
                TextItems.Append(ProdNode.Attributes("Rate").Value.PadLeft(7) + " ")
                TextItems.Append(ProdNode.Attributes("Quantity").Value.PadLeft(4) & " ")
                TextItems.Append(ProdNode.Attributes("Amount").Value.PadLeft(8))

                srWriter.WriteLine(TextItems.ToString)

                ErrorSeq = "23"

                If ProdNode.Attributes("TaxSymbol").Value <> "" Then
                    ' Only the first Tax value seen for each tax symbol is kept; repeats and empty
                    ' symbols are skipped.
                    If Not TaxTable.ContainsKey(ProdNode.Attributes("TaxSymbol").Value) Then
                        TaxTable.Add(ProdNode.Attributes("TaxSymbol").Value, ProdNode.Attributes("Tax").Value)
                    End If
                End If
                ErrorSeq = "24"

                ProPDiscount = ProPDiscount + ProdNode.Attributes("PDiscountAmt").Value

                ' The per-line difference from MRP, e.g. MRP 100 × quantity 2 − transaction amount
                ' 180 = 20, is added to TLMRPDiscount.
                ProMRPDiscount = (ProdNode.Attributes("MRP").Value * ProdNode.Attributes("Quantity").Value) - (ProdNode.Attributes("TransactionAmount").Value)
                TLMRPDiscount = TLMRPDiscount + ProMRPDiscount
            Next
            ErrorSeq = "25"

            itemRowFooter = Fennoren.Web.Util4BillPrint.BillPrintHelper.GetBillItemFooter(Print_StoreCode, Con)
            If itemRowFooter <> "" Then
                srWriter.WriteLine(itemRowFooter)
            End If
            srWriter.WriteLine()
            srWriter.WriteLine("Thank you ! Do visit again")
            ErrorSeq = "26"
            'Last Table
            For i = 1 To compSpace
                srWriter.Write("-")
            Next i

            srWriter.WriteLine()

            ErrorSeq = "27"

            'Before the addition of amount function, updating the DiscountAmount into a variable called BillDiscount.
            BillDiscount = Format(Format(Val(BillNode.Attributes("DiscountAmount").Value), "FIXED") - Format(ProPDiscount, "FIXED"), "FIXED")
            ' BillDiscount is the header discount minus the summed line discounts, e.g. 50 − 30 =
            ' 20. When it is zero, the Grand Total is printed directly as TotalAmount minus the
            ' absolute credit, e.g. 500 − 40 = 460.00.
            If BillDiscount <> 0 Then
                srWriter.WriteLine("Total Amount : ".PadLeft(33) & Format(TotalAmount, "FIXED").PadLeft(7))
            Else
                srWriter.WriteLine("Grand Total  : ".PadLeft(33) & Format(TotalAmount - Math.Abs(CreditAmount), "FIXED").PadLeft(7))
            End If

            If CreditAmount <> 0 Then
                srWriter.WriteLine("Credit Amt   : ".PadLeft(33) & Format(CreditAmount, "FIXED").PadLeft(7))
            End If

            ErrorSeq = "28"

            If BillDiscount <> 0 Then
                ' The discount line appears only for a non-zero header discount. If line discounts
                ' alone make BillDiscount non-zero, the subtotal and Grand Total print without it.
                If Val(BillNode.Attributes("DiscountAmount").Value) <> 0 Then
                    srWriter.WriteLine("Discount     : ".PadLeft(27) & CStr(BillDiscount).PadLeft(13))
                End If
                srWriter.Write("".PadLeft(18))
                For i = 1 To 14
                    srWriter.Write("-")
                Next i
                srWriter.WriteLine()
                ' With total 500, credit −40, header discount 50 and line discounts 30, this
                ' prints 500 − 40 − 50 + 30 = 440.00.
                srWriter.WriteLine("Grand Total  : ".PadLeft(35) & Format(TotalAmount - Math.Abs(CreditAmount) - Math.Abs(Val(BillNode.Attributes("DiscountAmount").Value)) + Math.Abs(ProPDiscount), "FIXED").PadLeft(10))
            End If

            ErrorSeq = "29"

            ' 18 spaces and 22 dashes fill exactly compSpace characters.
            srWriter.Write("".PadLeft(18))
            For i = 1 To 22
                srWriter.Write("-")
            Next i

            ErrorSeq = "30"

            ' Overwrites "30" at once, so any failure from here to step "31" is reported as
            ' "TotalProdDiscount".
            ErrorSeq = "TotalProdDiscount"

            srWriter.WriteLine()

            ' Tendered and balance values are printed exactly as stored in the bill header, with
            ' no formatting.
            srWriter.WriteLine(("Amount tender : " & BillNode.Attributes("AmountTendered").Value).PadRight(compSpace))
            srWriter.WriteLine(("Balance       : " & BillNode.Attributes("BalancePaid").Value).PadRight(compSpace))
            srWriter.WriteLine()

            srWriter.WriteLine("Payment Details".PadRight(compSpace))
            srWriter.WriteLine()

            ErrorSeq = "31"
            ' The payment table and the command are disposed at the end of their Using blocks, but
            ' the shared connection stays open for the terms writer.
            Using dtPayment As New DataTable
                Using PaymentCmd As DbCommand = Con.CreateCommand
                    With PaymentCmd
                        Using da As DbDataAdapter = Fennoren.Web.Help.Helper.GetDataAdapter
                            .CommandText = "ssp_BillPayments4Print"
                            .CommandType = CommandType.StoredProcedure
                            .Parameters.Add(Factory.CreateParameter(Con, "BDate", Print_TransactionDate))
                            .Parameters.Add(Factory.CreateParameter(Con, "BSeries", Print_TransactionSeries))
                            .Parameters.Add(Factory.CreateParameter(Con, "BNumber", Print_TransactionNumber))
                            .Parameters.Add(Factory.CreateParameter(Con, "SCode", Print_StoreCode))
                            da.SelectCommand = PaymentCmd
                            da.Fill(dtPayment)
                        End Using
                    End With
                End Using

                Dim iCountTotalRows, iCount As Integer
                iCountTotalRows = dtPayment.Rows.Count
                For iCount = 0 To dtPayment.Rows.Count - 1
                    ' Each payment becomes one line, e.g. "CASH      :460.00", with the mode
                    ' padded to 10 before the colon.
                    srWriter.WriteLine((dtPayment.Rows(iCount)("PaymentMode").PadRight(10) & ":") & Format(dtPayment.Rows(iCount)("Amount"), "FIXED").PadRight(compSpace))
                Next
            End Using

            ErrorSeq = "32"

            ' Appends the terms to the same writer before it is closed, passing the test-print
            ' font style or an empty string.
            Fennoren.Web.Help2.Helper2.TermsAndConditions(srWriter, FontStyle, Print_StoreCode, Print_StoreCode, compSpace)
            ErrorSeq = "33"
            ' Closing here and again in Finally is harmless, because a second Close on these
            ' streams has no effect.
            srWriter.Close()
            fs.Close()
        Catch ex As Exception
            ' The step marker is appended, e.g. a failure while reading payments ends in ": 31".
            PrintResult = Helper.FormatErrorMessage(ex, ErrorMsgFormat.Detailed) & " - Error For Selratix : " & ErrorSeq
        Finally
            ' Every print, a failed one too, releases its file and connection.
            If srWriter IsNot Nothing Then srWriter.Close()
            If fs IsNot Nothing Then fs.Close()
            If Con IsNot Nothing Then Con.Close()
        End Try
        ' "1" on success; otherwise the formatted exception text.
        Return PrintResult
    End Function
    Property StoreCode() As Integer Implements Fennoren.Shopaid.Interfaces.IBillPrint.StoreCode
        Get
            Return Print_StoreCode
        End Get
        Set(ByVal value As Integer)
            Print_StoreCode = value
        End Set
    End Property
    Property TerminalNumber() As Integer Implements Fennoren.Shopaid.Interfaces.IBillPrint.TerminalNumber
        Get
            Return Print_TerminalNumber
        End Get
        Set(ByVal value As Integer)
            Print_TerminalNumber = value
        End Set
    End Property
    Property TransactionDate() As Date Implements Fennoren.Shopaid.Interfaces.IBillPrint.TransactionDate
        Get
            Return Print_TransactionDate
        End Get
        Set(ByVal value As Date)
            Print_TransactionDate = value
        End Set
    End Property
    Property TransactionNumber() As Integer Implements Fennoren.Shopaid.Interfaces.IBillPrint.TransactionNumber
        Get
            Return Print_TransactionNumber
        End Get
        Set(ByVal value As Integer)
            Print_TransactionNumber = value
        End Set
    End Property
    Property TransactionSeries() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.TransactionSeries
        Get
            Return Print_TransactionSeries
        End Get
        Set(ByVal value As String)
            Print_TransactionSeries = value
        End Set
    End Property
    ''' <summary>
    ''' CreatePrint rewrites this value to "InvoiceCopy", "TAX INVOICE" or "TestPrint", so reading
    ''' it after a print does not return what the caller set.
    ''' </summary>
    Property Type() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.Type
        Get
            Return Print_Type
        End Get
        Set(ByVal value As String)
            Print_Type = value
        End Set
    End Property
    ''' <summary>
    ''' CreatePrint creates this folder if it does not exist.
    ''' </summary>
    Property FilePath() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.FilePath
        Get
            Return Print_FilePath
        End Get
        Set(ByVal value As String)
            Print_FilePath = value
        End Set
    End Property
    Property Mode() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.Mode
        Get
            Return Print_Mode
        End Get
        Set(ByVal value As String)
            Print_Mode = value
        End Set
    End Property
End Class
