Imports System.Data.Common
Imports Fennoren.Web.Help

Namespace Shopaid.Data4Sql
    Public Class Setup

        ''' <summary>
        ''' The client's name, from Client.
        ''' </summary>
        Public Shared Function GetClientName(ByVal con As DbConnection) As String
            ' Takes the ClientName of the first row the query returns, with an empty Hashtable
            ' because the query has no parameters.
            Return CStr(Helper.ExecuteScalar(con, "SELECT ClientName FROM Client", New Hashtable))
        End Function

    End Class
End Namespace
