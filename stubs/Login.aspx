<%@ Page Language="VB" %>
<%-- Stand-in for the CRM's sign-in page: takes a user code into Session("UserCode") and returns to the page that sent the browser here. --%>
<script runat="server">
    Sub Page_Load()
        If Request("UserCode") <> "" Then
            Session("UserCode") = Request("UserCode")
            Response.Redirect(If(Request("ReturnUrl"), "/src/CRMNewSLAPolicy.aspx?slno=new"))
        End If
    End Sub
</script>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
    <form method="get">
        User code <input type="text" name="UserCode" />
        <input type="hidden" name="ReturnUrl" value="<%= HttpUtility.HtmlAttributeEncode(Request("ReturnUrl")) %>" />
        <input type="submit" value="Sign in" />
    </form>
</body>
</html>
