' Stand-in for the POS system's POSMySQL assembly, which is not available here: only the members
' that Report_Promotions.aspx.vb calls, doing their work on MariaDB through MySql.Data.

Namespace POSMySQL.POSControl
    Public Class CDBUtil
        ''' <summary>
        ''' Opens a connection with the "POS" connection string of web.config.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("POS").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        ''' <summary>
        ''' Runs strQ on objCnn and returns its rows.
        ''' </summary>
        Public Function List(ByVal strQ As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim dtResult As New DataTable
            Using adapter As New MySqlDataAdapter(strQ, objCnn)
                adapter.Fill(dtResult)
            End Using
            Return dtResult
        End Function
    End Class
End Namespace
