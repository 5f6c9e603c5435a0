Namespace POSMySQL.POSControl

    ' The pages' database access: a MySQL connection made from the connection string "EDI" of Web.config.
    Public Class CDBUtil

        ''' <summary>
        ''' Returns an opened connection that the caller owns and must close; List and sqlExecute
        ''' expect such an open connection.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim cnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("EDI").ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        ''' <summary>
        ''' The statement runs as the given text; Fill leaves the open connection open, and no
        ''' matching rows yields a table with columns but no rows.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection) As DataTable
            Dim table As New DataTable
            Using adapter As New MySqlDataAdapter(sql, cnn)
                adapter.Fill(table)
            End Using
            Return table
        End Function

        Public Sub sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection)
            Using cmd As New MySqlCommand(sql, cnn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
