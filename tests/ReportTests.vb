' Runs the report on database pos (see .ci/run) with a data set of its own.
Public Class ReportTests
    Implements IDisposable

    Private Const ConnectionString As String = "Driver={MariaDB Unicode};Server=localhost;Database=pos;User=pos;Password=pos;"
    ''' <summary>
    ''' Opened in the constructor and disposed in Dispose; every setup statement and report in a
    ''' test runs on this one connection.
    ''' </summary>
    Private ReadOnly cnn As New OdbcConnection(ConnectionString)
    Private ReadOnly db As New CDBUtil

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the same data set is reloaded before every
    ''' test; the inserts give values by position, so they follow each table's column order.
    ''' </summary>
    Public Sub New()
        cnn.Open()
        For Each t In {"TableZone", "TableNo", "Session", "ordertransaction", "paydetail", "BankName", "CreditCardType", "DocumentType"}
            db.sqlExecute("delete from " & t, cnn)
        Next
        ' CopyTablesAreReadForOneShop sets this flag to 1, so it is reset here to keep the other
        ' tests on the main tables.
        db.sqlExecute("update Property set ImportDataToCopyTable=0 where PropertyID=1", cnn)
        db.sqlExecute("insert into TableZone values (1,'Hall'),(2,'Garden')", cnn)
        db.sqlExecute("insert into TableNo values (10,1),(20,2)", cnn)
        ' Sessions 1 and 2 share a day, session 3 is the next day and session 4 is in a later
        ' month, so their per-day numbers come out as 1, 2, 1 and 1.
        db.sqlExecute("insert into Session values (1,1,'2026-11-05','2026-11-05 08:00'),(2,1,'2026-11-05','2026-11-05 16:00'),(3,1,'2026-11-06','2026-11-06 08:00'),(4,1,'2026-12-01','2026-12-01 08:00')", cnn)
        ' Sale 6 is still open; sale 8 is in December.
        db.sqlExecute("insert into ordertransaction values (1,1,1,10,1,1,2,1,11,2026,'2026-11-05'),(2,1,1,10,1,1,2,2,11,2026,'2026-11-05'),(3,1,1,10,1,1,2,3,11,2026,'2026-11-05')," &
                      "(4,1,1,20,2,1,2,4,11,2026,'2026-11-05'),(5,1,2,10,2,1,2,5,11,2026,'2026-11-05'),(6,1,1,10,1,1,1,6,11,2026,'2026-11-05'),(7,1,1,20,3,1,2,7,11,2026,'2026-11-06'),(8,1,1,10,4,1,2,8,12,2026,'2026-12-01')", cnn)
        ' Transaction 1 also has a 50 payment with different column values; the expected rows
        ' count only its 100, and sale 6's 999 never appears.
        db.sqlExecute("insert into paydetail values (1,1,2,100,1,1,'',1,30),(1,1,1,50,0,0,'',0,0),(2,1,2,40,2,1,'',1,30),(3,1,2,5,1,2,'',1,30),(4,1,2,30,2,1,'',1,30)," &
                      "(5,1,2,20,1,2,'',1,30),(6,1,2,999,1,1,'',1,30),(7,1,2,9,1,1,'',1,30),(8,1,2,7,1,1,'',1,30)", cnn)
        db.sqlExecute("insert into BankName values (1,'Alpha'),(2,'Beta')", cnn)
        db.sqlExecute("insert into CreditCardType values (1,'Visa'),(2,'Master')", cnn)
        db.sqlExecute("insert into DocumentType values (8,1,1,'INV')", cnn)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cnn.Dispose()
    End Sub

    Private Function Report(ByVal radio1 As Boolean, ByVal dateFrom As String, ByVal dateTo As String, ByVal shops As String, ByVal group As Integer, ByVal zones As String, ByVal ParamArray cols() As String) As String()
        ' Fixes property 1 and the test month and year; radio1 selects month mode and its negation
        ' selects date-range mode, so exactly one of them is on.
        Dim dt As DataTable = New StReports().CreditCardByZoneReport(1, radio1, Not radio1, 11, 2026, dateFrom, dateTo, shops, group, False, zones, cnn)
        ' Joins the named columns of each row with "|", keeping row order; the invariant culture
        ' keeps amounts such as 100.00 independent of the machine's locale.
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", cols.Select(Function(c) Convert.ToString(r(c), Globalization.CultureInfo.InvariantCulture)))).ToArray()
    End Function

    <Fact>
    Public Sub MonthReportListsCardPaymentsOfClosedSalesWithZoneAndSessionOfTheDay()
        ' Sales 4 and 5 fall in the second session of their day, so both show 2, and Hall rows
        ' come before Garden rows.
        Assert.Equal({"1|Hall|1|100.00|INV", "2|Hall|1|40.00|INV", "3|Hall|1|5.00|INV", "5|Hall|2|20.00|INV", "7|Garden|1|9.00|INV", "4|Garden|2|30.00|INV"},
                     Report(True, "", "", "", 1, "", "TransactionID", "ZoneName", "SessionID", "totalAmount", "DocumentTypeHeader"))
    End Sub

    <Fact>
    Public Sub SumsPerCardTypeBankOrBoth()
        ' Hall, day-session 1, Visa sums sales 1 and 2: 100 + 40 = 140.
        Assert.Equal({"Hall|1|Visa|140.00", "Hall|1|Master|5.00", "Hall|2|Master|20.00", "Garden|1|Visa|9.00", "Garden|2|Visa|30.00"},
                     Report(True, "", "", "", 2, "", "ZoneName", "SessionID", "CreditCardType", "totalAmount"))
        ' Alpha in Hall session 1 sums sale 1 and sale 3: 100 + 5 = 105.
        Assert.Equal({"Hall|1|Alpha|105.00", "Hall|1|Beta|40.00", "Hall|2|Alpha|20.00", "Garden|1|Alpha|9.00", "Garden|2|Beta|30.00"},
                     Report(True, "", "", "", 3, "", "ZoneName", "SessionID", "BankName", "totalAmount"))
        Assert.Equal({"Hall|1|Alpha|Visa|100.00", "Hall|1|Beta|Visa|40.00", "Hall|1|Alpha|Master|5.00", "Hall|2|Alpha|Master|20.00", "Garden|1|Alpha|Visa|9.00", "Garden|2|Beta|Visa|30.00"},
                     Report(True, "", "", "", 4, "", "ZoneName", "SessionID", "BankName", "CreditCardType", "totalAmount"))
    End Sub

    <Fact>
    Public Sub ZoneAndShopFiltersDropNonNumbers()
        ' The non-numeric "x" is dropped, which leaves zone 2, Garden, with sales 7 and 4.
        Assert.Equal({"7", "4"}, Report(True, "", "", "", 1, "2,x", "TransactionID"))
        ' The space and "abc" are ignored, so only shop 2 remains, and it holds only sale 5.
        Assert.Equal({"5"}, Report(True, "", "", " 2,abc", 1, "", "TransactionID"))
    End Sub

    <Fact>
    Public Sub DateRangeCountsSessionsInTheRange()
        ' The bounds are passed already wrapped in single quotes; the range covers sessions 3 and
        ' 4, and each is first of its day, so both sales show session 1.
        Assert.Equal({"8|Hall|1", "7|Garden|1"}, Report(False, "'2026-11-06'", "'2026-12-02'", "", 1, "", "TransactionID", "ZoneName", "SessionID"))
    End Sub

    <Fact>
    Public Sub SessionTableOfAnotherConnectionIsLeftAlone()
        Using other As New OdbcConnection(ConnectionString)
            other.Open()
            ' The table is made on a second connection; it must still hold its one row after the
            ' report has run on cnn.
            db.sqlExecute("create table DummySession (SessionID int, ComputerID int, SessionNumber smallint)", other)
            db.sqlExecute("insert into DummySession values (9,9,9)", other)
            Assert.Equal({"1|1", "2|1", "3|1", "5|2", "7|1", "4|2"}, Report(True, "", "", "", 1, "", "TransactionID", "SessionID"))
            Assert.Equal(1, db.List("select * from DummySession", other).Rows.Count)
            db.sqlExecute("drop table DummySession", other)
        End Using
    End Sub

    <Fact>
    Public Sub CopyTablesAreReadForOneShop()
        For Each t In {"ordertransaction", "paydetail"}
            db.sqlExecute("drop table if exists " & t & "0001", cnn)
            db.sqlExecute("create table " & t & "0001 as select * from " & t, cnn)
        Next
        ' Sale 1 is now gone from the main table, so its presence in the result shows that the
        ' 0001 copy tables were read for shop 1.
        db.sqlExecute("delete from ordertransaction where TransactionID=1", cnn)
        db.sqlExecute("update Property set ImportDataToCopyTable=1 where PropertyID=1", cnn)
        Assert.Equal({"1", "2", "3", "7", "4"}, Report(True, "", "", "1", 1, "", "TransactionID"))
    End Sub
End Class
