Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl
    Public Class CDBUtil
        ' Opens a connection to the database named by the "POSMySQL" connection string of web.config.
        Public Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("POSMySQL").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        Public Function List(ByVal strSQL As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Dim adapter As New MySqlDataAdapter(strSQL, objCnn)
            adapter.Fill(dt)
            Return dt
        End Function

        ' Runs one statement or a batch of statements separated by ";".
        Public Sub sqlExecute(ByVal strSQL As String, ByVal objCnn As MySqlConnection)
            Dim cmd As New MySqlCommand(strSQL, objCnn)
            cmd.ExecuteNonQuery()
        End Sub
    End Class
End Namespace
