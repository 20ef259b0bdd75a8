Imports System.Data.Common
Imports Fennoren.Web.Help

Namespace Web.Bill
    ''' <summary>
    ''' Reads one bill as XML. The entries bDate, bSeries, bNumber and SCode of paramHash pick it.
    ''' </summary>
    Public Class BillHelper

        Private Const BillKey As String = " WHERE StoreCode = @SCode AND BillDate = @bDate AND BillSeries = @bSeries AND BillNumber = @bNumber"

        ''' <summary>
        ''' &lt;BillInfo&gt;&lt;BillHeader .../&gt;&lt;/BillInfo&gt;, or Nothing when there is no such bill.
        ''' </summary>
        Public Shared Function GetBillCopyHeader4Print(ByVal con As DbConnection, ByVal paramHash As Hashtable, ByVal printType As Integer) As String
            Return Helper.ExecuteScalar(con, "SELECT xmlelement(name ""BillInfo"", xmlelement(name ""BillHeader"", xmlattributes(" &
                "b.CustomerCode AS ""CustomerCode"", b.BillDate AS ""BillDate1"", b.BillTime AS ""BillTime"", b.SalesmanName AS ""SalesmanName"", " &
                "coalesce(c.CustomerName, '') AS ""CustomerName"", b.TotalItems AS ""TotalItems"", b.DiscountAmount AS ""DiscountAmount"", " &
                "b.ROD AS ""ROD"", b.BillAmount AS ""BillAmount"", b.BalancePaid AS ""BalancePaid"")))::text " &
                "FROM (SELECT * FROM Bills" & BillKey & ") b LEFT JOIN Customers c ON c.CustomerCode = b.CustomerCode", paramHash)
        End Function

        ''' <summary>
        ''' &lt;BillInfo&gt; with a Product element a line, in line order.
        ''' </summary>
        Public Shared Function GetBillCopyDetail4Print(ByVal con As DbConnection, ByVal paramHash As Hashtable, ByVal printType As Integer) As String
            Return Helper.ExecuteScalar(con, "SELECT xmlelement(name ""BillInfo"", xmlagg(xmlelement(name ""Product"", xmlattributes(" &
                "ProductName AS ""ProductName"", Quantity AS ""Quantity"", MRP AS ""MRP"", PDiscountPer AS ""PDiscountPer"", " &
                "PDiscountAmt AS ""PDiscountAmt"", Amount AS ""Amount"")) ORDER BY LineNo))::text FROM BillLines" & BillKey, paramHash)
        End Function

        ''' <summary>
        ''' &lt;PaymentDetails&gt; with a Payments element a payment.
        ''' </summary>
        Public Shared Function GetBillCopyPayment4Print(ByVal con As DbConnection, ByVal paramHash As Hashtable, ByVal printType As Integer) As String
            Return Helper.ExecuteScalar(con, "SELECT xmlelement(name ""PaymentDetails"", xmlagg(xmlelement(name ""Payments"", xmlattributes(" &
                "PaymentMode AS ""PaymentMode"", Amount AS ""Amount"")) ORDER BY PaymentNo))::text FROM BillPayments" & BillKey, paramHash)
        End Function

    End Class
End Namespace
