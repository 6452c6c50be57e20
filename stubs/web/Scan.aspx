<%@ Page Language="VB" %>
<%-- Stand-in for the larger system's scan/search window (掃描傳票): takes a voucher word number
     acmWordNum (query string or the box), puts that voucher's payment lines (actPayVisa of the actMain
     with that acmWordNum) into Session under that number as a DataTable with the key columns the cash
     pages read (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo,
     acpPayNo1, acvSubNo1), then writes the number into the opener's txt_acmWordNum and posts it back. --%>
<script runat="server">
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim strWordNum As String = If(IsPostBack, txtWordNum.Text, Request.QueryString("acmWordNum") & "").Trim
        If strWordNum = "" Then Exit Sub
        Dim para As New MyDBTools.DBBaseTool.ParameterCollection
        para.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parWordNum", strWordNum, System.Data.SqlDbType.VarChar))
        Session(strWordNum) = MyDBTools.DBSQLTool.GetDBTable("SELECT PV.acmYear, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo," &
            " 0 AS acpPayNo1, 0 AS acvSubNo1 FROM actPayVisa PV JOIN actMain M ON M.acmYear=PV.acmYear AND M.acmNo=ISNULL(NULLIF(PV.acmNoPrv,0),PV.acmNo)" &
            " WHERE M.acmWordNum=@parWordNum", para, Nothing, Nothing)
        litDone.Text = "<script type=""text/javascript"">if(window.opener){var t=window.opener.document.getElementById('txt_acmWordNum');t.value='" &
            HttpUtility.JavaScriptStringEncode(strWordNum) & "';window.opener.__doPostBack('txt_acmWordNum','');window.close();}</" & "script>" &
            CType(Session(strWordNum), System.Data.DataTable).Rows.Count & " 筆"
    End Sub
</script>
<html>
<body>
    <form id="form1" runat="server">
        傳票號碼 <asp:TextBox ID="txtWordNum" runat="server" />
        <asp:Button ID="BtnScan" runat="server" Text="掃描" />
        <asp:Literal ID="litDone" runat="server" />
    </form>
</body>
</html>
