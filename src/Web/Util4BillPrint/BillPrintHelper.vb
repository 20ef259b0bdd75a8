Imports System.Data.Common
Imports Fennoren.Web.Help

Namespace Web.Util4BillPrint
    ''' <summary>
    ''' Reads a store's options from StoreOptions.
    ''' </summary>
    Public Class BillPrintHelper

        ''' <summary>
        ''' The store's option of that group and number as a number, 0 when the store has none.
        ''' </summary>
        Public Shared Function GetOptionValue(ByVal optionGroup As Integer, ByVal optionNumber As Integer, ByVal storeCode As Integer, ByVal con As DbConnection, Optional ByVal trans As DbTransaction = Nothing) As Integer
            Return Val(Helper.ExecuteScalar(con, "SELECT OptionValue FROM StoreOptions WHERE OptionGroup = @OptionGroup AND OptionNumber = @OptionNumber AND StoreCode = @StoreCode",
                New Hashtable From {{"OptionGroup", optionGroup}, {"OptionNumber", optionNumber}, {"StoreCode", storeCode}}, trans))
        End Function

        ''' <summary>
        ''' The store's option of that key, "" when the store has none.
        ''' </summary>
        Public Shared Function GetOptionValue4ParamKey(ByVal paramKey As String, ByVal storeCode As Integer, ByVal con As DbConnection, Optional ByVal trans As DbTransaction = Nothing) As String
            Return "" & Helper.ExecuteScalar(con, "SELECT OptionValue FROM StoreOptions WHERE ParamKey = @ParamKey AND StoreCode = @StoreCode",
                New Hashtable From {{"ParamKey", paramKey}, {"StoreCode", storeCode}}, trans)
        End Function

    End Class
End Namespace
