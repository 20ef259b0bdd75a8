Imports System.IO
Imports Fennoren.Web.BillPrint
Imports Xunit

''' <summary>
''' Prints bills of 28-11-2014, series T, through BillFormatFactory.PlugFormat("GalveLia"), in the
''' database that start.sh sets up. Each test first replaces the rows of its own store, and prints
''' through one instance.
''' </summary>
Public Class GalveLiaTests

    ''' <summary>
    ''' Folder handed to the format as FilePath. Print reads the bill back from it as a file named
    ''' from the series and the number, so number 1 gives T1.txt.
    ''' </summary>
    Private ReadOnly FilePath As String = Path.Combine(Path.GetTempPath(), "fennoren-bills")
    ''' <summary>
    ''' xUnit makes a new test class instance for each test, so each test gets its own GalveLia
    ''' instance. GetType with True throws if Fennoren.Bill.Transaction.GalveLia cannot be found.
    ''' </summary>
    Private ReadOnly Frmt As Fennoren.Shopaid.Interfaces.IBillPrint = BillFormatFactory.PlugFormat("GalveLia")

    ''' <summary>
    ''' Clears the store's rows in five tables, then runs the test's own sql in the same command. A
    ''' rerun therefore starts from the same rows instead of adding duplicates.
    ''' </summary>
    Private Shared Sub Execute(ByVal storeCode As Integer, ByVal sql As String)
        Using con = Fennoren.Web.Help.Helper.GetConnection()
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = "DELETE FROM Stores WHERE StoreCode = @StoreCode; DELETE FROM StoreOptions WHERE StoreCode = @StoreCode;
                    DELETE FROM Bills WHERE StoreCode = @StoreCode; DELETE FROM BillLines WHERE StoreCode = @StoreCode;
                    DELETE FROM BillPayments WHERE StoreCode = @StoreCode; " & sql
                Dim param = cmd.CreateParameter()
                param.ParameterName = "@StoreCode"
                param.Value = storeCode
                cmd.Parameters.Add(param)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Only the properties the format reads for a bill are set; TerminalNumber and Mode keep
    ''' whatever they held. text is filled only when CreatePrint returns "1".
    ''' </summary>
    Private Function Print(ByVal storeCode As Integer, ByVal number As Integer, ByVal type As String, ByRef text As String) As Object
        Frmt.StoreCode = storeCode
        ' The VB date literal is month/day/year, so this is 28 November 2014, the same as
        ' '2014-11-28' in the inserted rows.
        Frmt.TransactionDate = #11/28/2014#
        Frmt.TransactionSeries = "T"
        Frmt.TransactionNumber = number
        Frmt.FilePath = FilePath
        Frmt.Type = type
        ' CreatePrint returns "1" on success and message text on failure, as ReportsFailuresAsText
        ' shows.
        Dim result = Frmt.CreatePrint()
        If result = "1" Then text = File.ReadAllText(FilePath & "\T" & number & ".txt")
        Return result
    End Function

    <Fact>
    Public Sub PrintsCardCustomersBillCopy()
        ' Customer 901 has 40 card points. StoreOptions gives the header text through ParamKey
        ' BillItemHeader, plus option group 2, number 88 set to '1'.
        Execute(91, "DELETE FROM Customers WHERE CustomerCode = 901; DELETE FROM CLPCardTrans WHERE BillCustomerCode = 901;
            INSERT INTO Stores VALUES (91, 'North Store', 'Main Street', '', '', 3, 'Turku', '20100', '02 123', 'TIN9');
            INSERT INTO StoreOptions VALUES (91, NULL, NULL, 'BillItemHeader', 'Cash Memo'), (91, 2, 88, NULL, '1');
            INSERT INTO Customers VALUES (901, 'Aino', '0401234');
            INSERT INTO CLPCardTrans VALUES (901, 40);
            INSERT INTO Bills VALUES (91, '2014-11-28', 'T', 1, '09:15', 901, 'Eero', 2, 5, 0, 100, 0);
            INSERT INTO BillLines VALUES (91, '2014-11-28', 'T', 1, 1, 'Coffee', 1, 60, 0, 0, 60), (91, '2014-11-28', 'T', 1, 2, 'Bread', 2, 22.50, 10, 5, 40);
            INSERT INTO BillPayments VALUES (91, '2014-11-28', 'T', 1, 1, 'Cash', 70), (91, '2014-11-28', 'T', 1, 2, 'Points', 30);")
        Dim text As String = Nothing

        Assert.Equal("1", Print(91, 1, "BillCopy", text))
        Assert.Contains("North Store" & Environment.NewLine, text)
        Assert.Contains("Turku 20100", text)
        Assert.Contains("CASH MEMO COPY", text)
        Assert.Contains("Mobile No : 0401234", text)
        ' The fourth column prints PDiscountPer: Bread shows 10.00, not its PDiscountAmt of 5.
        ' Amount 40 is printed as stored.
        Assert.Contains("Coffee         1.00    60.00   0.00    60.00", text)
        Assert.Contains("Bread          2.00    22.50  10.00    40.00", text)
        ' Items comes from the bill's TotalItems of 2. Total 100 equals BillAmount and the line
        ' sum 60 + 40.
        Assert.Contains("Items : 2               Total :       100.00", text)
        Assert.Contains("Avail.Points :           40", text)
        Assert.Contains("Cash :        70.00", text)
        Assert.Contains("Points :        30.00", text)
        ' The walk-in test asserts these two trailing characters are absent.
        Assert.EndsWith(Chr(27) & Chr(105) & Environment.NewLine, text)
    End Sub

    <Fact>
    Public Sub PrintsWalkInBillWithClientNameAndPlainInvoice()
        ' The store row has only Address1 and the bill has customer 0. The text starts with the
        ' Client name, and every customer line is left out.
        Execute(92, "DELETE FROM Client; INSERT INTO Client VALUES ('Fennoren Retail');
            INSERT INTO Stores (StoreCode, Address1) VALUES (92, 'Harbour Road');
            INSERT INTO Bills VALUES (92, '2014-11-28', 'T', 2, '18:40', 0, '', 2, 0, 0, 25, 0);
            INSERT INTO BillLines VALUES (92, '2014-11-28', 'T', 2, 1, 'Milk', 3, 10, 0, 0, 30), (92, '2014-11-28', 'T', 2, 2, 'Bottle', -1, 5, 0, 0, -5);
            INSERT INTO BillPayments VALUES (92, '2014-11-28', 'T', 2, 1, 'Cash', 15), (92, '2014-11-28', 'T', 2, 2, 'Credit', 10);")
        Dim text As String = Nothing

        Assert.Equal("1", Print(92, 2, "Bill", text))
        Assert.StartsWith("               Fennoren Retail" & Environment.NewLine, text)
        Assert.Contains("     INVOICE" & Environment.NewLine, text)
        Assert.DoesNotContain("COPY", text)
        Assert.DoesNotContain("Name      :", text)
        Assert.DoesNotContain("Mobile No", text)
        Assert.DoesNotContain("Avail.Points", text)
        Assert.Contains("Bottle        -1.00     5.00   0.00    -5.00", text)
        ' The expected 30.00 matches the Milk line alone, not BillAmount 25 or the line sum 30 - 5
        ' = 25.
        Assert.Contains("Total :        30.00", text)
        Assert.Contains("Credit :        10.00", text)
        Assert.DoesNotContain(Chr(27) & Chr(105), text)
    End Sub

    <Fact>
    Public Sub ReportsFailuresAsText()
        ' Bill 3 points at customer 999, which is deleted, and bill 4 does not exist. Bill 5 is
        ' complete although its store row has only StoreCode.
        Execute(93, "DELETE FROM Customers WHERE CustomerCode = 999;
            INSERT INTO Bills VALUES (93, '2014-11-28', 'T', 3, '12:00', 999, '', 0, 0, 0, 0, 0), (93, '2014-11-28', 'T', 5, '12:05', 0, '', 1, 0, 0, 8, 0);
            INSERT INTO Stores (StoreCode) VALUES (93);
            INSERT INTO BillLines VALUES (93, '2014-11-28', 'T', 5, 1, 'Tea', 1, 8, 0, 0, 8);
            INSERT INTO BillPayments VALUES (93, '2014-11-28', 'T', 5, 1, 'Cash', 8);")

        Assert.EndsWith(" - Error For GalveLia : Payment", Print(93, 4, "BillCopy", Nothing))
        Assert.Equal("No customer 999 - ssp_GetCustomerDetails4PrintOut - Error For GalveLia : Payment", Print(93, 3, "BillCopy", Nothing))
        ' The same instance still prints after two failed calls.
        Assert.Equal("1", Print(93, 5, "Bill", Nothing))
    End Sub

End Class
