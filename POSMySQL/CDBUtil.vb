''' <summary>
''' Runs SQL text over a connection the caller opens and owns: List and Fill return query rows as a
''' DataTable, and sqlExecute runs statements that return no rows.
''' </summary>
Public Class CDBUtil
    Public Function List(ByVal sqlStmt As String, ByVal objCnn As OdbcConnection) As DataTable
        Return Fill(New OdbcCommand(sqlStmt, objCnn))
    End Function

    Public Sub sqlExecute(ByVal sqlStmt As String, ByVal objCnn As OdbcConnection)
        Using cmd As New OdbcCommand(sqlStmt, objCnn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Friend Function Fill(ByVal cmd As OdbcCommand) As DataTable
        Dim dt As New DataTable
        ' Fill disposes the command it is given, so a caller must not reuse that command
        ' afterwards.
        Using cmd
            Using adapter As New OdbcDataAdapter(cmd)
                adapter.Fill(dt)
            End Using
        End Using
        Return dt
    End Function
End Class
