''' <summary>
''' Runs the credit-card-by-zone report from the command line: args(0) is the ODBC connection
''' string, args(1) through args(11) go to the report in order, and each result row prints
''' tab-separated.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Using cnn As New OdbcConnection(args(0))
            cnn.Open()
            Dim dt As DataTable = New StReports().CreditCardByZoneReport(args(1), args(2), args(3), args(4), args(5), args(6), args(7), args(8), args(9), args(10), args(11), cnn)
            For Each row As DataRow In dt.Rows
                Console.WriteLine(String.Join(vbTab, row.ItemArray))
            Next
        End Using
    End Sub
End Module
