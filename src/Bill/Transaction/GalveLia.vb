' Builds a fixed-width plain-text receipt for one stored bill and writes it to a .txt file named
' after the bill. Callers set the store, date, series, number, type and file path properties, then
' call CreatePrint. CreatePrint opens the connection and loads the bill header, detail and payment
' XML, the store details and, when the bill has a customer, the customer details. It then writes
' the store block, heading, bill and customer lines, item table, totals, payments and an optional
' cutter command, in that order. It returns "1" on success or an error string naming the failed
' stage.
Imports Fennoren.Web.Help.Helper
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Web.Util4BillPrint.BillPrintHelper
Imports Fennoren.Web.Bill.BillHelper
Imports System.IO
Imports System.Xml

Namespace Bill.Transaction
''' <summary>
''' One receipt layout behind IBillPrint. An instance keeps the bill key from the moment its
''' properties are set until CreatePrint reads it, and CreatePrint reuses the same connection and
''' command fields on every call.
''' </summary>
Public Class GalveLia

    Implements IBillPrint

    ''' <summary>
    ''' Backing fields for the IBillPrint properties. CreatePrint reads the store code, date, series
    ''' and number as the bill key, and also reads the type and file path, so these must be set
    ''' before it runs.
    ''' </summary>
    Private Print_StoreCode As Integer
    Private Print_TerminalNumber As Integer
    Private Print_TransactionDate As System.DateTime
    Private Print_TransactionNumber As Integer
    Private Print_TransactionSeries As String
    Private Print_Type As String
    Private Print_FilePath As String
    Private Print_Mode As String

    ''' <summary>
    ''' Each print resets it to "1", which it stays on success. A failure replaces it with the
    ''' error text, so callers must test for "1" rather than catch exceptions.
    ''' </summary>
    Private PrintResult As String = "1"
    ''' <summary>
    ''' Set and opened by CreatePrint and closed in its Finally block. Cmd is created only for the
    ''' loyalty points query.
    ''' </summary>
    Private Con As System.Data.Common.DbConnection
    Private Cmd As System.Data.Common.DbCommand

    ''' <summary>
    ''' Produces the receipt file as a side effect and reports the outcome through PrintResult
    ''' rather than by throwing.
    ''' </summary>
    Public Function CreatePrint() As Object Implements Fennoren.Shopaid.Interfaces.IBillPrint.CreatePrint
        Dim xmlString, billNo As String
        Dim customerCode As String = ""
        Dim xmlDoc As XmlDocument
        Dim bHeader As XmlNode
        Dim bDetail As XmlDocument
        Dim xmlStringDetail As String
        Dim xmlStringPayment As String
        Dim pRow As XmlNode
        Dim paymentnode As Object
        Dim pList, paymentList As XmlNodeList
        Dim fw As StreamWriter = Nothing
        Dim fs As FileStream = Nothing
        Dim FileName, sText, sPhone, sTin As String
        Dim STitle1 As String = ""
        Dim sb As System.Text.StringBuilder
        Dim custCode As Integer
        Dim paramkey As String = ""
        Dim paramHash As System.Collections.Hashtable
        ' The paper width in characters. Centring, the dash rules and the Left truncations
        ' all depend on it.
        Dim paperWidth As Integer = 44
        Dim billCustnode As XmlNode
        Dim point As Object
        Dim storeNode As XmlNode
        Dim storeDoc As XmlDocument
        Dim paymentDoc As XmlDocument
        Dim strBillHeadingTitle As String = ""
        Dim customerXMLSTR As String
        Dim xmlDocCust As XmlDocument
        Dim dblCareDiscountAmount As Double = 0.0
        Dim intCount As Integer
        Dim setBillDiscountStatus As Boolean = False
        Dim dblGrossAmount As Double
        Dim strResult As String


        PrintResult = "1"
        Try
            ' paramkey names the current stage. The Catch block appends it to the error text, so
            ' each later assignment changes which stage a failure is blamed on.
            paramkey = "FilePath"
            If Not Directory.Exists(Print_FilePath) Then
                Directory.CreateDirectory(Print_FilePath)
            End If
            ' The connection is opened before the three bill helpers and the option lookups, which
            ' all receive this same Con.
            Con = Fennoren.Web.Help.Helper.GetConnection
            If Con.State <> ConnectionState.Open Then Con.Open()
            ' The same key (date, series, number, store) is passed to the header, detail and
            ' payment helpers, so all three describe the same bill.
            paramHash = New System.Collections.Hashtable
            paramHash.Add("bDate", Print_TransactionDate)
            paramHash.Add("bSeries", Print_TransactionSeries)
            paramHash.Add("bNumber", Print_TransactionNumber)
            paramHash.Add("SCode", Print_StoreCode)

            paramkey = "BillNo"
            ' The series and number are joined with no separator, so series "A" and number 125
            ' give "A125", which also becomes the file name.
            billNo = Print_TransactionSeries & Print_TransactionNumber

            paramkey = "Header"
            xmlString = GetBillCopyHeader4Print(Con, paramHash, 2)

            paramkey = "Detail"
            xmlStringDetail = GetBillCopyDetail4Print(Con, paramHash, 2)

            paramkey = "Payment"
            xmlStringPayment = GetBillCopyPayment4Print(Con, paramHash, 2)

            ' paramkey is still "Payment" here, so an XML parse failure or a customer lookup
            ' failure is reported under that stage.
            xmlDoc = New XmlDocument
            xmlDoc.LoadXml(xmlString)
            bDetail = New XmlDocument
            bDetail.LoadXml(xmlStringDetail)
            paymentDoc = New XmlDocument
            paymentDoc.LoadXml(xmlStringPayment)

            bHeader = xmlDoc.DocumentElement.SelectSingleNode("//BillInfo/BillHeader")
            customerCode = bHeader.Attributes("CustomerCode").Value
            ' Customer details are fetched only for a non-empty, non-zero code. Otherwise
            ' billCustnode stays Nothing, which later forces custCode to 0.
            If customerCode <> "" AndAlso customerCode <> 0 Then
                customerXMLSTR = GetResult4StoredProcedure("ssp_GetCustomerDetails4PrintOut", customerCode)
                ' The stored procedure returns either XML with this root marker or message text.
                ' Anything without the marker is raised as an error, together with the procedure
                ' name.
                If customerXMLSTR.Contains("<CustomerDetails>") Then
                    xmlDocCust = New XmlDocument
                    xmlDocCust.LoadXml(customerXMLSTR)
                Else
                    Throw New ApplicationException(customerXMLSTR & " - ssp_GetCustomerDetails4PrintOut")
                End If
                billCustnode = xmlDocCust.DocumentElement.SelectSingleNode("//CustomerDetails/Customer")
            End If

            pList = bDetail.DocumentElement.SelectNodes("//BillInfo/Product[@PDiscountAmt>0]")
            If pList.Count > 0 Then
                setBillDiscountStatus = True
            End If
            ' pList is reassigned here to every product row, replacing the discounted-only list
            ' selected just above.
            pList = bDetail.DocumentElement.SelectNodes("//BillInfo/Product")
            paymentList = paymentDoc.DocumentElement.SelectNodes("//PaymentDetails/Payments")

            paramkey = "FileName"
            FileName = Print_FilePath & "\" & billNo & ".txt"
            ' FileMode.Create replaces any earlier file with the same bill number, so reprinting a
            ' bill overwrites its previous text.
            fs = New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.Write)
            fw = New StreamWriter(fs)
            ' Store details use the same marker test as the customer lookup. A missing
            ' "<StoreDetails>" aborts the print before any store text is written.
            strResult = GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", Print_StoreCode)
            If strResult.Contains("<StoreDetails>") Then
                storeDoc = New XmlDocument
                storeDoc.LoadXml(strResult)
                storeNode = storeDoc.DocumentElement.SelectSingleNode("//StoreDetails/Store")
            Else
                Throw New ApplicationException(strResult & " - ssp_GetStoreDetails4PrintOut")
            End If

            paramkey = "StoreBrandName"
            ' The brand name is used when present. Otherwise the client name from setup is printed
            ' as the title.
            If Not storeNode.Attributes("StoreBrandName").Value Is Nothing AndAlso _
                storeNode.Attributes("StoreBrandName").Value <> String.Empty Then
                STitle1 = storeNode.Attributes("StoreBrandName").Value
            Else
                STitle1 = Fennoren.Shopaid.Data4Sql.Setup.GetClientName(Con)
            End If
            ' The title is centred by left padding to half the width plus half the text length.
            ' For a 9-character title, 22 + 4.5 = 26.5 rounds to 26, giving 17 leading spaces.
            fw.WriteLine(Trim(STitle1).PadLeft(paperWidth / 2 + STitle1.Length / 2))

            paramkey = "Address"
            sb = New System.Text.StringBuilder
            If Not storeNode.Attributes("Address1").Value Is Nothing AndAlso storeNode.Attributes("Address1").Value <> "" Then
                fw.WriteLine(Trim(storeNode.Attributes("Address1").Value).PadLeft(paperWidth / 2 + storeNode.Attributes("Address1").Value.Length / 2))
            End If
            If Not storeNode.Attributes("Address2").Value Is Nothing AndAlso storeNode.Attributes("Address2").Value <> "" Then
                fw.WriteLine(Trim(storeNode.Attributes("Address2").Value).PadLeft(paperWidth / 2 + storeNode.Attributes("Address2").Value.Length / 2))
            End If
            If Not storeNode.Attributes("Address3").Value Is Nothing AndAlso storeNode.Attributes("Address3").Value <> "" Then

                fw.WriteLine(Trim(storeNode.Attributes("Address3").Value).PadLeft(paperWidth / 2 + storeNode.Attributes("Address3").Value.Length / 2))
            End If
            sb = New System.Text.StringBuilder

            paramkey = "City"
            ' The city name is added only when the City code is non-zero, and the pin code follows
            ' after one space. The line is written even when both parts are absent.
            If Not storeNode.Attributes("City").Value Is Nothing AndAlso storeNode.Attributes("City").Value <> 0 Then
                sb.Append(storeNode.Attributes("CityName").Value)
            End If
            If Not storeNode.Attributes("Pincode").Value Is Nothing AndAlso storeNode.Attributes("Pincode").Value <> "" Then
                sb.Append(" " & storeNode.Attributes("Pincode").Value)
            End If
            fw.WriteLine(Trim(sb.ToString).PadLeft(paperWidth / 2 + sb.Length / 2))

            paramkey = "PH: "
            If Not storeNode.Attributes("LandLine").Value Is Nothing AndAlso storeNode.Attributes("LandLine").Value <> "" Then
                sPhone = "PH: " & storeNode.Attributes("LandLine").Value
                fw.WriteLine(Trim(sPhone).PadLeft(paperWidth / 2 + sPhone.Length / 2))
            End If
            If Not storeNode.Attributes("TINNumber").Value Is Nothing AndAlso storeNode.Attributes("TINNumber").Value <> "" Then
                sTin = "TinNo: " & storeNode.Attributes("TINNumber").Value
                fw.WriteLine(Trim(sTin).PadLeft(paperWidth / 2 + sTin.Length / 2))
            End If

            ' The heading comes from the "BillItemHeader" store option and defaults to "INVOICE"
            ' when that option is empty.
            strBillHeadingTitle = GetOptionValue4ParamKey("BillItemHeader", Print_StoreCode, Con, Nothing)
            If strBillHeadingTitle = "" Then
                strBillHeadingTitle = "INVOICE"
            End If

            ' Only the "BillCopy" type adds the suffix, so "invoice" becomes "INVOICE COPY" here
            ' and plain "INVOICE" for any other type.
            If Print_Type = "BillCopy" Then
                strBillHeadingTitle = strBillHeadingTitle.ToUpper & " COPY"
            Else
                strBillHeadingTitle = strBillHeadingTitle.ToUpper
            End If

            fw.WriteLine(Trim(strBillHeadingTitle).PadLeft(paperWidth / 2 + strBillHeadingTitle.Length / 2))

            sb = New System.Text.StringBuilder
            ' The bill number is padded to 6 characters and the date/time block to 16. This makes
            ' the line at least 12 + 6 + 3 + 16 = 37 characters, and a longer number pushes the
            ' date right.
            sb.Append("No        : " & billNo.PadRight(6) & "   " & ("Dt : " & CDate(bHeader.Attributes("BillDate1").Value).ToString("dd-MM-yy") & " " & bHeader.Attributes("BillTime").Value).PadLeft(16))
            If Not bHeader.Attributes("SalesmanName").Value Is Nothing And bHeader.Attributes("SalesmanName").Value <> "" Then
                sb.Append(vbCrLf & "Salesman  : " & bHeader.Attributes("SalesmanName").Value.PadRight(10))
            End If
            fw.WriteLine(sb.ToString)

            paramkey = "CustomerName"
            ' custCode is non-zero only when the customer lookup ran and returned a code. It gates
            ' the mobile line and the points query.
            If Not billCustnode Is Nothing Then
                custCode = Val(billCustnode.Attributes("CustomerCode").Value)
            Else
                custCode = 0
            End If

            If Not bHeader.Attributes("CustomerName").Value Is Nothing AndAlso bHeader.Attributes("CustomerName").Value <> "" Then
                ' Left(..., paperWidth) truncates long names at 44 characters instead of wrapping
                ' them.
                fw.WriteLine(Left(RTrim("Name      : " & bHeader.Attributes("CustomerName").Value), paperWidth))
            End If

            sb = New System.Text.StringBuilder

            If custCode <> 0 Then
                If Not billCustnode.Attributes("CAMobile").Value Is Nothing AndAlso billCustnode.Attributes("CAMobile").Value <> "" Then
                    fw.WriteLine(Left(RTrim("Mobile No : " & billCustnode.Attributes("CAMobile").Value), paperWidth))
                End If
                ' Any failure in the points query is caught and ignored. point stays Nothing, the
                ' points line is skipped, and the receipt continues.
                Try
                    Cmd = Factory.CreateCommand(Con)
                    Cmd.Connection = Con
                    Cmd.CommandType = CommandType.Text
                    ' ExecuteScalar returns the first column of the first row, or Nothing when no
                    ' row matches. ISNULL turns a null value into 0.
                    Cmd.CommandText = "SELECT ISNULL(ValueAvailable,0) AS AvailablePoint FROM CLPCardTrans WHERE BillCustomerCode = @BillCustomerCode"
                    Dim custParam As System.Data.Common.DbParameter = Cmd.CreateParameter()
                    custParam.ParameterName = "@BillCustomerCode"
                    custParam.Value = custCode
                    Cmd.Parameters.Add(custParam)
                    point = Cmd.ExecuteScalar
                Catch ex As Exception
                Finally
                    If Not Cmd Is Nothing Then Cmd.Dispose()
                End Try
            End If

            ' A full-width rule of 44 dashes, repeated around the item table and totals.
            For spPoint As Integer = 1 To paperWidth
                fw.Write("-")
            Next
            fw.WriteLine()
            ' The column widths 14+1+5+1+7+1+6+1+8 add up to the 44-character paper width.
            sText = sText & "Description".PadRight(14) & " "
            sText = sText & "Qty".PadLeft(5) & " "
            sText = sText & "Rate".PadLeft(7) & " "
            sText = sText & "Disc%".PadLeft(6) & " "
            sText = sText & "Amount".PadLeft(8)
            fw.WriteLine(sText)
            For spPoint As Integer = 1 To paperWidth
                fw.Write("-")
            Next
            fw.WriteLine()
            ' Each product row uses widths 13+1+5+1+8+1+6+1+8, which also total 44. Here the rate
            ' is the MRP attribute padded to 8.
            For Each pRow In pList
                intCount = intCount + 1
                dblCareDiscountAmount = Val(pRow.Attributes("PDiscountAmt").Value)

                ' Only rows with a positive quantity add to the printed Total. Rows with zero or
                ' negative quantity still print but are left out of it.
                If Val(pRow.Attributes("Quantity").Value) > 0 Then
                    dblGrossAmount = dblGrossAmount + pRow.Attributes("Amount").Value
                End If

                sb = New System.Text.StringBuilder
                ' Padding to 14 and then taking 13 characters keeps every name exactly 13 wide,
                ' truncating longer names.
                sb.Append(Left(pRow.Attributes("ProductName").Value.PadRight(14), 13) & " ")
                sb.Append(pRow.Attributes("Quantity").Value.PadLeft(5) & " ")
                sb.Append(pRow.Attributes("MRP").Value.PadLeft(8) & " ")
                sb.Append(FormatNumber(pRow.Attributes("PDiscountPer").Value, 2, , , TriState.False).PadLeft(6) & " ")
                sb.Append(FormatNumber(pRow.Attributes("Amount").Value, 2, , , TriState.False).PadLeft(8))

                fw.WriteLine(sb.ToString)
            Next
            For spPoint As Integer = 1 To paperWidth
                fw.Write("-")
            Next
            fw.WriteLine()

            sb = New System.Text.StringBuilder
            ' The item count comes from the header's TotalItems attribute, not from counting the
            ' product rows.
            sb.Append("Items : " & bHeader.Attributes("TotalItems").Value & "               Total : " & FormatNumber(dblGrossAmount, 2, , , TriState.False).PadLeft(12))
            fw.WriteLine(sb.ToString)

            For spPoint As Integer = 1 To paperWidth
                fw.Write("-")
            Next
            fw.WriteLine()

            ' Summary lines right-align a 32-character label and a 12-character value, filling the
            ' 44-character width. Each optional line prints only when its value is non-zero.
            If Not bHeader.Attributes("DiscountAmount").Value Is Nothing AndAlso Val(bHeader.Attributes("DiscountAmount").Value) <> 0 Then
                fw.WriteLine(("       Discount : ".PadLeft(32) & bHeader.Attributes("DiscountAmount").Value.PadLeft(12)))
            End If
            If Not bHeader.Attributes("ROD").Value Is Nothing AndAlso bHeader.Attributes("ROD").Value <> 0 Then
                fw.WriteLine(("            ROD : ".PadLeft(32) & bHeader.Attributes("ROD").Value.PadLeft(12)))
            End If
            ' Amount Received is always printed, using the header's BillAmount as given, with no
            ' formatting.
            fw.WriteLine(("Amount Received : ".PadLeft(32) & bHeader.Attributes("BillAmount").Value.PadLeft(12)))
            If Not bHeader.Attributes("BalancePaid").Value Is Nothing AndAlso bHeader.Attributes("BalancePaid").Value <> 0 Then
                fw.WriteLine(("  Balance Given : ".PadLeft(32) & bHeader.Attributes("BalancePaid").Value.PadLeft(12)))
            End If
            ' Points print only when the lookup returned a non-zero value, converted through Val.
            If Not point Is Nothing AndAlso point <> 0 Then
                fw.WriteLine(("     Avail.Points : ".PadLeft(32) & Val(point).ToString.PadLeft(12)))
            End If
            paramkey = "Payment Details"
            fw.WriteLine(Left(RTrim("Payment Details"), paperWidth))
            ' Only the modes "Cash", "Credit", "CreditCard" and "Points" produce a line. Payments
            ' in any other mode are skipped silently.
            For Each paymentnode In paymentList
                If paymentnode.Attributes("PaymentMode").Value = "Cash" Then
                    fw.WriteLine(("       Cash : ".PadLeft(32) & FormatNumber(paymentnode.Attributes("Amount").Value, 2, , , TriState.False).PadLeft(12)))
                End If
                If paymentnode.Attributes("PaymentMode").Value = "Credit" Then
                    fw.WriteLine(("     Credit : ".PadLeft(32) & FormatNumber(paymentnode.Attributes("Amount").Value, 2, , , TriState.False).PadLeft(12)))
                End If
                If paymentnode.Attributes("PaymentMode").Value = "CreditCard" Then
                    fw.WriteLine(("Credit Card : ".PadLeft(32) & FormatNumber(paymentnode.Attributes("Amount").Value, 2, , , TriState.False).PadLeft(12)))
                End If
                If paymentnode.Attributes("PaymentMode").Value = "Points" Then
                    fw.WriteLine(("     Points : ".PadLeft(32) & FormatNumber(paymentnode.Attributes("Amount").Value, 2, , , TriState.False).PadLeft(12)))
                End If
            Next
            paramkey = "Total Savings"
            ' The savings message repeats the header DiscountAmount and is shown under the same
            ' non-zero condition as the Discount line.
            If Not bHeader.Attributes("DiscountAmount").Value Is Nothing AndAlso bHeader.Attributes("DiscountAmount").Value <> 0 Then
                fw.WriteLine(Left(RTrim("Today You have saved Rs." & bHeader.Attributes("DiscountAmount").Value), paperWidth))
            End If

            ' Five empty lines separate the last text from the optional cutter command.
            For ctr As Integer = 1 To 5
                fw.WriteLine("")
            Next

            paramkey = "Auto Cutter"
            ' The cutter sequence is written only when store option (2, 88) equals 1.
            If GetOptionValue(2, 88, Print_StoreCode, Con, Nothing) = 1 Then
                fw.WriteLine(Chr(27) & Chr(105)) 'This is for Auto cutter
            End If
            ' Closing the writer before the stream flushes its buffered text to the file. Finally
            ' disposes both again on every path.
            fw.Close()
            fs.Close()
        Catch ex As Exception
            ' The error text combines the formatted exception with the last paramkey, for example
            ' "... - Error For GalveLia : FileName".
            PrintResult = FormatErrorMessage(ex, 2) & " - Error For GalveLia : " & paramkey
        Finally

            ' Cleanup runs on success and failure alike, so a partly written file is released and
            ' the connection is closed.
            If Not fw Is Nothing Then
                fw.Dispose()
            End If
            If Not fs Is Nothing Then
                fs.Dispose()
            End If
            If Not Con Is Nothing Then
                Con.Close()
            End If

        End Try
        ' Returns "1" or the error string. No exception escapes CreatePrint.
        Return PrintResult
    End Function
