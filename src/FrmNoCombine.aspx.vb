' Lists cash payment detail rows for the session's default year, filtered by expense-kind
' checkboxes and a date range, and prints the ticked rows to an Excel report. Page_Load loads
' session defaults and the csmKind menu value on every request, but binds the grid only on first
' load. The search button checks the date range and rebinds through BindGVData, which turns the
' checkboxes and normalized dates into filters for ActCashDT.GetCashDtlDT. btnPrint_Click reads
' values back from the bound grid's row controls, copies each ticked row into a report table and
' adds a separate one-row total table.
Imports DB.Cash.DAT
Imports System.Web.UI.WebControls
Imports MyClassLibrary
Imports System.Data.SqlClient
Imports ToolsFun
Imports DB.BaseSql.DAT
Imports DB.Base.BIZ
Imports MyDBTools
Imports MyLibrary
Imports ExcelHelper
Imports TM
Imports System.Data

Public Class FrmNoCombine
    Inherits System.Web.UI.Page

#Region "公用變數"
    ''' <summary>
    ''' These are reloaded from session on every request, postbacks included, so each handler sees
    ''' the current values.
    ''' </summary>
    Dim intDefYear As Integer      '基準年
    Dim intDefMonth As Integer     '基準月
    Dim strDefUserName As String   '使用者名稱
    Dim strCsmKind As String       '現金出帳類別
