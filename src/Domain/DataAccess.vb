Namespace Cylaza.Mediware.CAS.Domain
    ' Runs one SQL statement on the database of the connection string "VerbalOrder"; values go in as @p0, @p1, ...
    Friend Module DataAccess
        Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Using connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("VerbalOrder").ConnectionString),
                  command As New NpgsqlCommand(sql, connection)
                For i = 0 To values.Length - 1
                    command.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                Next
                Dim table As New DataTable
                Using adapter As New NpgsqlDataAdapter(command)
                    adapter.Fill(table)
                End Using
                Return table
            End Using
        End Function
    End Module
End Namespace
