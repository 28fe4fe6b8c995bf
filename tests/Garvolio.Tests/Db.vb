' Reads and writes the service's database through the SQL Server stand-in, as the service does.
Imports System.Data
Imports System.Data.SqlClient

Public Module Db
    Private Const Connection As String = "Data Source=127.0.0.1,1433;Initial Catalog=garvolio;User ID=garvolio;Password=garvolio;Pooling=false"

    ''' <summary>Runs one statement; parameters are given as name, value pairs.</summary>
    Public Function Rows(sql As String, ParamArray args() As Object) As DataTable
        Using con As New SqlConnection(Connection), command As New SqlCommand(sql, con)
            For i As Integer = 0 To args.Length - 1 Step 2
                command.Parameters.AddWithValue(CStr(args(i)), args(i + 1))
            Next
            Dim table As New DataTable()
            con.Open()
            table.Load(command.ExecuteReader())
            Return table
        End Using
    End Function

    ''' <summary>The first row's values as text (dates as yyyy-MM-dd HH:mm).</summary>
    Public Function Values(sql As String, ParamArray args() As Object) As String()
        Return Rows(sql, args).Rows(0).ItemArray.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm"), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))).ToArray()
    End Function

    ''' <summary>The first value of the first row, as text.</summary>
    Public Function Scalar(sql As String, ParamArray args() As Object) As String
        Dim table As DataTable = Rows(sql, args)
        Return If(table.Rows.Count = 0, Nothing, CStr(table.Rows(0)(0)))
    End Function
End Module
