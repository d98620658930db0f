Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Mediware.CAS.DAL
    ''' <summary>
    ''' Runs SQL on the PostgreSQL database named by the "ConnectionString" entry of web.config.
    ''' Values go in as parameters @p0, @p1, ... in the order given.
    ''' </summary>
    Public Class DataAccess
        Public Shared Function GetDataTable(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString)
                Using cmd As New NpgsqlCommand(sql, con)
                    For i As Integer = 0 To values.Length - 1
                        cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                    Next
                    Using da As New NpgsqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
            End Using
            Return dt
        End Function
    End Class
End Namespace
