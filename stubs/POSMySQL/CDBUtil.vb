' Stand-in for the point-of-sale library's POSControl.CDBUtil, which is not to be had: only the
' members that the report calls, running the SQL it is given over System.Data.Odbc. The connection
' string is the "POSMySQL" entry of the site's Web.config.

Namespace POSControl

    Public Class CDBUtil

        Public Function EstablishConnection() As OdbcConnection
            Dim cnn As New OdbcConnection(ConfigurationManager.ConnectionStrings("POSMySQL").ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        Public Function List(ByVal sql As String, ByVal cnn As OdbcConnection) As DataTable
            Dim dt As New DataTable
            Dim adapter As New OdbcDataAdapter(sql, cnn)
            adapter.Fill(dt)
            Return dt
        End Function

        Public Sub sqlExecute(ByVal sql As String, ByVal cnn As OdbcConnection)
            Dim cmd As New OdbcCommand(sql, cnn)
            cmd.ExecuteNonQuery()
        End Sub

    End Class

End Namespace
