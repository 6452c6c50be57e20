<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="FrmCashReturn.aspx.vb" Inherits="UI.Cash.Web.FrmCashReturn" %>
<%@ Register TagPrefix="ca" Namespace="ComponentArt.Web.UI" Assembly="UICashWeb" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>撥還作業</title>
    <script type="text/javascript">
        function el(id) { return document.getElementById(id); }
        // 同一傳票（acmWordNum）之明細一起勾選，並重算筆數與金額
        function checkSelect(word) { groupCheck('CBdgSelect', word); sumSelect(); }
        function checkSelectPass(word) { groupCheck('CBdgPassFlag', word); }
        function groupCheck(name, word) {
            var e = window.event, src = e ? (e.target || e.srcElement) : null, boxes = document.getElementsByTagName('input');
            for (var i = 0; src && i < boxes.length; i++)
                if (boxes[i].type == 'checkbox' && boxes[i].id.indexOf(name) >= 0 && boxes[i].getAttribute('alt') == word && !boxes[i].disabled) boxes[i].checked = src.checked;
        }
        function sumSelect() {
            var boxes = document.getElementsByTagName('input'), cnt = 0, money = 0;
            for (var i = 0; i < boxes.length; i++)
                if (boxes[i].type == 'checkbox' && boxes[i].id.indexOf('CBdgSelect') >= 0 && boxes[i].id.indexOf('CBdgSelectAll') < 0 && boxes[i].checked) { cnt++; money += parseFloat(boxes[i].value) || 0; }
            el('TBCsmCnt').value = cnt; el('TBCsmMoney').value = money;
        }
        function selectAll(name, on) {
            var boxes = document.getElementsByTagName('input');
            for (var i = 0; i < boxes.length; i++)
                if (boxes[i].type == 'checkbox' && boxes[i].id.indexOf(name) >= 0 && !boxes[i].disabled) boxes[i].checked = on;
            sumSelect();
        }
        // 查詢條件：撥還說明關鍵字（空白表示不限）
        function fnCallSearchDialog() {
            var s = prompt('撥還說明關鍵字', '');
            el('TBFindSql').value = s || '';
        }
        // 掃描/尋找傳票：開啟掃描視窗，其結果寫回 txt_acmWordNum 後送回
        function OpenSearchMore(kind) { window.open('stubs/Scan.aspx?csmKind=' + kind, 'scan', 'width=500,height=300'); }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <input type="hidden" id="savescrollpos" runat="server" />
        <input type="hidden" id="TBFindSql" runat="server" />
        <input type="hidden" id="TBOrderTxt" runat="server" />
        <asp:HiddenField ID="hdfPayVisaBatchNo" runat="server" />
        <div style="display:none">
            <asp:TextBox ID="txt_Point" runat="server" /><asp:TextBox ID="txt_csmKind" runat="server" /><asp:TextBox ID="txtStatus" runat="server" />
            <ca:Calendar ID="UCSDate" runat="server" /><ca:Calendar ID="UCEDate" runat="server" />
        </div>
        <asp:SqlDataSource ID="sqlds_Unit" runat="server" ConnectionString="<%$ ConnectionStrings:CashDB %>" ProviderName="System.Data.SqlClient"
            SelectCommand="SELECT dptCode, dptName FROM codDepartName ORDER BY dptCode" />
        <table>
            <tr>
                <td style="vertical-align:top">
                    月份 <asp:DropDownList ID="DDLSortMonth" runat="server" AutoPostBack="True">
                        <asp:ListItem Value="0">全部</asp:ListItem><asp:ListItem Value="1">1月</asp:ListItem><asp:ListItem Value="2">2月</asp:ListItem>
                        <asp:ListItem Value="3">3月</asp:ListItem><asp:ListItem Value="4">4月</asp:ListItem><asp:ListItem Value="5">5月</asp:ListItem>
                        <asp:ListItem Value="6">6月</asp:ListItem><asp:ListItem Value="7">7月</asp:ListItem><asp:ListItem Value="8">8月</asp:ListItem>
                        <asp:ListItem Value="9">9月</asp:ListItem><asp:ListItem Value="10">10月</asp:ListItem><asp:ListItem Value="11">11月</asp:ListItem>
                        <asp:ListItem Value="12">12月</asp:ListItem>
                    </asp:DropDownList>
                    類別 <asp:DropDownList ID="ddl_Sort" runat="server" AutoPostBack="True" />
                    審核 <asp:DropDownList ID="ddl_PassFlag" runat="server" AutoPostBack="True">
                        <asp:ListItem Value="">全部</asp:ListItem><asp:ListItem Value="0">未審核</asp:ListItem><asp:ListItem Value="1">已審核</asp:ListItem>
                    </asp:DropDownList>
                    單位 <asp:DropDownList ID="DDLSortDep" runat="server" AutoPostBack="True" DataSourceID="sqlds_Unit" DataTextField="dptName" DataValueField="dptCode" />
                    <br />
                    <asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="尋找撥還批號" onfocus="this.select();" />
                    <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10">
                        <SelectedItemStyle BackColor="#FFFF99" />
                        <Columns>
                            <asp:ButtonColumn CommandName="Select" Text="選" ButtonType="LinkButton" />
                            <asp:TemplateColumn HeaderText="撥還批號">
                                <ItemTemplate><asp:Label ID="LBSort" runat="server" Text='<%# Eval("BatchNo") %>' ToolTip='<%# Eval("csCode") & "," & Eval("crCode") %>' /></ItemTemplate>
                            </asp:TemplateColumn>
                            <asp:BoundColumn DataField="csmNo" HeaderText="編號" />
                            <asp:BoundColumn DataField="csmSDate" HeaderText="撥還日期" />
                            <asp:BoundColumn DataField="csmCnt" HeaderText="筆數" />
                            <asp:BoundColumn DataField="csmMoney" HeaderText="金額" DataFormatString="{0:#,0}" />
                            <asp:BoundColumn DataField="csmMemo" HeaderText="說明" />
                            <asp:BoundColumn DataField="csmPassFlag" HeaderText="審核" />
                            <asp:BoundColumn DataField="csmUnitPassFlag" HeaderText="單位確認" />
                            <asp:TemplateColumn HeaderText="建檔人">
                                <ItemTemplate><asp:Label ID="LBCreateUser" runat="server" Text='<%# Eval("csmCreateUser") %>' /></ItemTemplate>
                            </asp:TemplateColumn>
                            <asp:BoundColumn DataField="MTH" HeaderText="月" />
                        </Columns>
                    </asp:DataGrid>
                </td>
                <td style="vertical-align:top">
                    <asp:Button ID="BtnAdd" runat="server" Text="新增" />
                    <asp:Button ID="BtnEdit" runat="server" Text="修改" />
                    <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
                    <asp:Button ID="BtnSave" runat="server" Text="存檔" />
                    <asp:Button ID="BtnCancel" runat="server" Text="取消" />
                    <asp:Button ID="BtnSearch" runat="server" Text="查詢" />
                    <asp:Button ID="BtnPrint" runat="server" Text="列印" OnClientClick="window.print();" />
                    <asp:Button ID="btnDetailPass" runat="server" Text="明細帳審核" />
                    <asp:Button ID="btn_Reload" runat="server" Text="重新檢核" />
                    <br />
                    年度 <asp:TextBox ID="TBCsmYear" runat="server" ReadOnly="True" Width="40" />
                    撥還編號 <asp:TextBox ID="TBCsmBatchNo" runat="server" ReadOnly="True" Width="80" />
                    撥還批號 <asp:TextBox ID="TBBatchNo" runat="server" ReadOnly="True" Width="80" />
                    筆數 <asp:TextBox ID="TBCsmCnt" runat="server" Width="40" />
                    金額 <asp:TextBox ID="TBCsmMoney" runat="server" Width="90" />
                    <br />
                    撥還日期 <asp:TextBox ID="TBCsmSDate" runat="server" Width="80" /> ~ <asp:TextBox ID="TBCsmEDate" runat="server" Width="80" />
                    說明 <asp:TextBox ID="TBMemo" runat="server" Width="240" />
                    <input type="button" id="BtnPhrase" runat="server" value="片語" onclick="var s = prompt('片語', ''); if (s) el('TBMemo').value += s;" />
                    <br />
                    類別 <asp:DropDownList ID="ddl_SortList" runat="server" AutoPostBack="True" />
                    收款人 <asp:DropDownList ID="ddl_cashRoster" runat="server" AutoPostBack="True" />
                    <asp:CheckBox ID="cbCskUser" runat="server" Text="只列本人" />
                    付款名單種類 <asp:DropDownList ID="ddlcsmPayNameKind" runat="server">
                        <asp:ListItem Value="0">現金(一般)</asp:ListItem><asp:ListItem Value="1">學資金</asp:ListItem><asp:ListItem Value="2">現金(員工收據)</asp:ListItem>
                        <asp:ListItem Value="3">稿酬,講稿酬</asp:ListItem><asp:ListItem Value="4">獎學金</asp:ListItem><asp:ListItem Value="5">其他</asp:ListItem>
                    </asp:DropDownList>
                    <br />
                    <asp:CheckBox ID="CBAccPassFlag" runat="server" Text="審核" />
                    <asp:CheckBox ID="CBAccUnitPassFlag" runat="server" Text="單位主管確認" />
                    審核日期 <asp:TextBox ID="TXTpassDate" runat="server" Width="80" />
                    傳票號 <asp:Label ID="LBFK_VisaNo" runat="server" />
                    <asp:Label ID="Label1" runat="server" />
                    <br />
                    傳票號碼 <asp:TextBox ID="txt_acmWordNum" runat="server" AutoPostBack="True" Width="100" />
                    <input type="button" id="ibtn_FromScan" runat="server" value="掃描" onclick="OpenSearchMore(el('txt_csmKind').value);" />
                    <input type="button" id="ibtnSearchAcmWordNum" runat="server" value="尋找傳票" />
                    <asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="False" ShowHeader="True">
                        <Columns>
                            <asp:TemplateColumn>
                                <HeaderTemplate><asp:CheckBox ID="CBdgSelectAll1" runat="server" onclick="selectAll('CBdgSelect', this.checked);" /></HeaderTemplate>
                                <ItemTemplate><input type="checkbox" id="CBdgSelect" runat="server" value='<%# Eval("acvMoney") %>' /></ItemTemplate>
                            </asp:TemplateColumn>
                            <asp:TemplateColumn HeaderText="審核">
                                <HeaderTemplate><asp:CheckBox ID="CBdgSelectAll2" runat="server" onclick="selectAll('CBdgPassFlag', this.checked);" Text="審核" /></HeaderTemplate>
                                <ItemTemplate><input type="checkbox" id="CBdgPassFlag" runat="server" /></ItemTemplate>
                            </asp:TemplateColumn>
                            <asp:TemplateColumn HeaderText="退回原因">
                                <ItemTemplate><asp:TextBox ID="txt_RejectCause" runat="server" Width="120" /></ItemTemplate>
                            </asp:TemplateColumn>
                            <asp:TemplateColumn HeaderText="傳票號碼">
                                <ItemTemplate>
                                    <asp:LinkButton ID="LBdgAcmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' ToolTip='<%# Eval("acmWordNum") %>'
                                        CssClass='<%# Container.ItemIndex %>' OnClick="BtnSetCode_Click" />
                                    <asp:HyperLink ID="linkacmWordNum" runat="server" ToolTip='<%# Eval("acmWordNum") %>' />
                                    <span style="display:none">
                                        <asp:Label ID="LBdgAcmYear" runat="server" Text='<%# Eval("acmYear") %>' /><asp:Label ID="LBdgAcmNo" runat="server" Text='<%# Eval("acmNo") %>' />
                                        <asp:Label ID="LBdgAcvNo" runat="server" Text='<%# Eval("acvNo") %>' /><asp:Label ID="LBdgAcmNo1" runat="server" Text='<%# Eval("acmNo1") %>' />
                                        <asp:Label ID="LBdgAcvNo1" runat="server" Text='<%# Eval("acvNo1") %>' /><asp:Label ID="LBdgAcmNo2" runat="server" Text='<%# Eval("acmNo2") %>' />
                                        <asp:Label ID="LBdgAcvNo2" runat="server" Text='<%# Eval("acvNo2") %>' /><asp:Label ID="LBdgAcpPayYear" runat="server" Text='<%# Eval("acpPayYear") %>' />
                                        <asp:Label ID="LBdgAcpPayNo" runat="server" Text='<%# Eval("acpPayNo") %>' /><asp:Label ID="LBdgAcvSubNo" runat="server" Text='<%# Eval("acvSubNo") %>' />
                                        <asp:Label ID="LBdgAcpPayNo1" runat="server" Text='<%# Eval("acpPayNo1") %>' /><asp:Label ID="LBdgAcvSubNo1" runat="server" Text='<%# Eval("acvSubNo1") %>' />
                                        <asp:Label ID="LBdgAcmNoPrv" runat="server" Text='<%# Eval("acmNoPrv") %>' /><asp:Label ID="LBdgFK_DetailNo" runat="server" Text='<%# Eval("FK_DetailNo") %>' />
                                        <asp:Label ID="LBdgPlnPlanCode" runat="server" Text='<%# Eval("plnPlanCode") %>' /><asp:Label ID="LBdgUnitNo" runat="server" Text='<%# Eval("UnitNo") %>' />
                                    </span>
                                </ItemTemplate>
                            </asp:TemplateColumn>
                            <asp:BoundColumn DataField="payName" HeaderText="受款人" />
                            <asp:TemplateColumn HeaderText="計畫/用途別">
                                <ItemTemplate><asp:Label ID="lab_plnPlanName" runat="server" Text='<%# Eval("plnPlanName") %>' /> <asp:Label ID="lab_oulOutlayName" runat="server" Text='<%# Eval("oulOutlayName") %>' /></ItemTemplate>
                            </asp:TemplateColumn>
                            <asp:TemplateColumn HeaderText="金額">
                                <ItemTemplate><asp:Label ID="LBdgMoney" runat="server" Text='<%# String.Format("{0:#,0}", Eval("acvMoney")) %>' /></ItemTemplate>
                            </asp:TemplateColumn>
                            <asp:TemplateColumn HeaderText="撥還批號">
                                <ItemTemplate><asp:Label ID="lbAcpGroupNo" runat="server" Text='<%# Eval("acpGroupNo") %>' /></ItemTemplate>
                            </asp:TemplateColumn>
                        </Columns>
                    </asp:DataGrid>
                </td>
            </tr>
        </table>
    </form>
</body>
</html>