#End Region

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        strDefUserName = Session("Default_UserName")
        strCsmKind = GetMenuMnuMode.GetMenuModeKeyVal("csmKind")

        If Not IsPostBack Then
            ' For example, default year 112 and month 3 give 2023/03/01; the end date starts
            ' empty.
            txtSDate.Text = (intDefYear + 1911).ToString & "/" & intDefMonth.ToString("00") & "/01"
            BindGVData()
        End If
    End Sub

    Private Sub BindGVData()
        Dim strCsdKind As String = ""
        ' Builds a quoted, comma-separated kind list for the query. For example, Taxi and Fee
        ' ticked give 'Taxi','Fee1','Fee2' once the trailing comma is cut; with nothing ticked the
        ' list stays empty.
        If cbTaxi.Checked Then strCsdKind &= "'Taxi',"
        If cbTrl1.Checked Then strCsdKind &= "'Trl1',"
        If cbStudy.Checked Then strCsdKind &= "'Study',"
        If cbFee.Checked Then strCsdKind &= "'Fee1','Fee2',"
        If strCsdKind <> "" Then strCsdKind = Left(strCsdKind, strCsdKind.Length - 1)

        Dim strSqlWhere As String = ""
        Dim strSDate As String = FormatFilterDate(txtSDate.Text)
        Dim strEDate As String = FormatFilterDate(txtEDate.Text)
        ' Dates reach the filter only after FormatFilterDate turns them into yyyy/MM/dd, and an
        ' empty or unparseable box adds no bound.
        If Not String.IsNullOrEmpty(strSDate) Then strSqlWhere &= " AND P.acpMarkDate>='" & strSDate & "'"
        If Not String.IsNullOrEmpty(strEDate) Then strSqlWhere &= " AND P.acpMarkDate<='" & strEDate & "'"
        Dim DtTmp As New DataTable
        '現金支付主檔【出帳類別:現金】
        DtTmp = ActCashDT.GetCashDtlDT(intDefYear, 0, "2", "1", "cashDtl", Nothing, strSqlWhere, Nothing, Nothing, Nothing, strCsmKind, 0, "1", Nothing, Nothing, False, strCsdKind)

        GVList.DataSource = DtTmp
        GVList.DataBind()
        labGVListMsg.Text = "共 " & DtTmp.Rows.Count & " 筆資料"
    End Sub

    ''' <summary>
    ''' Parses with the current culture and returns yyyy/MM/dd. Empty or unparseable text returns an
    ''' empty string, which callers treat as no date.
    ''' </summary>
    Private Function FormatFilterDate(ByVal pText As String) As String
        Dim dtValue As DateTime
        If String.IsNullOrEmpty(pText) Then Return ""
        If Not DateTime.TryParse(pText.Trim(), dtValue) Then Return ""
        Return dtValue.ToString("yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' 日期檢查
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Sub txtSearch_Click(sender As Object, e As EventArgs) Handles txtSearch.Click
        ' An unparseable end date becomes an empty string, which sorts before any start date and
        ' so shows the message. An unparseable start date alone never does.
        If Not String.IsNullOrEmpty(txtEDate.Text) AndAlso Not String.IsNullOrEmpty(txtSDate.Text) Then
            ' Compares both dates in the zero-padded yyyy/MM/dd form, so 2021/5/1 comes before 2021/10/1.
            If FormatFilterDate(txtEDate.Text) < FormatFilterDate(txtSDate.Text) Then
                WebMsgFun.Show("報銷日期(迄)不得小於報銷日期(起)。")
                Exit Sub
            End If
        End If

        BindGVData()
    End Sub

    ''' <summary>
    ''' 清除
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Sub txtClear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txtClear.Click
        ' Only the filters are cleared; nothing rebinds here, so the grid keeps its previous
        ' results until the next search.
        txtSDate.Text = ""    '報銷日期(起)
        txtEDate.Text = ""    '報銷日期(迄)
        cbTaxi.Checked = False
        cbTrl1.Checked = False
        cbStudy.Checked = False
        cbFee.Checked = False
    End Sub

    ''' <summary>
    ''' 列印
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Sub btnPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPrint.Click

        Dim dtOrg As New DataTable
        dtOrg = ReportCombine.GetOrgName()
        Dim strOrgName As String = ""
        ' With no organization row, the report's org name column stays empty.
        If dtOrg.Rows.Count > 0 Then
            strOrgName = dtOrg.Rows(0).Item("sysOrgName")
        End If
        Dim dtData As New DataTable
        dtData.Columns.Add("sysOrgName")
        dtData.Columns.Add("RptTitle")
        dtData.Columns.Add("acmWordNum")
        dtData.Columns.Add("KidName")
        dtData.Columns.Add("acpMarkDateTW")
        dtData.Columns.Add("empDepName")
        dtData.Columns.Add("empNum")
        dtData.Columns.Add("payName")
        dtData.Columns.Add("acvPassMoney")
        dtData.Columns.Add("FullPlanOulName")
        Dim sumMoney As Double = 0
        Dim itemMoney As Double = 0
        Dim selDetail As String = "0" '是否勾選
        ' Values are read back from the grid's controls, so only rows from the last BindGVData can
        ' be printed.
        For Each gvRow As GridViewRow In GVList.Rows
            selDetail = DataFun.CTypeObject(gvRow.FindControl("cbSelect"), False)
            If selDetail = "1" Then
                ' Money text that fails to parse counts as 0, both in the row and in the total.
                Double.TryParse(DataFun.CTypeObject(gvRow.FindControl("labacvPassMoney"), False), itemMoney)
                sumMoney += itemMoney
                Dim drData As DataRow = dtData.NewRow
                drData.Item("sysOrgName") = strOrgName
                drData.Item("RptTitle") = "員工一般費用"
                drData.Item("acmWordNum") = DataFun.CTypeObject(gvRow.FindControl("labacmWordNum"), False)
                drData.Item("KidName") = DataFun.CTypeObject(gvRow.FindControl("labKidName"), False)
                drData.Item("acpMarkDateTW") = DataFun.CTypeObject(gvRow.FindControl("labacpMarkDateTW"), False)
                drData.Item("empDepName") = DataFun.CTypeObject(gvRow.FindControl("labempDepName"), False)
                drData.Item("empNum") = DataFun.CTypeObject(gvRow.FindControl("labempNum"), False)
                drData.Item("payName") = DataFun.CTypeObject(gvRow.FindControl("labpayName"), False)
                ' #,0 rounds to whole units and adds thousands separators; for example, 1234567.6
                ' prints as 1,234,568.
                drData.Item("acvPassMoney") = itemMoney.ToString("#,0")
                ' Removes every <br> from the plan and outlay labels, matching case exactly, and
                ' joins the two with a space.
                drData.Item("FullPlanOulName") = Replace(DataFun.CTypeObject(gvRow.FindControl("labplnPlanName"), False), "<br>", "", 1, , CompareMethod.Binary) & " " & Replace(DataFun.CTypeObject(gvRow.FindControl("laboulOutlayName"), False), "<br>", "", 1, , CompareMethod.Binary)
                dtData.Rows.Add(drData)
            End If
        Next

        ' The total goes in its own one-row table under 合計. It is summed before rounding, so it
        ' can differ from adding up the printed row amounts.
        Dim DtSum As New DataTable
        DtSum.Columns.Add("合計")
        Dim drSum As DataRow = DtSum.NewRow
        drSum.Item("合計") = sumMoney.ToString("#,0")
        DtSum.Rows.Add(drSum)

        Dim dsData As New DataSet
        dsData.Merge(dtData)
        dsData.Merge(DtSum)

        ' Exports only when at least one row was ticked; the total table is never exported on its
        ' own.
        If dtData.Rows.Count > 0 Then
            ExcelHelper.ShowExcelObj.ShowExcel(dsData, "Combine03.xls", Nothing, True, Nothing, True, Nothing, 1, 0, "1", Nothing, True, Nothing, Nothing, Nothing)
        Else
            WebMsgFun.Show("無資料可列印。")
            Exit Sub
        End If

    End Sub

End Class
