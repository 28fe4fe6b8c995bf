' Starts the stand-ins (see README): "serve" runs the SQL Server stand-in on 127.0.0.1:1433 and the
' reverse-geocoding stand-in on 127.0.0.1:8081; "load USER PASSWORD DATABASE FILE..." defines the
' T-SQL functions in PostgreSQL and runs T-SQL scripts (batches split at GO) through TSql.Rewrite.
Module Program
    Function Main(args As String()) As Integer
        If args.Length >= 4 AndAlso args(0) = "load" Then
            Using pg As New NpgsqlConnection(New NpgsqlConnectionStringBuilder With {.Host = "127.0.0.1", .Username = args(1), .Password = args(2), .Database = args(3)}.ConnectionString)
                pg.Open()
                Call New NpgsqlCommand(TSql.Functions, pg).ExecuteNonQuery()
                For Each file In args.Skip(4)
                    For Each batch In Regex.Split(IO.File.ReadAllText(file), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                        If batch.Trim() <> "" Then Call New NpgsqlCommand(TSql.Rewrite(batch), pg).ExecuteNonQuery()
                    Next
                Next
            End Using
            Return 0
        End If
        Dim geocoder As New Geocoder(IO.Path.Combine(AppContext.BaseDirectory, "places.csv"))
        Call New Threading.Thread(Sub() geocoder.Listen(8081)) With {.IsBackground = True}.Start()
        Call New TdsServer("127.0.0.1").Listen(1433)
        Return 0
    End Function
End Module
