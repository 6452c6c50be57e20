<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="FrmNoCombine.aspx.vb" Inherits="UI.Cash.Web.FrmNoCombine" %>
<%@ Register TagPrefix="tm" Namespace="TM.ServerControl" Assembly="UICashWeb" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>未合併報銷明細</title>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            報銷日期 <tm:DatePickerTextBox ID="txtSDate" runat="server" /> ~ <tm:DatePickerTextBox ID="txtEDate" runat="server" />
            <asp:CheckBox ID="cbTaxi" runat="server" Text="計程車費" />
            <asp:CheckBox ID="cbTrl1" runat="server" Text="差旅費" />
            <asp:CheckBox ID="cbStudy" runat="server" Text="進修費" />
            <asp:CheckBox ID="cbFee" runat="server" Text="一般費用" />
            <asp:Button ID="txtSearch" runat="server" Text="查詢" />
            <asp:Button ID="txtClear" runat="server" Text="清除" />
            <asp:Button ID="btnPrint" runat="server" Text="列印" />
        </div>
        <asp:GridView ID="GVList" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:TemplateField HeaderText="選取">
                    <ItemTemplate><asp:CheckBox ID="cbSelect" runat="server" /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="傳票號碼">
                    <ItemTemplate><asp:Label ID="labacmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="類別">
                    <ItemTemplate><asp:Label ID="labKidName" runat="server" Text='<%# Eval("KidName") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="報銷日期">
                    <ItemTemplate><asp:Label ID="labacpMarkDateTW" runat="server" Text='<%# Eval("acpMarkDateTW") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="單位">
                    <ItemTemplate><asp:Label ID="labempDepName" runat="server" Text='<%# Eval("empDepName") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="員工編號">
                    <ItemTemplate><asp:Label ID="labempNum" runat="server" Text='<%# Eval("empNum") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="受款人">
                    <ItemTemplate><asp:Label ID="labpayName" runat="server" Text='<%# Eval("payName") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="金額">
                    <ItemTemplate><asp:Label ID="labacvPassMoney" runat="server" Text='<%# Eval("acvPassMoney") %>' /></ItemTemplate>
                </asp:TemplateField>
                <asp:TemplateField HeaderText="計畫／用途">
                    <ItemTemplate>
                        <asp:Label ID="labplnPlanName" runat="server" Text='<%# Eval("plnPlanName") %>' />
                        <asp:Label ID="laboulOutlayName" runat="server" Text='<%# Eval("oulOutlayName") %>' />
                    </ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:Label ID="labGVListMsg" runat="server" />
    </form>
</body>
</html>
