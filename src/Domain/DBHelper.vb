Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Runs one query on the database of the connection string "CAS" and returns its rows.
    ''' The query's values come as pairs of parameter name and value; Nothing is sent as NULL.
    ''' </summary>
    Friend Module DBHelper
        Friend Function GetDataTable(ByVal sql As String, ByVal ParamArray nameValues() As Object) As DataTable
            Dim dt As New DataTable
            Using con As New Npgsql.NpgsqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
                Using cmd As New Npgsql.NpgsqlCommand(sql, con)
                    For i As Integer = 0 To nameValues.Length - 1 Step 2
                        cmd.Parameters.AddWithValue(CStr(nameValues(i)), If(nameValues(i + 1), DBNull.Value))
                    Next
                    Using da As New Npgsql.NpgsqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
            End Using
            Return dt
        End Function
    End Module

End Namespace
