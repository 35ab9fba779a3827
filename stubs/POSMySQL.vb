' Stands in for the suite's POSMySQL library: runs SQL on the connection that it is given.
' Values are passed by position and reach the SQL as @p0, @p1, ...

Namespace POSMySQL.POSControl

    Public Class CDBUtil

        Public Function List(ByVal sql As String, ByVal conn As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(NewCommand(sql, conn, values))
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal conn As MySqlConnection, ByVal ParamArray values() As Object) As Integer
            Return NewCommand(sql, conn, values).ExecuteNonQuery()
        End Function

        Private Function NewCommand(ByVal sql As String, ByVal conn As MySqlConnection, ByVal values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(TypeOf values(i) Is [Enum], Convert.ToInt32(values(i)), values(i)))
            Next
            Return cmd
        End Function
    End Class

End Namespace