#Region "Implement Methods Region"

#Region "Add implementation option item here Using Right click  -->Edit-->Formatting-->Implement Methods "

    ''' <summary>
    ''' This property and those after it only store or return their backing field, without
    ''' validation.
    ''' </summary>
    Public Property StoreCode() As Integer Implements Fennoren.Shopaid.Interfaces.IBillPrint.StoreCode
        Get
            Return Print_StoreCode
        End Get
        Set(ByVal value As Integer)
            Print_StoreCode = value
        End Set
    End Property

    Public Property TerminalNumber() As Integer Implements Fennoren.Shopaid.Interfaces.IBillPrint.TerminalNumber
        Get
            Return Print_TerminalNumber
        End Get
        Set(ByVal value As Integer)
            Print_TerminalNumber = value
        End Set
    End Property

    Public Property TransactionDate() As Date Implements Fennoren.Shopaid.Interfaces.IBillPrint.TransactionDate
        Get
            Return Print_TransactionDate
        End Get
        Set(ByVal value As Date)
            Print_TransactionDate = value
        End Set
    End Property

    Public Property TransactionNumber() As Integer Implements Fennoren.Shopaid.Interfaces.IBillPrint.TransactionNumber
        Get
            Return Print_TransactionNumber
        End Get
        Set(ByVal value As Integer)
            Print_TransactionNumber = value
        End Set
    End Property

    Public Property TransactionSeries() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.TransactionSeries
        Get
            Return Print_TransactionSeries
        End Get
        Set(ByVal value As String)
            Print_TransactionSeries = value
        End Set
    End Property

    Public Property Type() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.Type
        Get
            Return Print_Type
        End Get
        Set(ByVal value As String)
            Print_Type = value
        End Set
    End Property
#End Region

#Region "Auto Generated..."

    Public Property FilePath() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.FilePath
        Get
            Return Print_FilePath
        End Get
        Set(ByVal value As String)
            Print_FilePath = value
        End Set
    End Property

    ''' <summary>
    ''' Mode is stored for the interface, while CreatePrint chooses the layout only by Type.
    ''' </summary>
    Public Property Mode() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.Mode
        Get
            Return Print_Mode
        End Get
        Set(ByVal value As String)
            Print_Mode = value
        End Set
    End Property

#End Region

#End Region


End Class
End Namespace
