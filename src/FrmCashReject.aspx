<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="FrmCashReject.aspx.vb" Inherits="UI.Cash.Web.FrmCashReject" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>現金明細</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:DataGrid ID="DGCash" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:BoundColumn DataField="csmYear" HeaderText="年度" />
                <asp:BoundColumn DataField="csmNo" HeaderText="編號" />
                <asp:BoundColumn DataField="acmWordNum" HeaderText="傳票號碼" />
                <asp:BoundColumn DataField="acpMarkDateTW" HeaderText="報銷日期" />
                <asp:BoundColumn DataField="payName" HeaderText="受款人" />
                <asp:BoundColumn DataField="acvMoney" HeaderText="金額" DataFormatString="{0:#,0}" />
                <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
