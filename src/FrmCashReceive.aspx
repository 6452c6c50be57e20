<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmCashReceive.aspx.vb" Inherits="UI.Cash.Web.FrmCashReceive" %>
<%@ Register TagPrefix="ca" Namespace="ComponentArt.Web.UI" Assembly="UICashWeb" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>計畫代付(墊)領用</title>
    <script type="text/javascript">
        // 勾選一筆時，同傳票號碼之明細一併勾選/取消
        function checkSelect(wordNum) {
            var src = window.event ? (window.event.target || window.event.srcElement) : null;
            var inputs = document.getElementsByTagName('input');
            for (var i = 0; i < inputs.length; i++) {
                if (inputs[i].type == 'checkbox' && inputs[i].getAttribute('alt') == wordNum && !inputs[i].disabled)
                    inputs[i].checked = src ? src.checked : true;
            }
        }
        // 全選/全不選
        function selectAll(box) {
            var inputs = document.getElementsByTagName('input');
            for (var i = 0; i < inputs.length; i++) {
                if (inputs[i].type == 'checkbox' && inputs[i].getAttribute('alt') != null && !inputs[i].disabled) inputs[i].checked = box.checked;
            }
        }
        // 查詢條件：領用說明關鍵字（空白表示不限）
        function fnCallSearchDialog() {
            var s = prompt('領用說明關鍵字', '');
            document.getElementById('TBFindSql').value = s || '';
        }
        // 開啟掃描/查詢視窗：其將掃描之傳票號碼寫回 txt_acmWordNum 並送回本頁
        function OpenSearchMore(kind) {
            window.open('stubs/Scan.aspx?csmKind=' + kind, 'scan', 'width=500,height=300');
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            月份 <asp:DropDownList ID="DDLSortMonth" runat="server" AutoPostBack="True">
                <asp:ListItem Value="0">全部</asp:ListItem><asp:ListItem Value="1">1月</asp:ListItem><asp:ListItem Value="2">2月</asp:ListItem>
                <asp:ListItem Value="3">3月</asp:ListItem><asp:ListItem Value="4">4月</asp:ListItem><asp:ListItem Value="5">5月</asp:ListItem>
                <asp:ListItem Value="6">6月</asp:ListItem><asp:ListItem Value="7">7月</asp:ListItem><asp:ListItem Value="8">8月</asp:ListItem>
                <asp:ListItem Value="9">9月</asp:ListItem><asp:ListItem Value="10">10月</asp:ListItem><asp:ListItem Value="11">11月</asp:ListItem>
                <asp:ListItem Value="12">12月</asp:ListItem>
            </asp:DropDownList>
            類別 <asp:DropDownList ID="ddl_Sort" runat="server" AutoPostBack="True" />
            付款種類 <asp:DropDownList ID="ddl_PaymentKind" runat="server" AutoPostBack="True">
                <asp:ListItem Value="">全部</asp:ListItem>
            </asp:DropDownList>
            <asp:DropDownList ID="DDLSortDep" runat="server" Visible="False" />
            <asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="尋找領用編號" onfocus="this.select();" />
            <asp:TextBox ID="TBSearchSql2" runat="server" AutoPostBack="True" Text="尋找領用批號" onfocus="this.select();" />
            <input type="hidden" id="TBFindSql" runat="server" />
            <input type="hidden" id="TBOrderTxt" runat="server" />
            <input type="hidden" id="savescrollpos" runat="server" />
            <asp:HiddenField ID="HiddenField1" runat="server" />
            <asp:SqlDataSource ID="sqlds_Unit" runat="server" />
        </div>
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10">
            <SelectedItemStyle BackColor="#FFFFCC" />
            <Columns>
                <asp:ButtonColumn CommandName="Select" ButtonType="LinkButton" Text="選取" />
                <asp:TemplateColumn HeaderText="領用編號">
                    <ItemTemplate><asp:Label ID="LBCsmNo" runat="server" Text='<%# Eval("csmNo") %>' ToolTip='<%# Eval("csmNo") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="BatchNo" HeaderText="批號" />
                <asp:TemplateColumn HeaderText="類別">
                    <ItemTemplate><asp:Label ID="LBSort" runat="server" Text='<%# Eval("csName") %>' ToolTip='<%# Eval("csCode") & "," & Eval("crCode") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="csmSDate" HeaderText="請示日期" />
                <asp:BoundColumn DataField="crName" HeaderText="收款人" />
                <asp:BoundColumn DataField="csmCnt" HeaderText="筆數" />
                <asp:BoundColumn DataField="csmMoney" HeaderText="金額" DataFormatString="{0:#,0}" />
                <asp:BoundColumn DataField="csmMemo" HeaderText="摘要" />
            </Columns>
        </asp:DataGrid>
        <div>
            年度 <asp:TextBox ID="TBCsmYear" runat="server" ReadOnly="True" Columns="4" />
            領用編號 <asp:TextBox ID="TBCsmNo" runat="server" ReadOnly="True" Columns="6" />
            批號 <asp:TextBox ID="txtBatchNo" runat="server" ReadOnly="True" Columns="8" />
            筆數 <asp:TextBox ID="TBCsmCnt" runat="server" ReadOnly="True" Columns="4" />
            金額 <asp:TextBox ID="TBCsmMoney" runat="server" ReadOnly="True" Columns="10" /><br />
            類別 <asp:DropDownList ID="ddl_SortList" runat="server" AutoPostBack="True" />
            收款人 <asp:DropDownList ID="ddl_cashRoster" runat="server" AutoPostBack="True" />
            請示日期 <asp:TextBox ID="TBCsmDate" runat="server" Columns="10" /> <ca:Calendar ID="UCDate" runat="server" />
            付款日期 <asp:TextBox ID="txtcsmPayDate" runat="server" Columns="10" /> <ca:Calendar ID="UCDate2" runat="server" /><br />
            摘要 <asp:TextBox ID="TBMemo" runat="server" Columns="60" />
            <input type="button" id="BtnPhrase" runat="server" value="片語" onclick="var t=prompt('片語','');if(t)document.getElementById('TBMemo').value+=t;" />
            <asp:TextBox ID="txt_csmKind" runat="server" style="display:none" />
            傳票號碼 <asp:TextBox ID="txt_acmWordNum" runat="server" AutoPostBack="True" Columns="10" />
            <input type="button" id="ibtn_FromScan" runat="server" value="掃描" onclick="window.open('stubs/Scan.aspx','scan','width=500,height=300');" />
            <input type="button" id="ibtnSearchAcmWordNum" runat="server" value="查詢傳票" />
            <asp:Button ID="btn_Reload" runat="server" Text="重新檢核" />
            <asp:Label ID="Label1" runat="server" />
        </div>
        <asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="False" ShowHeader="True">
            <Columns>
                <asp:TemplateColumn>
                    <HeaderTemplate><asp:CheckBox ID="CBdgSelectAll1" runat="server" onclick="selectAll(this);" /></HeaderTemplate>
                    <ItemTemplate>
                        <input type="checkbox" id="CBdgSelect" runat="server" />
                        <asp:Label ID="labacmYear" runat="server" Visible="False" Text='<%# Eval("acmYear") %>' />
                        <asp:Label ID="labacmNo" runat="server" Visible="False" Text='<%# Eval("acmNo") %>' />
                        <asp:Label ID="labacvNo" runat="server" Visible="False" Text='<%# Eval("acvNo") %>' />
                        <asp:Label ID="labacmNo1" runat="server" Visible="False" Text='<%# Eval("acmNo1") %>' />
                        <asp:Label ID="labacvNo1" runat="server" Visible="False" Text='<%# Eval("acvNo1") %>' />
                        <asp:Label ID="labacmNo2" runat="server" Visible="False" Text='<%# Eval("acmNo2") %>' />
                        <asp:Label ID="labacvNo2" runat="server" Visible="False" Text='<%# Eval("acvNo2") %>' />
                        <asp:Label ID="labacpPayYear" runat="server" Visible="False" Text='<%# Eval("acpPayYear") %>' />
                        <asp:Label ID="labacpPayNo" runat="server" Visible="False" Text='<%# Eval("acpPayNo") %>' />
                        <asp:Label ID="labacvSubNo" runat="server" Visible="False" Text='<%# Eval("acvSubNo") %>' />
                        <asp:Label ID="labacmNoPrv" runat="server" Visible="False" Text='<%# Eval("acmNoPrv") %>' />
                        <asp:Label ID="labOrderFlag" runat="server" Visible="False" Text='<%# Eval("OrderFlag") %>' />
                        <asp:Label ID="LBIsReturn" runat="server" Visible="False" Text='<%# Eval("IsReturn") %>' />
                        <asp:Label ID="LBdgAcmYear" runat="server" Visible="False" Text='<%# Eval("acmYear") %>' />
                        <asp:Label ID="LBdgPlnPlanCode" runat="server" Visible="False" Text='<%# Eval("plnPlanCode") %>' />
                        <asp:Label ID="LBdgUnitNo" runat="server" Visible="False" Text='<%# Eval("UnitNo") %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="傳票號碼">
                    <ItemTemplate><asp:HyperLink ID="linkacmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' ToolTip='<%# Eval("acmWordNum") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="計畫">
                    <ItemTemplate><asp:Label ID="lab_plnPlanName" runat="server" Text='<%# Eval("plnPlanName") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="用途別">
                    <ItemTemplate><asp:Label ID="lab_oulOutlayName" runat="server" Text='<%# Eval("oulOutlayName") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="金額">
                    <ItemTemplate><asp:Label ID="LBdgMoney" runat="server" Text='<%# String.Format("{0:#,0}", Eval("acvMoney")) %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="傳票">
                    <ItemTemplate><asp:Label ID="lbAcpGroupNo" runat="server" Text='<%# Eval("acpGroupNo") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="付款">
                    <ItemTemplate><asp:LinkButton ID="lbtn_acmWordNum" runat="server" Text="付款作業" ToolTip='<%# Eval("acmWordNum") %>' CssClass='<%# Container.ItemIndex %>' OnClick="BtnSetCode_Click" /></ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <div>
            <asp:Button ID="BtnAdd" runat="server" Text="新增" />
            <asp:Button ID="BtnEdit" runat="server" Text="修改" />
            <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
            <asp:Button ID="BtnSave" runat="server" Text="儲存" />
            <asp:Button ID="BtnCancel" runat="server" Text="取消" />
            <asp:Button ID="BtnSearch" runat="server" Text="查詢" />
            <asp:Button ID="BtnPrint" runat="server" Text="列印" OnClientClick="window.print();" />
        </div>
    </form>
</body>
</html>
