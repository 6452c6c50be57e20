<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="FrmCashReceiveDtl_View.aspx.vb" Inherits="UI.Cash.Web.FrmCashReceiveDtl_View" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>付款名單</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:HiddenField ID="hid_csmYear" runat="server" Value="0" />
        <asp:HiddenField ID="hid_csmBatchNo" runat="server" />
        <asp:HiddenField ID="hid_CreatSDTime" runat="server" />
        <asp:HiddenField ID="hid_CreatEDTime" runat="server" />
        <asp:HiddenField ID="hid_PayCode" runat="server" />
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:TemplateColumn HeaderText="Email">
                    <ItemTemplate><asp:CheckBox ID="chk_Email" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="csmBatchNo" HeaderText="批號" />
                <asp:BoundColumn DataField="cplPayCode" HeaderText="付款代碼" />
                <asp:BoundColumn DataField="cplPayName" HeaderText="受款人" />
                <asp:BoundColumn DataField="cplMoney" HeaderText="金額" DataFormatString="{0:#,0}" />
                <asp:BoundColumn DataField="cplCreateTime" HeaderText="建立時間" DataFormatString="{0:yyyy/MM/dd HH:mm:ss}" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
