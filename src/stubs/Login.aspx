<%@ Page Language="vb" %>
<%-- Stand-in for the hospital system's sign-in, which is outside this program: it only sets the
     session values that FA_OPMarking.aspx reads and sends the browser on. No password check. --%>
<script runat="server">
    Sub SignIn(ByVal sender As Object, ByVal e As EventArgs)
        Session("UserCode") = txtUserCode.Value
        Session("HoCode") = txtHoCode.Value
        Response.Redirect("~/FA_OPMarking.aspx")
    End Sub
</script>
<html>
<body>
    <form runat="server">
        User <input type="text" id="txtUserCode" runat="server" />
        Hospital <input type="text" id="txtHoCode" runat="server" />
        <input type="submit" id="btnSignIn" runat="server" value="Sign in" onserverclick="SignIn" />
    </form>
</body>
</html>
