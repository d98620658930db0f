''' <summary>
''' A client with no session that asks for the print preview is sent to the sign-in page with a
''' ReturnUrl and gets no print area. Signing in with that ReturnUrl then returns it to the page,
''' kept signed in by its cookie handler.
''' </summary>
Public Class SignInTests
    <Fact>
    Public Sub RequestWithoutSessionGoesToSignInAndComesBack()
        Dim client As New HttpClient(New HttpClientHandler With {.UseCookies = True}) With {.BaseAddress = New Uri(Site.Url)}
        Dim page As String = "src/NSPrintPreview.aspx?Page=BLOODSUGARCHART"
        Dim answer As HttpResponseMessage = client.GetAsync(page).Result
        Assert.Contains("stubs/Login.aspx?ReturnUrl=", answer.RequestMessage.RequestUri.ToString())
        Assert.DoesNotContain("PrintAreaDiv", answer.Content.ReadAsStringAsync().Result)

        ' The ReturnUrl is escaped because it carries its own query string.
        answer = client.GetAsync("stubs/Login.aspx?UserName=nurse&OutletCode=OUT1&ReturnUrl=" & Uri.EscapeDataString("/" & page)).Result
        Assert.EndsWith(page, answer.RequestMessage.RequestUri.PathAndQuery.TrimStart("/"c))
        Assert.Contains("Blood Sugar Chart", answer.Content.ReadAsStringAsync().Result)
    End Sub
End Class
