Imports System.Data.Odbc
Imports POSMySQL
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions

''' <summary>
''' Builds a credit card payment report as a DataTable from closed sale transactions, filtered by
''' shop, zone and either a month/year or a date range, and grouped by card type, bank, both, or
''' neither. CreditCardByZoneReport first passes the shop and zone lists through SafeIDList. It then
''' reads a preference that picks which transaction tables to query. Next it numbers each session
''' within its calendar day in the connection-scoped temporary table DummySession. It joins that
''' table into the main query and drops it again, so these steps must run in this order on the same
''' connection.
''' </summary>
Public Class StReports
#Region " Global Declared "
    ''' <summary>
    ''' Every statement in this class, including the temporary table create, insert and drop, goes
    ''' through this helper on the connection passed in.
    ''' </summary>
    Dim objDB As New CDBUtil
    Dim getReport As New GenReports
    Dim DateTimeUtil As New MyDateTime
    Dim FormatDocNumber As New FormatText
#End Region

#Region " Credit Card By Zone Report "
    ''' <summary>
    ''' Radio1 selects the month/year filter and wins if both flags are true; Radio2 selects the
    ''' date range. DateFrom and DateTo are concatenated into the SQL unchanged, so they must arrive
    ''' as complete SQL date expressions, quotes included.
    ''' </summary>
    Function CreditCardByZoneReport(ByVal LangID As Integer, ByVal Radio1 As Boolean, ByVal Radio2 As Boolean, ByVal selMonth As Integer, ByVal selYear As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopIDList As String, ByVal GroupByOption As Integer, ByVal GroupDate As Boolean, ByVal ZoneID As String, ByVal objCnn As Odbc.OdbcConnection) As DataTable
        Dim sqlStmt As String
        Dim strCriteria As String = ""

        Dim ShopID As String
        Dim AmountColumn As String
        Dim GroupByClause As String
        Dim objPrefDT As DataTable
        Dim Prefs As New CPreferences
        Dim CreditCardByZoneDT As Data.DataTable
        Dim OrderByClause As String
        Dim SessionNumber As Integer
        Dim i As Integer
        Dim SqlSession As String

        ' Both lists are reduced to comma-separated integers before being pasted into SQL, for
        ' example " 3, x,5" becomes "3,5".
        ShopIDList = SafeIDList(ShopIDList)
        ZoneID = SafeIDList(ZoneID)

        ' Assumes the preference query returns at least one row.
        objPrefDT = Prefs.PropertyInfo(1, objCnn)
        If objPrefDT.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            Dim tempShopID As String = ""
            ' Left-pads the shop list with zeros to four characters to form the table suffix, for
            ' example "7" gives "0007" and the query reads ordertransaction0007 and paydetail0007.
            For i = 1 To 4 - Len(ShopIDList)
                tempShopID = tempShopID & "0"
            Next
            ShopID = tempShopID & ShopIDList
        Else
            ShopID = ""
        End If

        Dim ZoneList As String = ""
        ' A blank zone list or a single "0" means no zone filter.
        If Trim(ZoneID) <> "" And Trim(ZoneID) <> "0" Then
            Dim ZoneDT As DataTable = objDB.List("select * from TableNo where ZoneID IN (" & ZoneID & ")", objCnn)
            If ZoneDT.Rows.Count > 0 Then
                For i = 0 To ZoneDT.Rows.Count - 1
                    ZoneList = ZoneList & "," & ZoneDT.Rows(i).Item("TableID").ToString
                Next
                ' The loop leaves a leading comma, so prefixing "0" yields a valid list such as
                ' "0,5,6". If the zones have no tables, no table filter is added at all.
                ZoneList = "0" & ZoneList
                strCriteria = strCriteria & " AND a.TableID IN (" & ZoneList & ")"
            End If
        End If
        If Trim(ShopIDList) <> "" Then strCriteria = strCriteria & " AND a.ShopID IN (" & ShopIDList & ")"

        SqlSession = ""

        If Radio1 = True Then
            ' SqlSession mirrors each sale-date filter against SessionDate, so sessions are
            ' numbered over the same period as the sales.
            If selMonth > 0 And IsNumeric(selMonth) Then strCriteria = strCriteria & " AND MONTH(a.SaleDate)=" & selMonth.ToString
            If selMonth > 0 And IsNumeric(selMonth) Then SqlSession = SqlSession & " AND MONTH(SessionDate)=" & selMonth.ToString

            If selYear > 0 And IsNumeric(selYear) Then strCriteria = strCriteria & " AND YEAR(a.SaleDate)=" & selYear.ToString
            If selYear > 0 And IsNumeric(selYear) Then SqlSession = SqlSession & " AND YEAR(SessionDate)=" & selYear.ToString
        ElseIf Radio2 = True Then
            If Trim(DateFrom) <> "" And Trim(DateTo) <> "" Then
                strCriteria = strCriteria & " AND a.SaleDate >= " & DateFrom & " AND a.SaleDate < " & DateTo
                SqlSession = SqlSession & " AND SessionDate >= " & DateFrom & " AND SessionDate < " & DateTo
            End If
        End If

        AmountColumn = ""
        GroupByClause = ""
        OrderByClause = " Order By tz.ZoneID,ds.SessionNumber,a.ShopID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        AmountColumn = "SUM(b.Amount) AS totalAmount"
        ' Option 2 groups by card type, 3 by bank and 4 by bank and card type. Any other value
        ' groups by zone and session, with the date included when GroupDate is set.
        If GroupByOption = 2 Then
            If GroupDate = True Then
                GroupByClause = " Group By tz.ZoneID,ds.SessionNumber,a.SaleDate,b.CreditCardType,tz.ZoneName"
                OrderByClause = " Order By tz.ZoneID,ds.SessionNumber,a.SaleDate,b.CreditCardType"
            Else
                GroupByClause = " Group By tz.ZoneID,ds.SessionNumber,b.CreditCardType,tz.ZoneName"
                ' Without the date grouping, rows within each zone and session are ordered from
                ' largest to smallest total.
                OrderByClause = " Order By tz.ZoneID,ds.SessionNumber,totalAmount DESC"
            End If
        ElseIf GroupByOption = 3 Then
            If GroupDate = True Then
                GroupByClause = " Group By tz.ZoneID,ds.SessionNumber,a.SaleDate,b.BankName,tz.ZoneName"
                OrderByClause = " Order By tz.ZoneID,ds.SessionNumber,a.SaleDate,b.BankName"
            Else
                GroupByClause = " Group By tz.ZoneID,ds.SessionNumber,b.BankName,tz.ZoneName"
                OrderByClause = " Order By tz.ZoneID,ds.SessionNumber,totalAmount DESC"
            End If
        ElseIf GroupByOption = 4 Then
            If GroupDate = True Then
                GroupByClause = " Group By tz.ZoneID,ds.SessionNumber,a.SaleDate,b.BankName,b.CreditCardType,tz.ZoneName"
                OrderByClause = " Order By tz.ZoneID,ds.SessionNumber,a.SaleDate,b.BankName,b.CreditCardType"
            Else
                GroupByClause = " Group By tz.ZoneID,ds.SessionNumber,b.BankName,b.CreditCardType,tz.ZoneName"
                OrderByClause = " Order By tz.ZoneID,ds.SessionNumber,totalAmount DESC"
            End If
        Else
            If GroupDate = True Then
                GroupByClause = " Group By tz.ZoneID,ds.SessionNumber,a.SaleDate,tz.ZoneName"
                OrderByClause = " Order By tz.ZoneID,ds.SessionNumber,a.SaleDate"
            Else
                ' With no GROUP BY clause, each payment becomes its own row carrying its own
                ' amount instead of a sum.
                AmountColumn = " b.Amount As totalAmount"
            End If
        End If

        ' Dropping first clears a DummySession left on this connection by an earlier call, so the
        ' create cannot fail on an existing table.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySession", objCnn)
        objDB.sqlExecute("create temporary table DummySession (SessionID int, ComputerID int, SessionNumber smallint, PRIMARY KEY (SessionID,ComputerID))", objCnn)
        Dim SessionDT As DataTable = objDB.List("select DAYOFMONTH(SessionDate) AS SDay, MONTH(SessionDate) AS MDay, YEAR(SessionDate) AS YDay, SessionID, ComputerID from Session where  0=0 " & SqlSession & " order by SessionDate,OpenSessionDateTime", objCnn)
        Dim PreviousDay As String = ""
        Dim SessionDay As String = ""
        SessionNumber = 1
        ' Sessions come ordered by date and then opening time, and the counter restarts on each
        ' new day. For example, three sessions on one day followed by one on the next are numbered
        ' 1, 2, 3, 1.
        For i = 0 To SessionDT.Rows.Count - 1
            SessionDay = SessionDT.Rows(i).Item("YDay").ToString & "-" & SessionDT.Rows(i).Item("MDay").ToString & "-" & SessionDT.Rows(i).Item("SDay").ToString
            If SessionDay <> PreviousDay Then
                SessionNumber = 1
            Else
                SessionNumber = SessionNumber + 1
            End If

            ' The primary key means a repeated SessionID and ComputerID pair would make this
            ' insert fail.
            objDB.sqlExecute("insert into DummySession (SessionID,ComputerID,SessionNumber) values (" & _
                             SessionDT.Rows(i).Item("SessionID").ToString & "," & _
                             SessionDT.Rows(i).Item("ComputerID").ToString & "," & _
                             SessionNumber.ToString & ")", objCnn)

            PreviousDay = SessionDay
        Next

        ' Only rows with PayTypeID 2 and TransactionStatusID 2 are kept. The SessionID output
        ' column holds the day-relative number from DummySession, not the real session ID, and is
        ' null where a transaction's session has no DummySession row.
        sqlStmt = "select " & AmountColumn & ",tz.ZoneID,ds.SessionNumber AS SessionID,tz.ZoneName,b.BankName AS BankNameID, c.BankName AS BankName,d.CCTypeID,d.CreditCardType,a.TransactionID,a.ComputerID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,e.DocumentTypeHeader,a.SaleDate, b.CreditCardNo,b.ExpireMonth,b.ExpireYear from (ordertransaction" & ShopID & " a, paydetail" & ShopID & " b) LEFT OUTER JOIN BankName c ON b.BankName=c.BankNameID LEFT OUTER JOIN CreditCardType d ON b.CreditCardType=d.CCTypeID left outer join DocumentType e ON a.CloseComputerID=e.ComputerID AND e.LangID=" & LangID.ToString & " AND e.DocumentTypeID=8 " & " left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join TableNo tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID left outer join DummySession ds ON ss.SessionID=ds.SessionID AND ss.ComputerID=ds.ComputerID where a.transactionid=b.transactionid AND a.ComputerID=b.ComputerID AND b.PayTypeID=2 AND a.TransactionStatusID=2 " & strCriteria & GroupByClause & OrderByClause

        CreditCardByZoneDT = objDB.List(sqlStmt, objCnn)

        ' The table is dropped once the result is read, so the next call rebuilds the numbering
        ' from scratch.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySession", objCnn)
        Return CreditCardByZoneDT
    End Function

    ''' <summary>
    ''' Keeps only the parts that parse as integers and rewrites them in normal form, so "007"
    ''' becomes "7" and empty parts are dropped. The shop padding above therefore works on the
    ''' normalized length.
    ''' </summary>
    Private Function SafeIDList(ByVal IDList As String) As String
        Dim result As String = ""
        Dim item As String
        Dim value As Integer
        For Each item In Split(IDList, ",")
            If Integer.TryParse(Trim(item), value) Then
                If result <> "" Then result = result & ","
                result = result & value.ToString
            End If
        Next
        Return result
    End Function
#End Region

End Class
