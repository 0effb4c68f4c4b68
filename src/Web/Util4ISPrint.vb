Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Shopaid.Data4Sql

Namespace Global.Fennoren.Web.Util4ISPrint

    Public Class ISFormatFactory

        ''' <summary>A new print format: the IISPrint class of that name among the loaded assemblies.</summary>
        Public Shared Function PlugFormat(ByVal FormatName As String) As IISPrint
            ' Only assemblies already loaded into the AppDomain are searched, and the first match
            ' is returned.
            For Each Asm As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                For Each FormatType As Type In Asm.GetTypes()
                    ' The match is on the simple type name, not the namespace-qualified name.
                    ' CreateInstance needs a public parameterless constructor.
                    If FormatType.Name = FormatName AndAlso GetType(IISPrint).IsAssignableFrom(FormatType) Then
                        Return Activator.CreateInstance(FormatType)
                    End If
                Next
            Next
            ' Reached only when no loaded type both has this name and implements IISPrint.
            Throw New ArgumentException("No print format named " & FormatName)
        End Function

    End Class

    ''' <summary>
    ''' Reads an internal sales bill for its print. The hash holds the bill's key: BDate, BSeries,
    ''' BNumber and SCode.
    ''' </summary>
    Public Class ISBillHelper

        Private Const BillKey As String = " WHERE h.BillDate = @p0 AND h.BillSeries = @p1 AND h.BillNumber = @p2 AND h.StoreCode = @p3"

        ''' <summary>&lt;BillInfo&gt;&lt;BillHeader .../&gt;&lt;/BillInfo&gt;, with no BillHeader when there is no such bill.</summary>
        Public Shared Function GetBillCopyHeader4Print(ByVal Con As Common.DbConnection, ByVal Key As Hashtable) As String
            ' The LEFT JOINs keep a bill with no detail lines or no customer: it gives TotalItems
            ' 0, totals 0 and CustomerName "". GROUP BY h.BillID gives one row for each bill. A
            ' line with gross 100, tax 12 and CESS 0 adds "112.00" to BillAmount.
            Return BillInfo("BillHeader", ShopQuery.Fill(Con,
                "SELECT strftime('%d/%m/%Y', h.BillDate) AS BillDate, h.BillTime, IFNULL(h.CustomerCode, '') AS CustomerCode," &
                " IFNULL(c.StoreName, '') AS CustomerName, h.UserName, COUNT(d.BillID) AS TotalItems," &
                " IFNULL(SUM(d.Quantity), 0) AS TotalQuantity, printf('%.2f', IFNULL(SUM(d.GrossAmount + d.TaxAmount + d.CESS), 0)) AS BillAmount" &
                " FROM ISBillHeader h LEFT JOIN Store c ON c.StoreCode = h.CustomerCode LEFT JOIN ISBillDetail d ON d.BillID = h.BillID" &
                BillKey & " GROUP BY h.BillID", KeyValues(Key)))
        End Function

        ''' <summary>&lt;BillInfo&gt; with one Product a bill line; QuantityNew and Amount to the precisions given.</summary>
        Public Shared Function GetBillCopyDetail4Print(ByVal Con As Common.DbConnection, ByVal Key As Hashtable,
                                                       ByVal Precision As String, ByVal Precision4Qty As String) As String
            ' The key fills @p0 to @p3, so the quantity precision becomes @p4 and the amount
            ' precision @p5. Swapping these two Adds would swap the precisions.
            Dim Values As New List(Of Object)(KeyValues(Key))
            Values.Add(Precision4Qty)
            Values.Add(Precision)
            ' The format is built inside SQL: '%.' || '2' || 'f' gives '%.2f', so a quantity of 5
            ' prints "5.00". Here TaxAmount already includes CESS, and the lines come in
            ' LineNumber order.
            Return BillInfo("Product", ShopQuery.Fill(Con,
                "SELECT d.ProductName, d.ManufacturerCode, d.BatchDescription, IFNULL(strftime('%d/%m/%Y', d.ExpiryDate), '') AS ExpiryDate," &
                " d.PurchasePrice, d.MRPPrice, d.Price, d.SaleUnit, d.Quantity, printf('%.' || @p4 || 'f', d.Quantity) AS QuantityNew," &
                " d.GrossAmount, d.TaxAmount + d.CESS AS TaxAmount, d.CESS, d.PurchaseTax, d.TaxSymbol," &
                " printf('%.' || @p5 || 'f', d.GrossAmount + d.TaxAmount + d.CESS) AS Amount, d.SubLocation" &
                " FROM ISBillDetail d JOIN ISBillHeader h ON h.BillID = d.BillID" & BillKey & " ORDER BY d.LineNumber", Values.ToArray()))
        End Function

        Private Shared Function KeyValues(ByVal Key As Hashtable) As Object()
            ' The date is turned into yyyy-MM-dd text to match the stored BillDate. The order must
            ' follow @p0 to @p3 in BillKey.
            Return {Format(Key("BDate"), "yyyy-MM-dd"), Key("BSeries"), Key("BNumber"), Key("SCode")}
        End Function

        ''' <summary>One element a row, its columns as attributes; NULL gives "".</summary>
        Private Shared Function BillInfo(ByVal ElementName As String, ByVal Table As DataTable) As String
            ' The root is always written, so a query with no rows gives just an empty BillInfo
            ' element.
            Dim Info As New XElement("BillInfo")
            For Each Row As DataRow In Table.Rows
                Dim Element As New XElement(ElementName)
                For Each Column As DataColumn In Table.Columns
                    ' Convert.ToString turns DBNull into "". The invariant culture keeps "." as
                    ' the decimal point whatever the server's culture. Each column name must be a
                    ' valid XML name.
                    Element.SetAttributeValue(Column.ColumnName, Convert.ToString(Row(Column), Globalization.CultureInfo.InvariantCulture))
                Next
                Info.Add(Element)
            Next
            Return Info.ToString()
        End Function

    End Class

End Namespace
