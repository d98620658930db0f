<%-- Stand-in for the larger program's sign-in page: takes a user name and an outlet code, sets the
     session keys the print preview reads and goes back to the address it came from. --%>
<%@ Page Language="VB" %>
<script runat="server">
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        If Request("UserName") <> "" Then
            Session("UserName") = Request("UserName")
            Session("OutletCode") = Request("OutletCode")
            Session("outlet") = Request("OutletCode")
            Session("hoCode") = Request("hoCode")
            Response.Redirect(If(Request("ReturnUrl"), "~/src/NSPrintPreview.aspx"))
        End If
    End Sub
</script>
<html>
<body>
    <form method="get" action="Login.aspx">
        <input type="hidden" name="ReturnUrl" value="<%= HttpUtility.HtmlAttributeEncode(Request("ReturnUrl")) %>" />
        User name <input name="UserName" /> Outlet <input name="OutletCode" />
        <input type="submit" value="Sign in" />
    </form>
</body>
</html>
