Namespace POSMySQL.DBConnection
    Public Class CDBUtil
        ''' <summary>
        ''' Opens the connection named by the DBConnection app setting; the caller owns it and must
        ''' close it, since nothing here disposes it.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim cnn As New MySqlConnection(ConfigurationManager.AppSettings("DBConnection"))
            cnn.Open()
            Return cnn
        End Function

        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Dim da As New MySqlDataAdapter(sql, cnn)
            For i As Integer = 0 To values.Length - 1
                da.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
            Next
            da.Fill(dt)
            Return dt
        End Function

        ''' <summary>
        ''' Binds parameters exactly as List does, and discards the affected-row count from
        ''' ExecuteNonQuery.
        ''' </summary>
        Public Sub sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray values() As Object)
            Dim cmd As New MySqlCommand(sql, cnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Sub
    End Class
End Namespace
