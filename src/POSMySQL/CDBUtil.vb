Imports System.Data.Odbc

Namespace Global.POSMySQL.POSControl
    ' Runs the reports' SQL on the caller's open connection.
    Public Class CDBUtil
        ''' <summary>
        ''' Runs a statement that returns no rows on the caller's connection, which must already be
        ''' open and is not closed here.
        ''' </summary>
        Public Sub sqlExecute(ByVal sql As String, ByVal objCnn As OdbcConnection)
            Using cmd As New OdbcCommand(sql, objCnn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Returns the query's rows in a new DataTable, so a query with no rows gives an empty
        ''' table, never Nothing.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal objCnn As OdbcConnection) As DataTable
            Dim dt As New DataTable
            Using adapter As New OdbcDataAdapter(sql, objCnn)
                adapter.Fill(dt)
            End Using
            Return dt
        End Function
    End Class
End Namespace
