Imports Fennoren.Shopaid.Interfaces

Namespace Web.BillPrint
    Public Class BillFormatFactory

        ''' <summary>
        ''' Returns a new instance of the bill format class of that name in Fennoren.Bill.Transaction.
        ''' </summary>
        Public Shared Function PlugFormat(ByVal formatName As String) As IBillPrint
            Return CType(Activator.CreateInstance(System.Type.GetType("Fennoren.Bill.Transaction." & formatName, True)), IBillPrint)
        End Function

    End Class
End Namespace
