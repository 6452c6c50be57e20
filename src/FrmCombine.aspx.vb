' Lets a user filter payment batches by date range, batch number and pay code, pick one grid row,
' edit that row's remittance settings (outgoing account, remittance date, clerk, bill date,
' completion flag), and then print reports, send notices or open the transfer-file page. Every
' action handler first requires a selected row and reads the year and main number from its two
' DataKeys. The bill list, mail and media actions also refuse rows whose pass flag is "0". Saving
' runs through SaveCashPayName1, which validates the form and writes a one-row table built by
' CollectCashPayName1.
Imports MyClassLibrary.DataFun
Imports MyClassLibrary.GetMenuMnuMode
Imports MyClassLibrary.BindCtrl
Imports DB.Cash.DAT.cashPayName1
Imports DB.Cash.DAT.cashPayNameList1
Imports DB.Cash.DAT.basBankDFTop
Imports ToolsFun
Imports DB.Cash.DAT.ReportCombine
Imports ExcelHelper.ShowExcelObj

Partial Public Class FrmCombine
    Inherits System.Web.UI.Page

    '預設年月
    Dim intDefYear As Integer
    ''' <summary>
    ''' Page instances are rebuilt on each request, so these fields hold values only for the current
    ''' request and Page_Load refills them every time.
    ''' </summary>
    Dim intDefMonth As Integer
    '登入者姓名
    Dim strLoginUserName As String
    'CSM_KIND
    Dim strCsmKind As String

    ''' <summary>
    ''' Session defaults and the mode key are read on every request, postbacks included, because the
    ''' other handlers use these fields.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        strLoginUserName = Session("Login_UserName")
        strCsmKind = MyClassLibrary.GetMenuMnuMode.GetMenuModeKeyVal("csmKind")
        '初始載入
        If IsPostBack = False Then
            ' A default year of 112 and a month of 3 give "2023/03/01". The hidden field keeps a
            ' copy of the start date.
            txtSDate.Text = (intDefYear + 1911).ToString & "/" & intDefMonth.ToString("00") & "/01"
            hid_SDate.Value = txtSDate.Text


            ' The first search uses only the default start date, since the end date, batch number
            ' and pay code are still empty.
            BindGVData()
            txtcsmUser.Text = strLoginUserName
            txtcsmDate.Text = Date.Now.ToString("yyyy/MM/dd")
            txtcsmBillDate.Text = Date.Now.ToString("yyyy/MM/dd")

            '銀行代號
            BindDDLAccNo()

        End If


    End Sub

    ''' <summary>
    ''' 資料繫結
    ''' </summary>
    ''' <remarks></remarks> 
    Private Sub BindGVData()
        Dim dt As New DataTable
        dt = SelectCashPayName1DT(intDefYear, strCsmKind, strLoginUserName, "", txtSDate.Text, txtEDate.Text, txtcsmBatchNo.Text, txtpayCode.Text.Trim)
        GVList.DataSource = dt
        ' Resetting the selection on every rebind means the action buttons refuse to work until
        ' the user picks a row again.
        GVList.SelectedIndex = -1
        GVList.DataBind()
        ' The count is the total number of rows in the table, not only the rows on the current
        ' grid page.
        labGVListMsg.Text = "共 " & dt.Rows.Count & " 筆資料"
    End Sub

    Protected Sub GVList_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles GVList.PageIndexChanging
        ' Rebinding after a page change also clears the selection, through BindGVData.
        GVList.PageIndex = e.NewPageIndex
        BindGVData()
    End Sub

    Protected Sub GVList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles GVList.SelectedIndexChanged
        Dim intYear As Integer = 0
        Dim intMainNo As Integer = 0

        ' Key 0 is the year and key 1 is the main number; if TryParse fails, the value stays 0.
        Integer.TryParse(GVList.DataKeys(GVList.SelectedIndex)(0).ToString, intYear)
        Integer.TryParse(GVList.DataKeys(GVList.SelectedIndex)(1).ToString, intMainNo)

        Dim dtCashPayName1 As New DataTable
        ' The form is filled from the first returned row only. When no row comes back, the fields
        ' keep whatever they held before.
        dtCashPayName1 = DB.Cash.DAT.cashPayName1.SelectCashPayName1DT(intYear, intMainNo, 0)
        If dtCashPayName1.Rows.Count > 0 Then
            ddlcsmAccNo.SelectedValue = dtCashPayName1.Rows(0)("csmAccNo").ToString
            txtcsmDate.Text = dtCashPayName1.Rows(0)("csmDate").ToString
            txtcsmUser.Text = dtCashPayName1.Rows(0)("csmUser").ToString
            txtcsmBillDate.Text = dtCashPayName1.Rows(0)("csmBillDate").ToString
            SetObjCtrlVal(cbcsmBillFlag, dtCashPayName1.Rows(0)("csmBillFlag").ToString, "")
            ' A record with no clerk falls back to the logged-in user, so the save check on the
            ' clerk passes by default.
            If txtcsmUser.Text = "" Then txtcsmUser.Text = strLoginUserName
        End If

    End Sub

    ''' <summary>
    ''' 繫結匯出銀行專戶編號
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BindDDLAccNo()
        Dim dt As New DataTable
        dt = SelectBasBankDFTopDT()
        ' Bank names are shown as text and bank numbers are used as values.
        BindListCtrlDT(ddlcsmAccNo, "BankName", "BankNo", dt)
        ' A blank item goes in at index 0, so a SelectedValue of "" means no account was chosen;
        ' btnMedia_Click and SaveCashPayName1 both test for this.
        SetListItem(ddlcsmAccNo, "", "", 0)
    End Sub

    ''' <summary>
    ''' 產生總清單
    ''' </summary> 
    Protected Sub btnPrtList_Click(sender As Object, e As EventArgs) Handles btnPrtList.Click
        ' Unlike the other outputs, the summary list does not check the pass flag.
        If GVList.SelectedIndex = -1 Then
            WebMsgFun.Show("請先選取一筆資料。")
            Exit Sub
        End If

        Dim intYear As Integer = 0
        Dim intMainNo As Integer = 0

        Integer.TryParse(GVList.DataKeys(GVList.SelectedIndex)(0).ToString, intYear)
        Integer.TryParse(GVList.DataKeys(GVList.SelectedIndex)(1).ToString, intMainNo)

        Dim ds As New DataSet
        ds = GetRptCombine01DT(intYear, intMainNo)
        ' Only the first table is checked for rows, but the whole DataSet is passed to the export.
        If ds.Tables(0).Rows.Count > 0 Then
            Dim strFileName As String = "Combine01.xls"
            ShowExcel(ds, strFileName, Nothing, True, Nothing, True, Nothing, 1, 0, "1", Nothing, True, Nothing, Nothing, Nothing)
        Else
            WebMsgFun.Show("無資料可列印。")
        End If

    End Sub

    ''' <summary>
    ''' 產生銀行入帳清冊
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub btnPrtBillList_Click(sender As Object, e As EventArgs) Handles btnPrtBillList.Click
        If GVList.SelectedIndex = -1 Then
            WebMsgFun.Show("請先選取一筆資料。")
            Exit Sub
        End If

        '檢查是否審核
        If CheckPassFlag() = "0" Then
            WebMsgFun.Show("尚未審核，無法產生銀行入帳清冊。")
            Exit Sub
        End If

        Dim intYear As Integer = 0
        Dim intMainNo As Integer = 0

        Integer.TryParse(GVList.DataKeys(GVList.SelectedIndex)(0).ToString, intYear)
        Integer.TryParse(GVList.DataKeys(GVList.SelectedIndex)(1).ToString, intMainNo)

        Dim ds As New DataSet
        ds = GetRptCombine02DT(intYear, intMainNo)
        If ds.Tables(0).Rows.Count > 0 Then
            Dim strFileName As String = "Combine02.xls"
            ShowExcel(ds, strFileName, Nothing, True, Nothing, True, Nothing, 1, 0, "1", Nothing, True, Nothing, Nothing, Nothing)
        Else
            WebMsgFun.Show("無資料可列印。")
        End If

    End Sub

    '查詢
    Protected Sub txtSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSearch.Click

        If String.IsNullOrEmpty(txtEDate.Text) = False Then
            If String.IsNullOrEmpty(txtSDate.Text) = False Then
                ' The dates are compared as text. This matches date order only because both use
                ' the zero-padded yyyy/MM/dd form, for example "2023/03/15" < "2023/04/01".
                If txtEDate.Text < txtSDate.Text Then
                    WebMsgFun.Show("申請日期(迄)不得小於申請日期(起)。")
                    Exit Sub
                End If
            End If
        End If

        BindGVData()
    End Sub

    '清除
    Protected Sub txtClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtClear.Click
        ' Clearing does not rebind the grid or reset the hidden date fields; the next search uses
        ' the emptied filters.
        txtSDate.Text = ""
        txtEDate.Text = ""
        txtcsmBatchNo.Text = ""
        txtpayCode.Text = String.Empty
    End Sub

    ''' <summary>
    '''寄發入帳通知單
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub btnSendMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendMail.Click
        If GVList.SelectedIndex = -1 Then
            WebMsgFun.Show("請先選取一筆資料。")
            Exit Sub
        End If

        '檢查是否審核
        If CheckPassFlag() = "0" Then
            WebMsgFun.Show("尚未審核，無法發送入帳通知單。")
            Exit Sub
        End If

        Dim intYear As Integer = 0
        Dim intMainNo As Integer = 0

        Integer.TryParse(GVList.DataKeys(GVList.SelectedIndex)(0).ToString, intYear)
        Integer.TryParse(GVList.DataKeys(GVList.SelectedIndex)(1).ToString, intMainNo)

        Dim strReturnMessage As String = ""

        '發mail
        strReturnMessage = EmailSendBill(intYear, intMainNo, "0")
        Try

            If String.IsNullOrEmpty(strReturnMessage) = False Then
                WebMsgFun.Show(strReturnMessage)
            Else
                WebMsgFun.Show("已完成通知。")

            End If
        Catch ex As Exception
            WebMsgFun.Show("發送通知失敗!" & ex.Message)
        End Try


    End Sub

    Protected Sub btnMedia_Click(sender As Object, e As EventArgs) Handles btnMedia.Click
        If GVList.SelectedIndex = -1 Then
            WebMsgFun.Show("請先選取一筆資料。")
            Exit Sub
        End If

        '檢查是否審核
        If CheckPassFlag() = "0" Then
            WebMsgFun.Show("尚未審核，無法產生入帳磁片。")
            Exit Sub
        End If

        '檢查是否指定專戶
        If ddlcsmAccNo.SelectedValue = "" Then
            WebMsgFun.Show("未指定「匯出專戶編號」，需先儲存入帳資料，否則無法產生入帳磁片。")
            Exit Sub
        End If

        Try
            ' This stores the chosen account, date and clerk before the transfer-file page opens.
            ' A failed save shows its message and stops here, without the redirect.
            If SaveCashPayName1() = False Then Exit Sub
        Catch ex As Exception

        End Try

        Dim intYear As Integer = 0
        Dim intMainNo As Integer = 0

        Integer.TryParse(GVList.DataKeys(GVList.SelectedIndex)(0).ToString, intYear)
        Integer.TryParse(GVList.DataKeys(GVList.SelectedIndex)(1).ToString, intMainNo)

        ' The next page receives the record through csmYear and csmMainNo in the query string.
        Response.Redirect("FrmMediaFile.aspx?csmYear=" & intYear & "&csmMainNo=" & intMainNo)
    End Sub


    ''' <summary>
    ''' 存檔
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click

        If GVList.SelectedIndex = -1 Then
            WebMsgFun.Show("請先選取一筆資料。")
            Exit Sub
        End If
        '檢查是否審核
        If CheckPassFlag() = "0" Then
            '判斷是否有設定完成入帳
            If cbcsmBillFlag.Checked = True Then
                WebMsgFun.Show("尚未審核無法標記為「完成入帳」。")
                Exit Sub
            End If

        End If

        Try
            If SaveCashPayName1() Then WebMsgFun.Show("已儲存入帳資料設定")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' 收集資料
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks> 
    Private Function CollectCashPayName1() As DataTable
        ' The columns are added without a type, so they default to String and every value below is
        ' stored as text.
        Dim dt As New DataTable
        dt.Columns.Add("csmYear")
        dt.Columns.Add("csmMainNo")
        dt.Columns.Add("csmAccNo")
        dt.Columns.Add("csmDate")
        dt.Columns.Add("csmUser")
        dt.Columns.Add("csmBillDate")
        dt.Columns.Add("csmBillFlag")


        Dim dr As DataRow = dt.NewRow

        ' The keys are copied as text from the selected row, so they match the row the user picked
        ' in the grid.
        dr("csmYear") = GVList.DataKeys(GVList.SelectedIndex)(0).ToString
        dr("csmMainNo") = GVList.DataKeys(GVList.SelectedIndex)(1).ToString
        dr("csmAccNo") = CTypeObject(ddlcsmAccNo, False)
        dr("csmDate") = txtcsmDate.Text
        dr("csmUser") = CTypeObject(txtcsmUser, False)
        dr("csmBillDate") = txtcsmBillDate.Text
        dr("csmBillFlag") = CTypeObject(cbcsmBillFlag, False)

        dt.Rows.Add(dr)


        Return dt

    End Function


    ''' <summary>
    ''' 儲存資料
    ''' </summary>
    ''' <remarks></remarks>
    Private Function SaveCashPayName1() As Boolean
        ' Exit Function without a Return leaves the Boolean at its default False, which callers
        ' read as a failed save.
        If GVList.SelectedIndex = -1 Then
            WebMsgFun.Show("請先選取一筆資料。")
            Exit Function
        End If

        If ddlcsmAccNo.SelectedValue = "" Then
            WebMsgFun.Show("請先指定匯出專戶編號。")
            Exit Function
        End If

        If txtcsmDate.Text = "" Then
            WebMsgFun.Show("請先指定匯款日期。")
            Exit Function
        End If

        If txtcsmUser.Text = "" Then
            WebMsgFun.Show("請輸入匯款人員。")
            Exit Function
        End If

        '建立要更新資料的DataTable
        Dim dt As DataTable
        dt = CollectCashPayName1()

        Try
            ' The record is updated before the account is marked as used. If the first update
            ' throws, the second is skipped and the function returns False after showing the
            ' error.
            UpdateCashPayName1DT(dt)  '更新cashPayName1資料
            UpdateUseFlagValDT(dt.Rows(0)("csmAccNo").ToString)  '更新所使用狀態
            Return True
        Catch ex As Exception
            WebMsgFun.Show("儲存匯款資料發生錯誤" & ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' 回傳狀態值
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckPassFlag() As String
        Dim strResultVal As String = "0"
        ' SelectedIndex and GVList.Rows both count within the current page, so the label is read
        ' from the row the user selected.
        Dim labcsmPassFlag As Object = GVList.Rows(GVList.SelectedIndex).FindControl("labcsmPassFlag")
        If labcsmPassFlag IsNot Nothing Then
            strResultVal = CTypeObject(labcsmPassFlag, False)
        End If


        CheckPassFlag = strResultVal
    End Function

    Protected Sub txtSDate_TextChanged(sender As Object, e As EventArgs) Handles txtSDate.TextChanged
        ' The hidden field mirrors the start date whenever its text changes.
        hid_SDate.Value = txtSDate.Text
    End Sub

    Protected Sub txtEDate_TextChanged(sender As Object, e As EventArgs) Handles txtEDate.TextChanged
        ' The hidden field mirrors the end date in the same way.
        hid_EDate.Value = txtEDate.Text
    End Sub
End Class
