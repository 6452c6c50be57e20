<%@ Page Language="VB" %>
<%-- Stand-in for the portal's sign-in: a visitor gives user name, unit, year and month; the page
     fills the Session keys the cash pages read, then returns to the page that sent the visitor. --%>
<script runat="server">
    Protected Sub BtnSignIn_Click(ByVal sender As Object, ByVal e As EventArgs)
        Session("Default_UserName") = txtUser.Text : Session("Login_UserName") = txtUser.Text
        Session("Default_UserNo") = txtUser.Text : Session("Login_UserNo") = txtUser.Text
        Session("Default_UnitNo") = txtUnit.Text : Session("Login_UnitNo") = txtUnit.Text
        Session("Default_UnitName") = txtUnit.Text : Session("Login_UnitName") = txtUnit.Text
        Session("Default_Year") = txtYear.Text : Session("Default_Month") = txtMonth.Text
        Session("Default_RankNo") = "" : Session("default_TeamNo") = "" : Session("default_TeamName") = ""
        Dim url As String = Request.QueryString("ReturnUrl")
        Response.Redirect(If(String.IsNullOrEmpty(url) OrElse Not url.StartsWith("/"), "~/FrmCashReceive.aspx", url))
    End Sub
</script>
<html>
<body>
    <form id="form1" runat="server">
        使用者 <asp:TextBox ID="txtUser" runat="server" />
        單位 <asp:TextBox ID="txtUnit" runat="server" />
        年度 <asp:TextBox ID="txtYear" runat="server" />
        月份 <asp:TextBox ID="txtMonth" runat="server" />
        <asp:Button ID="BtnSignIn" runat="server" Text="登入" OnClick="BtnSignIn_Click" />
    </form>
</body>
</html>
