Namespace Shopaid.Interfaces
    ''' <summary>
    ''' A bill format: set the bill's store, date, series, number, Type and FilePath, then
    ''' CreatePrint writes the bill's text into FilePath.
    ''' </summary>
    Public Interface IBillPrint
        Property StoreCode() As Integer
        Property TerminalNumber() As Integer
        Property TransactionDate() As Date
        Property TransactionNumber() As Integer
        Property TransactionSeries() As String
        Property Type() As String
        Property FilePath() As String
        Property Mode() As String
        Function CreatePrint() As Object
    End Interface
End Namespace
