Imports Npgsql

Namespace Cylaza.Sysatro.CAS.Core
    ' Opens the connection named in web.config and runs SQL whose values are passed as @p0, @p1, ...
    Friend Module Db
        ''' <summary>
        ''' Opens a new connection on every call, which the caller owns and must dispose.
        ''' </summary>
        Public Function Connect() As NpgsqlConnection
            Dim con As New NpgsqlConnection(System.Web.Configuration.WebConfigurationManager.ConnectionStrings("CAS").ConnectionString)
            con.Open()
            Return con
        End Function

        Public Function Command(con As NpgsqlConnection, sql As String, values() As Object) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' Loads every row before the reader and the connection are disposed, so the returned table
        ''' is still usable after the connection closes.
        ''' </summary>
        Public Function Query(sql As String, ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using con = Connect(), reader = Command(con, sql, values).ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        End Function
    End Module
End Namespace
