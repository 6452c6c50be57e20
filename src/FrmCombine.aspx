<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="FrmCombine.aspx.vb" Inherits="UI.Cash.Web.FrmCombine" %>
<%@ Register TagPrefix="tm" Namespace="TM.ServerControl" Assembly="UICashWeb" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>合併轉帳作業</title>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            申請日期 <tm:DatePickerTextBox ID="txtSDate" runat="server" /> ~ <tm:DatePickerTextBox ID="txtEDate" runat="server" />
            <asp:HiddenField ID="hid_SDate" runat="server" />
            <asp:HiddenField ID="hid_EDate" runat="server" />
            撥還批號 <asp:TextBox ID="txtcsmBatchNo" runat="server" />
            付款名單種類 <asp:TextBox ID="txtpayCode" runat="server" />
            <asp:Button ID="txtSearch" runat="server" Text="查詢" />
            <asp:Button ID="txtClear" runat="server" Text="清除" />
        </div>
        <div>
            匯出專戶編號 <asp:DropDownList ID="ddlcsmAccNo" runat="server" />
            匯款日期 <tm:DatePickerTextBox ID="txtcsmDate" runat="server" />
            匯款人員 <asp:TextBox ID="txtcsmUser" runat="server" />
            入帳日期 <tm:DatePickerTextBox ID="txtcsmBillDate" runat="server" />
            <asp:CheckBox ID="cbcsmBillFlag" runat="server" Text="完成入帳" />
            <asp:Button ID="btnSave" runat="server" Text="儲存" />
        </div>
        <asp:GridView ID="GVList" runat="server" AllowPaging="True" PageSize="10" AutoGenerateColumns="False" DataKeyNames="csmYear,csmMainNo">
            <SelectedRowStyle BackColor="#FFFF99" />
            <Columns>
                <asp:CommandField ShowSelectButton="True" SelectText="選取" />
                <asp:BoundField DataField="csmYear" HeaderText="年度" />
                <asp:BoundField DataField="csmMainNo" HeaderText="序號" />
                <asp:BoundField DataField="csmBatchNo" HeaderText="撥還批號" />
                <asp:BoundField DataField="csmSDate" HeaderText="申請日期" />
                <asp:BoundField DataField="csmCnt" HeaderText="筆數" />
                <asp:BoundField DataField="csmMoney" HeaderText="金額" DataFormatString="{0:#,0}" />
                <asp:BoundField DataField="csmAccNo" HeaderText="匯出專戶" />
                <asp:BoundField DataField="csmBillFlag" HeaderText="完成入帳" />
                <asp:TemplateField HeaderText="審核">
                    <ItemTemplate><asp:Label ID="labcsmPassFlag" runat="server" Text='<%# Eval("csmPassFlag") %>' /></ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:Label ID="labGVListMsg" runat="server" />
        <div>
            <asp:Button ID="btnPrtList" runat="server" Text="產生總清單" />
            <asp:Button ID="btnPrtBillList" runat="server" Text="產生銀行入帳清冊" />
            <asp:Button ID="btnMedia" runat="server" Text="產生入帳磁片" />
            <asp:Button ID="btnSendMail" runat="server" Text="寄發入帳通知單" />
        </div>
    </form>
</body>
</html>
