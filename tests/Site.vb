Imports System.IO
Imports System.Xml.Linq
Imports Npgsql

''' <summary>
''' Drives the running site as a browser would, and puts rows into its database (the one web.config
''' names). SITE_URL gives the site's address.
''' </summary>
Public Module Site
    Public ReadOnly Url As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/")

    Private ReadOnly ConnectionString As String =
        XDocument.Load(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "web.config")).Descendants("add").
            First(Function(e) CStr(e.Attribute("name")) = "ConnectionString").Attribute("connectionString").Value

    ''' <summary>A client that has signed in through the sign-in stand-in.</summary>
    Public Function SignedIn(Optional ByVal user As String = "nurse", Optional ByVal outlet As String = "OUT1") As HttpClient
        Dim client As New HttpClient(New HttpClientHandler With {.UseCookies = True}) With {.BaseAddress = New Uri(Url)}
        client.GetAsync("stubs/Login.aspx?UserName=" & user & "&OutletCode=" & outlet & "&ReturnUrl=Login.aspx").Result.EnsureSuccessStatusCode()
        Return client
    End Function

    ''' <summary>The print preview's HTML for the query.</summary>
    Public Function GetPage(ByVal client As HttpClient, ByVal query As String) As String
        Return client.GetStringAsync("src/NSPrintPreview.aspx?" & query).Result
    End Function

    ''' <summary>Runs SQL with @p0, @p1, ... on the site's database.</summary>
    Public Sub Sql(ByVal text As String, ParamArray values() As Object)
        Using con As New NpgsqlConnection(ConnectionString), cmd As New NpgsqlCommand(text, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
            Next
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A key no other test uses.</summary>
    Public Function NewKey(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 10).ToUpperInvariant()
    End Function
End Module
