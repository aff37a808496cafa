Namespace POSMySQL

    ''' <summary>
    ''' The page's access to the database named by the StockCard connection string in web.config.
    ''' </summary>
    Public Class CDBUtil

        ''' <summary>
        ''' Returns an open connection. The caller closes it.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(WebConfigurationManager.ConnectionStrings("StockCard").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        ''' <summary>
        ''' Returns the rows of the SQL. Values go in as parameters named in the SQL text.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection, ByVal ParamArray parameters() As MySqlParameter) As DataTable
            Dim cmd As New MySqlCommand(sql, objCnn)
            cmd.Parameters.AddRange(parameters)
            Dim dt As New DataTable
            Dim adapter As New MySqlDataAdapter(cmd)
            adapter.Fill(dt)
            Return dt
        End Function

    End Class

    Public Class Shop_Data
    End Class

End Namespace
