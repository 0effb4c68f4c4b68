' Produces a fixed-width text bill for one sale, laid out for a dot-matrix printer, and writes it
' to a .txt file named after the bill's series and number. CreatePrint reads the bill key from the
' Print_ fields set through the IISPrint properties and opens a connection. It loads page-layout
' counts through PrintFeedLines and store options, then pulls the header and product lines as XML
' from the bill helpers. Product lines are sorted by name, totalled per purchase tax rate into a
' DataTable, and written between a store and customer header and a tax summary and footer. The
' result is "1" on success or the message of the exception that stopped the print.
Imports Fennoren.Web.Util4ISPrint
Imports Fennoren.Shopaid
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Shopaid.Data4Sql
Imports Fennoren.Web.Help
Imports System.Xml
Imports System.Web
Imports System.Text
Imports System.IO
Imports System.Collections.Generic

Partial Public Class Vellelia
    Inherits System.Web.UI.Page
    Implements IISPrint

    ''' <summary>
    ''' Bill key and output settings; the IISPrint properties below only read and write these, and
    ''' CreatePrint uses them directly, so all must be set before it runs.
    ''' </summary>
    Private Print_StoreCode As Integer
    Private Print_TerminalNumber As Integer
    Private Print_TransactionDate As Date
    Private Print_TransactionNumber As Integer
    Private Print_TransactionSeries As String
    Private Print_Type As String
    Private Print_FilePath As String
    Private Print_Mode As String
    Private PrintResult As String = "1"
    Dim Con As Common.DbConnection
    Dim ParentFolderName As String
    Dim ParamTable As Hashtable
    ''' <summary>
    ''' The four counts filled by PrintFeedLines come through Val, so non-numeric option text gives
    ''' 0; NoofLines is set in CreatePrint as the product rows per page.
    ''' </summary>
    Dim ForwardFeedLen, ReverseFeedLen, BottomLines, TopLines, NoofLines As Integer
    ''' <summary>
    ''' Hold the most recent option records looked up by PrintFeedLines; each lookup overwrites
    ''' them.
    ''' </summary>
    Dim OPMS As Option4Store
    Dim OPM As OptionParameter

    ''' <summary>
    ''' Prints one bill through the format object the factory returns for "Vellelia", setting the
    ''' bill key and output folder first, as CreatePrint requires.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        Dim PrintObject As IISPrint = ISFormatFactory.PlugFormat("Vellelia")

        PrintObject.StoreCode = 2
        PrintObject.TerminalNumber = 1
        ' The string is converted implicitly to Date when assigned.
        PrintObject.TransactionDate = "2017-06-09 00:00:00.000"
        PrintObject.TransactionNumber = 118
        PrintObject.TransactionSeries = "IS"
        PrintObject.FilePath = "D:\Projects\Web\Shared\eshopaid\shopaid\billpages\bills\Wonder\1"
        ' This second assignment replaces the first, so the file goes to the physical folder that
        ' Server.MapPath("") resolves for the current request.
        PrintObject.FilePath = Server.MapPath("")
        PrintObject.Mode = ""
        PrintObject.CreatePrint()
    End Sub

    ''' <summary>
    ''' The local PrintResult declared next shadows the field, and only the local is returned: "1"
    ''' when the file is fully written, otherwise the exception message.
    ''' </summary>
    Public Function CreatePrint() As Object Implements IISPrint.CreatePrint

        Dim PrintResult As String = "1"
        Dim ShopName As String = ""
        Dim TransRow As DataRow()
        Dim sArrayDate() As String
        Dim ExpiryDate As String = ""
        Dim BillKey As Hashtable
        Dim nl As XmlNodeList
        Dim n As XmlNode
        Dim sw As StreamWriter = Nothing
        Dim strFilePath, strBillno As String
        Dim fs As FileStream = Nothing
        Dim strData As String
        Dim xml1 As System.Xml.XmlDocument
        Dim szDash As Integer
        Dim sb As StringBuilder
        Dim Print_Line4Product As String
        ' Width of every dash rule, matching the 100 characters of the product header built below.
        Dim MargeLen As Integer = 100
        Dim AddStr As String
        Dim xml2 As New Xml.XmlDocument
        Dim TransRowNoTaxExmt As DataRow
        Dim oStr As Store
        ' Local connection shadowing the field; this is the one opened here and closed in Finally.
        Dim Con As Common.DbConnection = Nothing
        Dim l, m As Integer
        Try
            BillKey = New Hashtable()


            Con = Helper.GetConnection()


            If Not Con.State = ConnectionState.Open Then Con.Open()

            ' Print_Type is rewritten in place: "Bill" becomes "Cash Invoice", and any other
            ' value, including an empty one, becomes "Cash Invoice Copy".
            If Print_Type = "Bill" Then
                Print_Type = "Cash Invoice"
            Else
                Print_Type = "Cash Invoice Copy"
            End If
            ' Decimal places for quantities and amounts passed to the detail helper; "2" is used
            ' when the store has no value.
            Dim GloPrecision4Qty As String = Helper.GetOptionValue4ParamKey("Precision4Quantity", Print_StoreCode, Con, Nothing)
            If GloPrecision4Qty Is Nothing Then GloPrecision4Qty = "2"
            Dim GloPrecision As String = Helper.GetOptionValue4ParamKey("Precision", Print_StoreCode, Con, Nothing)
            If GloPrecision Is Nothing Then GloPrecision = "2"
            ' Must run before the product loop, which uses ForwardFeedLen and BottomLines.
            PrintFeedLines(Con)
            ' Rows per page; the option text is converted implicitly to Integer.
            NoofLines = Helper.GetOptionValue4ParamKey("LinesPerPage4TO", Print_StoreCode, Con, Nothing)
            BillKey = New Hashtable()
            ' Both helpers get the same four-part key: bill date, series, number and store code.
            BillKey.Add("BDate", Print_TransactionDate)
            BillKey.Add("BSeries", Print_TransactionSeries)
            BillKey.Add("BNumber", Print_TransactionNumber)
            BillKey.Add("SCode", Print_StoreCode)
            strData = ISBillHelper.GetBillCopyHeader4Print(Con, BillKey)
            BillKey = New Hashtable()
            BillKey.Add("BDate", Print_TransactionDate)
            BillKey.Add("BSeries", Print_TransactionSeries)
            BillKey.Add("BNumber", Print_TransactionNumber)
            BillKey.Add("SCode", Print_StoreCode)
            strBillno = ISBillHelper.GetBillCopyDetail4Print(Con, BillKey, GloPrecision, GloPrecision4Qty)
            '' Sort the XML by ProductName

            Dim xDoc1 As XDocument = XDocument.Parse(strBillno)
            ' Adding xDoc1.Root to a new document copies it because it already has a parent;
            ' RemoveNodes empties the copy so the original children can be added back ordered by
            ' their ProductName attribute. A child without that attribute throws, and the message
            ' becomes the result.
            Dim SortedByProdName As New XDocument
            SortedByProdName.Add(xDoc1.Root)
            SortedByProdName.Root.RemoveNodes()
            SortedByProdName.Root.Add(From element In xDoc1.Root.Elements()
                                      Order By element.Attribute("ProductName").Value
                                          Select element)

            xml1 = New System.Xml.XmlDocument
            xml1.LoadXml(strData)

            xml2 = New XmlDocument
            xml2.LoadXml(SortedByProdName.ToString())

            ' The bill number is printed and used as the file name: series IS and number 118 give
            ' IS118 and IS118.txt.
            strBillno = Trim(Print_TransactionSeries) + Trim(Print_TransactionNumber)

            ' Header values come from this single BillHeader node; products come from the sorted
            ' document, so both product loops below see them in name order.
            n = xml1.DocumentElement.SelectSingleNode("//BillInfo/BillHeader")
            nl = xml2.DocumentElement.SelectNodes("//BillInfo/Product")

            ' One row per distinct PurchaseTax value. TaxAmount holds tax net of CESS and Total
            ' holds the full tax, so a line with tax 10 and CESS 2 adds 8 to TaxAmount, 2 to CESS
            ' and 10 to Total.
            Dim TaxrateTable As New DataTable
            TaxrateTable.Columns.Add(New DataColumn("TaxRate", System.Type.GetType("System.String")))
            TaxrateTable.Columns.Add(New DataColumn("InwardQty", System.Type.GetType("System.Int32")))
            TaxrateTable.Columns.Add(New DataColumn("PurchaseValue", System.Type.GetType("System.Decimal")))
            TaxrateTable.Columns.Add(New DataColumn("TaxAmount", System.Type.GetType("System.Decimal")))
            TaxrateTable.Columns.Add(New DataColumn("CESS", System.Type.GetType("System.Decimal")))
            TaxrateTable.Columns.Add(New DataColumn("Total", System.Type.GetType("System.Decimal")))
            TaxrateTable.Columns.Add(New DataColumn("TaxRateWithSym", System.Type.GetType("System.String")))
            For Each node1 As XmlNode In nl
                ' Finds the running row for this rate; the rate text is placed between quotes in
                ' the filter expression.
                TransRow = TaxrateTable.Select("TaxRate='" & node1.Attributes("PurchaseTax").Value & "'")
                If TransRow.Length > 0 Then
                    For Each row As DataRow In TransRow
                        With row
                            ' Adds this product to the existing rate row; two products at the same
                            ' rate with quantities 2 and 3 leave InwardQty at 5.
                            .Item(1) += Val(node1.Attributes("Quantity").Value)
                            .Item(2) += Val(node1.Attributes("GrossAmount").Value)
                            .Item(3) += Val(node1.Attributes("TaxAmount").Value) - Val(node1.Attributes("CESS").Value)
                            .Item(4) += Val(node1.Attributes("CESS").Value)
                            .Item(5) += Val(node1.Attributes("TaxAmount").Value)
                        End With
                    Next
                Else
                    ' The first product at a rate starts its row; TaxRateWithSym stores the rate
                    ' followed by the tax symbol in brackets.
                    TransRowNoTaxExmt = TaxrateTable.NewRow()
                    TransRowNoTaxExmt(0) = node1.Attributes("PurchaseTax").Value
                    TransRowNoTaxExmt(1) = Val(node1.Attributes("Quantity").Value)
                    TransRowNoTaxExmt(2) = Val(node1.Attributes("GrossAmount").Value)
                    TransRowNoTaxExmt(3) = Val(node1.Attributes("TaxAmount").Value) - Val(node1.Attributes("CESS").Value)
                    TransRowNoTaxExmt(4) = Val(node1.Attributes("CESS").Value)
                    TransRowNoTaxExmt(5) = Val(node1.Attributes("TaxAmount").Value)
                    TransRowNoTaxExmt(6) = node1.Attributes("PurchaseTax").Value & "(" & node1.Attributes("TaxSymbol").Value & ")"
                    TaxrateTable.Rows.Add(TransRowNoTaxExmt)
                End If
                TaxrateTable.AcceptChanges()
            Next
            ' FileMode.Create replaces any earlier file for the same bill; the folder must already
            ' exist, or the open throws.
            strFilePath = Print_FilePath & "\" & strBillno & ".txt"
            fs = New FileStream(strFilePath, FileMode.Create, FileAccess.Write)
            sw = New StreamWriter(fs)
            sw.WriteLine(ControlChars.CrLf)
            oStr = New Store("StoreCode=" & Print_StoreCode, Con)

            ' Falls back to the client name from setup when the store has no brand name.
            If oStr.StoreBrandName = "" OrElse oStr.StoreBrandName Is DBNull.Value Then
                ShopName = Setup.GetClientName(Con)
            Else
                ShopName = oStr.StoreBrandName
            End If

            ' ESC G and ESC W 1 switch on double-strike and double-width, which stay on until the
            ' end of the second address line. PadLeft(20 + length / 2) centres the text; the half
            ' is a Double rounded to even, so a 10-character name gets 15 leading spaces.
            sw.WriteLine(Chr(27) & "G" & Chr(27) & "W" & "1" & ShopName.PadLeft(20 + ShopName.Length / 2))
            sw.WriteLine("")
            sb = New StringBuilder
            If Not oStr.Address1 = "" Then sb.Append(oStr.Address1)
            If Not oStr.Address2 = "" Then sb.Append("," & oStr.Address2 & ",")
            sw.WriteLine(sb.ToString.PadLeft(20 + sb.ToString.Length / 2))
            sb.Remove(0, sb.Length)

            sb = New StringBuilder
            If Not oStr.Address3 = "" Then sb.Append(oStr.Address3)
            ' A City code of 0 means no city, so the name lookup is skipped.
            If Not oStr.City = 0 Then
                Dim objCity As New City("CityCode=" & oStr.City, Con)
                sb.Append("," & objCity.CityName)
            End If
            If Not oStr.Pincode = "" Then sb.Append("-" & oStr.Pincode)
            ' ESC W 0 and ESC H close the wide and double-strike modes opened for the shop name.
            sw.WriteLine(sb.ToString.PadLeft(20 + sb.ToString.Length / 2) & Chr(27) & "W" & "0" & Chr(27) & "H" & "")
            sb.Remove(0, sb.Length)

            ' DL and TIN lines print only when the store has those numbers.
            If Not oStr.DLNumber = "" Then sw.WriteLine(("DL Number : " & oStr.DLNumber).PadLeft(50 + oStr.DLNumber.Length / 2))
            If Not oStr.TINNumber = "" Then sw.WriteLine(("TIN NUMBER : " & oStr.TINNumber).PadLeft(50 + oStr.TINNumber.Length / 2))
            sw.WriteLine("FORM 8 H".PadLeft(45) & ControlChars.CrLf)

            ' Left columns are cut to 40 characters and padded to 50, so date and time start at
            ' position 51 whatever the label length.
            sw.WriteLine(Left("Bill No      :" & strBillno, 40).PadRight(50) & "Date  :" & n.Attributes("BillDate").Value)
            sw.WriteLine(Left("Customer Name:" & n.Attributes("CustomerName").Value, 40).PadRight(50) & "Time  :" & n.Attributes("BillTime").Value)

            ' A non-empty CustomerCode is loaded as a Store record to print its DL number, TIN and
            ' address; otherwise only empty labels and two blank lines are written.
            If Not n.Attributes("CustomerCode").Value = "" Then
                Dim oCust As New Store("StoreCode=" & n.Attributes("CustomerCode").Value, Con)
                sw.WriteLine(Left("DL No        :" & oCust.DLNumber, 50).PadRight(50) & Left("TIN NO:" & oCust.TINNumber, 30))
                sw.WriteLine(Left("Address      :" & oCust.Address1, 50).PadRight(50) & Left("User  :" & n.Attributes("UserName").Value, 30))
                sw.WriteLine(Left("              " & oCust.Address2 & "," & oCust.Address3, 80))
                ' City and pincode choose one of three endings: city-pincode, city alone or
                ' pincode alone; with neither, no line is written.
                If Not oCust.City = 0 And Not oCust.Pincode = "" Then
                    sw.WriteLine(Left("              " & New City("CityCode=" & oCust.City, Con).CityName & "-" & oCust.Pincode, 80))
                ElseIf Not oCust.City = 0 And oCust.Pincode = "" Then
                    sw.WriteLine(Left("              " & New City("CityCode=" & oCust.City, Con).CityName, 80))
                ElseIf oCust.City = 0 And Not oCust.Pincode = "" Then
                    sw.WriteLine(Left("              " & oCust.Pincode, 80))
                End If

            Else
                sw.WriteLine(Left("DL No        :", 40).PadRight(50) & Left("TIN NO:", 30))
                sw.WriteLine(Left("Address      :", 40).PadRight(50) & Left("User  :" & n.Attributes("UserName").Value, 30))
                sw.Write(ControlChars.CrLf & ControlChars.CrLf)
            End If
            For szDash = 1 To MargeLen
                sw.Write("-")
            Next szDash

            ' Header widths add up to 100, the same as the dash rules; product rows use matching
            ' widths, but PadLeft and PadRight never cut, so a longer value pushes later columns
            ' right.
            Print_Line4Product = vbCrLf
            Print_Line4Product += "ProductName".PadRight(25) & ""
            Print_Line4Product += "Mfr".PadRight(4) & ""
            Print_Line4Product += "Batch".PadRight(7) & ""
            Print_Line4Product += "Exp".PadRight(6) & ""
            Print_Line4Product += "Price".PadLeft(8) & ""
            Print_Line4Product += "Qty".PadLeft(5) & ""
            Print_Line4Product += "SUnit".PadLeft(6) & ""
            Print_Line4Product += "MRP".PadLeft(7) & " "
            Print_Line4Product += "Tax".PadRight(10) & ""
            Print_Line4Product += "Rate".PadLeft(6) & ""
            Print_Line4Product += "Amount".PadLeft(8) & " "
            Print_Line4Product += "SubLoc".PadRight(6)

            sw.WriteLine(Print_Line4Product)
            For szDash = 1 To MargeLen
                sw.Write("-")
            Next szDash

            ' ExtraLinecnt counts product rows written; Pagecounter counts rows on the current
            ' page and is reset at each break.
            Dim ExtraLinecnt, Pagecounter As Integer

            sw.Write(vbCrLf)
            Pagecounter = 0
            ExtraLinecnt = 0
            For Each node1 As XmlNode In nl
                ' The expiry value is split on slashes, and the second part is kept with the last
                ' two characters of the third; fewer than three parts throws. An empty value
                ' prints blank.
                If Not node1.Attributes("ExpiryDate").Value = "" Then
                    sArrayDate = node1.Attributes("ExpiryDate").Value.Split("/")
                    ExpiryDate = sArrayDate(1) & "/" & Strings.Right(sArrayDate(2), 2)
                Else
                    ExpiryDate = ""
                End If
                sb = New StringBuilder
                sb.Append(Left(node1.Attributes("ProductName").Value.PadRight(25), 25))
                sb.Append(Left(node1.Attributes("ManufacturerCode").Value, 3).PadRight(4))
                sb.Append(Left(node1.Attributes("BatchDescription").Value.PadRight(7), 7))

                sb.Append(ExpiryDate.PadRight(6))
                ' Prices are printed per sale unit with Format "Fixed" (two decimals): purchase
                ' price 120 with SaleUnit 10 prints 12.00.
                sb.Append(Format((Val(node1.Attributes("PurchasePrice").Value) / Val(node1.Attributes("SaleUnit").Value)), "FIXED").PadLeft(8))

                ' QuantityNew is printed as the helper returned it, without conversion.
                sb.Append((node1.Attributes("QuantityNew").Value).PadLeft(5) & " ")
                sb.Append(Left(node1.Attributes("SaleUnit").Value.PadLeft(5), 5))
                sb.Append(Format((Val(node1.Attributes("MRPPrice").Value) / Val(node1.Attributes("SaleUnit").Value)), "FIXED").PadLeft(7) & " ")
                sb.Append(Left((node1.Attributes("PurchaseTax").Value.PadRight(9)), 9))
                sb.Append(Format((Val(node1.Attributes("Price").Value) / Val(node1.Attributes("SaleUnit").Value)), "FIXED").PadLeft(7))
                sb.Append((node1.Attributes("Amount").Value.PadLeft(8)) & " ")
                sb.Append(node1.Attributes("SubLocation").Value.PadRight(4))
                sw.WriteLine(sb.ToString)
                ' ExtraLinecnt is 0 only on the first row and positive after that, so a page break
                ' happens whenever Pagecounter reaches NoofLines on any later row. The check runs
                ' after the row is written. With NoofLines 3, the breaks come after rows 4 and 7:
                ' the first page holds one more row than the later pages.
                If Pagecounter = NoofLines And ExtraLinecnt <> 0 Then
                    sw.WriteLine()
                    sw.WriteLine("Continued...".PadLeft(62))
                    ' After "Continued...", ForwardFeedLen + 8 blank lines move to the next page;
                    ' with a feed of 4, that is 12 lines.
                    For l = 1 To ForwardFeedLen + 8
                        sw.WriteLine()
                    Next
                    Pagecounter = 0
                End If
                ExtraLinecnt += 1
                Pagecounter += 1

            Next
            ' With at least one product row and a positive NoofLines, the ratio is above 0, so
            ' BottomLines blank lines follow the products.
            If (ExtraLinecnt / NoofLines) > 0 Then
                For l = 1 To BottomLines
                    sw.WriteLine()
                Next l
            End If

            ' Blank lines fill out the last page: with 20 rows per page, 7 products leave 13, 45
            ' products leave 20 - 5 = 15, and an exact multiple such as 40 still adds 1.
            If nl.Count <= NoofLines Then
                l = NoofLines - nl.Count
            ElseIf Not nl.Count Mod NoofLines = 0 Then
                l = NoofLines - nl.Count Mod NoofLines
            Else : l = 1
            End If
            If l > 0 Then
                For m = 1 To l
                    sw.WriteLine()
                Next m
            End If

            For szDash = 1 To MargeLen
                sw.Write("-")
            Next szDash

            ' Item count is cut to 5 characters, quantity to 6 and right-aligned in 34, and bill
            ' amount to 15 and right-aligned in 38.
            sw.WriteLine(vbCrLf & "Total  " & " No of items:" & Strings.Left(n.Attributes("TotalItems").Value, 5) & Strings.Left(n.Attributes("TotalQuantity").Value, 6).PadLeft(34) & Strings.Left(n.Attributes("BillAmount").Value, 15).PadLeft(38))
            For szDash = 1 To MargeLen
                sw.Write("-")
            Next szDash
            Print_Line4Product = vbCrLf + "Tax Rate".PadRight(15)
            Print_Line4Product += "Inward Qty".PadRight(15)
            Print_Line4Product += "Purchase Value".PadRight(20)
            Print_Line4Product += "Tax Amount".PadRight(19)
            Print_Line4Product += "CESS".PadRight(19)
            Print_Line4Product += "Total"
            sw.WriteLine(Print_Line4Product)
            For szDash = 1 To MargeLen
                sw.Write("-")
            Next szDash
            sw.Write(vbCrLf)
            ' Summary rows come in the order rates first appeared among the sorted products; the
            ' printed total is recomputed from the three amounts, so 100 + 8 + 2 prints 110.00.
            For Each row As DataRow In TaxrateTable.Rows
                sb = New StringBuilder
                ' Rate text is cut to 14 characters and padded to 15, so the quantity column
                ' always starts at position 16.
                sb.Append(Strings.Left(row("TaxRate").ToString, 14).PadRight(15))
                sb.Append(row("InwardQty").ToString.PadLeft(10))
                sb.Append(Format(Val(row("PurchaseValue")), "FIXED").PadLeft(19))
                sb.Append(Format(Val(row("TaxAmount")), "FIXED").PadLeft(16))
                sb.Append(Format(Val(row("CESS")), "FIXED").PadLeft(13))
                sb.Append(Format(Val(row("PurchaseValue")) + Val(row("TaxAmount")) + Val(row("CESS")), "FIXED").PadLeft(20))
                sw.WriteLine(sb.ToString)
            Next
            For szDash = 1 To MargeLen
                sw.Write("-")
            Next szDash
            ' The bill amount follows a bold label, and the helper spells the same amount in words
            ' on the next line.
            sw.WriteLine(vbCrLf & Chr(27) & "G" & "Total Amount" & " : " & Chr(27) & "H" & n.Attributes("BillAmount").Value)
            sw.WriteLine("             " & ":" & Helper.AmountInWords(n.Attributes("BillAmount").Value))
            sw.Write(ControlChars.CrLf & ControlChars.CrLf)
            sw.WriteLine("For VELLELIA PHARMA".PadLeft(89) & ControlChars.CrLf & ControlChars.CrLf)
            sw.WriteLine("Goods received in good conditions" & "Signature".PadLeft(56))
            sw.WriteLine("Remarks : " & ControlChars.CrLf & ControlChars.CrLf)
            sw.Write(Chr(27) & "G" & "DECLARATION:" & Chr(27) & "H")
            sw.WriteLine("Certified that goods sold were purchased from a Registered VAT dealer within")
            sw.WriteLine("the state and tax was paid on MRP under KVAT Act 2003 as subsequently amended and the actual")
            sw.WriteLine("amount tax paid by the First seller on MRP is only recouped.It is also certified that our")
            sw.WriteLine("registration under KVAT Act 2003 is not subject to any suspension/cancellation and it is")
            sw.WriteLine("valid as on the date of this bill.")

            ' ForwardFeedLen line breaks after the declaration advance the paper past the bill;
            ' nothing is added when the count is 0 or less.
            If ForwardFeedLen > 0 Then
                AddStr = ""
                For l = 1 To ForwardFeedLen

                    AddStr += ControlChars.CrLf
                Next
                sw.Write(AddStr)
            End If
            ' Closing the writer also closes the stream beneath it; the repeated Close calls in
            ' Finally then have no effect.
            sw.Close()
            fs.Close()

        Catch ex As Exception
            ' Failures become the return value instead of being thrown, so callers tell success by
            ' comparing the result with "1".
            PrintResult = ex.Message

        Finally
            ' The file and the connection are closed whether the print ends or fails.
            If Not sw Is Nothing Then sw.Close()
            If Not fs Is Nothing Then fs.Close()
            If Not Con Is Nothing Then Con.Close()
        End Try


        Return PrintResult
    End Function

    ''' <summary>
    ''' Loads four layout counts for the store. Each count comes from the store-specific option in
    ''' group 2 with its parameter ID and, only when that record is missing, from the global
    ''' parameter with the paired key. Any other exception reaches the outer handler, which throws
    ''' it on to CreatePrint.
    ''' </summary>
    Public Sub PrintFeedLines(ByVal Con As Common.DbConnection)
        Try
            ' Pairs used: 62 with ReverseFeed, 74 with LinesTopSkip, 75 with LinesBottomSkip and
            ' 61 with ForwardFeed.
            Try
                OPMS = New Option4Store("OptionGroupID=2 AND ParameterID=62 AND StoreCode=" & Print_StoreCode, Con)
                ReverseFeedLen = Val(OPMS.StoreSpecificValue)
            Catch ex As Option4StoreNotFoundException
                OPM = New OptionParameter("ParameterKey = 'ReverseFeed'", Con)
                ReverseFeedLen = Val(OPM.ParameterValue)
            End Try
            Try
                OPMS = New Option4Store("OptionGroupID=2 AND ParameterID=74 AND StoreCode=" & Print_StoreCode, Con)
                TopLines = Val(OPMS.StoreSpecificValue)
            Catch ex As Option4StoreNotFoundException
                OPM = New OptionParameter("ParameterKey = 'LinesTopSkip'", Con)
                TopLines = Val(OPM.ParameterValue)
            End Try

            Try
                OPMS = New Option4Store("OptionGroupID=2 AND ParameterID=75 AND StoreCode=" & Print_StoreCode, Con)
                BottomLines = Val(OPMS.StoreSpecificValue)
            Catch ex As Option4StoreNotFoundException
                OPM = New OptionParameter("ParameterKey = 'LinesBottomSkip'", Con)
                BottomLines = Val(OPM.ParameterValue)
            End Try
            Try
                OPMS = New Option4Store("OptionGroupID=2 AND ParameterID=61 AND StoreCode=" & Print_StoreCode, Con)
                ForwardFeedLen = Val(OPMS.StoreSpecificValue)
            Catch ex As Option4StoreNotFoundException
                OPM = New OptionParameter("ParameterKey = 'ForwardFeed'", Con)
                ForwardFeedLen = Val(OPM.ParameterValue)
            End Try
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#Region "IISPrint Members"

    ''' <summary>
    ''' These properties only store and return the Print_ fields, so values set here apply to the
    ''' next CreatePrint call.
    ''' </summary>
    Public Property StoreCode() As Integer Implements Fennoren.Shopaid.Interfaces.IISPrint.StoreCode
        Get
            Return Print_StoreCode
        End Get
        Set(ByVal value As Integer)
            Print_StoreCode = value
        End Set
    End Property

    Public Property TerminalNumber() As Integer Implements Fennoren.Shopaid.Interfaces.IISPrint.TerminalNumber
        Get
            Return Print_TerminalNumber
        End Get
        Set(ByVal value As Integer)
            Print_TerminalNumber = value
        End Set
    End Property

    Public Property TransactionDate() As Date Implements Fennoren.Shopaid.Interfaces.IISPrint.TransactionDate
        Get
            Return Print_TransactionDate
        End Get
        Set(ByVal value As Date)
            Print_TransactionDate = value
        End Set
    End Property

    Public Property TransactionNumber() As Integer Implements Fennoren.Shopaid.Interfaces.IISPrint.TransactionNumber
        Get
            Return Print_TransactionNumber
        End Get
        Set(ByVal value As Integer)
            Print_TransactionNumber = value
        End Set
    End Property

    Public Property TransactionSeries() As String Implements Fennoren.Shopaid.Interfaces.IISPrint.TransactionSeries
        Get
            Return Print_TransactionSeries
        End Get
        Set(ByVal value As String)
            Print_TransactionSeries = value
        End Set
    End Property

    ''' <summary>
    ''' CreatePrint only tells "Bill" apart from other values, and it overwrites this value with the
    ''' printed title.
    ''' </summary>
    Public Property Type() As String Implements Fennoren.Shopaid.Interfaces.IISPrint.Type
        Get
            Return Print_Type
        End Get
        Set(ByVal value As String)
            Print_Type = value
        End Set
    End Property

    ''' <summary>
    ''' Folder for the output file; CreatePrint adds a backslash, the bill number and .txt.
    ''' </summary>
    Public Property FilePath() As String Implements Fennoren.Shopaid.Interfaces.IISPrint.FilePath
        Get
            Return Print_FilePath
        End Get
        Set(ByVal value As String)
            Print_FilePath = value
        End Set
    End Property

    Public Property Mode() As String Implements Fennoren.Shopaid.Interfaces.IISPrint.Mode
        Get
            Return Print_Mode
        End Get
        Set(ByVal value As String)
            Print_Mode = value
        End Set
    End Property


#End Region
End Class
