''' <summary>
''' Reads the Property rows for one PropertyID with a parameterized query, and hands the command to
''' CDBUtil.Fill, which disposes it.
''' </summary>
Public Class CPreferences
    Public Function PropertyInfo(ByVal PropertyID As Integer, ByVal objCnn As OdbcConnection) As DataTable
        Dim cmd As New OdbcCommand("select * from Property where PropertyID=?", objCnn)
        cmd.Parameters.AddWithValue("PropertyID", PropertyID)
        Return New CDBUtil().Fill(cmd)
    End Function
End Class
