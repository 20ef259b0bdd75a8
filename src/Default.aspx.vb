' On each page load, gets a bill-print formatter by name from the factory, sets one transaction's
' store, terminal, date, number, series, path, mode and type, and then calls CreatePrint.
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Web.BillPrint
Public Class WebForm1
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim frmt As IBillPrint = BillFormatFactory.PlugFormat("GalveLia")
        frmt.StoreCode = 2
        frmt.TerminalNumber = 1
        frmt.TransactionDate = CDate("2014-11-28 00:00:00.000")
        frmt.TransactionNumber = 85
        frmt.TransactionSeries = "SC"
        frmt.FilePath = "D:\Projects\Web\Shared\eshopaid\shopaid\billpages\bills\Wonder\1"
        frmt.Mode = ""
        frmt.Type = "BillCopy"

        ' This call comes after every property above has been set.
        frmt.CreatePrint()
    End Sub

End Class
