Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DB.Cash.DAT
Imports ToolsFun
Imports ToolsFun.WebDateFun
Imports MyLibrary.StringExt

Partial Public Class FrmCashReceive
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Default year and month read from the session on every request; the year scopes every grid
    ''' query, every number lookup and every database write on this page.
    ''' </summary>
    Dim intDefYear, intDefMonth As Integer
    ''' <summary>
    ''' Set by BindGrid1Data and consumed once in Page_PreRender, so DataGrid1 is bound after all
    ''' event handlers have adjusted its page and selection.
    ''' </summary>
    Dim BindFlag As Boolean = False
    ''' <summary>
    ''' Value of the "mod" key parsed from the menu mode string; it only feeds the choice of
    ''' strShowCashPath.
    ''' </summary>
    Dim strModFlag As String '作業類別
    ''' <summary>
    ''' After a successful add, this holds the new record number so Page_PreRender can jump to it
    ''' with MoveToCurrentData and then reset it.
    ''' </summary>
    Dim strAddNo As Integer '新增單號
    ''' <summary>
    ''' Value of the "UnitFilter" menu key, forwarded unchanged to every GetCashDtlDT call for
    ''' DataGrid2.
    ''' </summary>
    Dim strUnitFilter As String '可視單位
    ''' <summary>
    ''' Cash-kind rows for this kind and user, reloaded on every request; GetSelDepData reads it,
    ''' and UpdateDeleteData filters it.
    ''' </summary>
    Dim objCashKindDT As DataTable
    Dim objSelDepData As DataTable '選取範圍的可視單位名單DataTable
    ''' <summary>
    ''' Value of the "csmKind" menu key; it filters every lookup, and the value "0" also switches on
    ''' the pay-name list steps and the FrmShowCash path.
    ''' </summary>
    Dim strCsmKind As String '代付，墊付
    ''' <summary>
    ''' Quoted, comma-joined csCode list built by GetCsCodeListData, or empty when no cs codes exist
    ''' for the kind; when empty, the dropdown lookups pass an empty user name.
    ''' </summary>
    Dim strCsCodeList As String '相關計畫查詢
    Dim strCrCodeList As String '相關收案經費查詢
    Dim objDT_CashKindUser As DataTable
    Dim strDefUserNo, strDefUserName, strDefDepNo, strDefDepName, strDefRankNo, strDefTeamNo, strDefTeamName As String
    Dim strLoginDepNo As String, strLoginUserName As String, strLoginUserNo As String, strLoginDepName As String

    ''' <summary>
    ''' Rows of DataGrid2 counted as selected in the current request: LoadGrid2Data replaces it,
    ''' SaveGrid2Data appends the ticked rows, and save, count and money all read it.
    ''' </summary>
    Dim objGrid2DT As New DataTable
    Dim objDT_unReload As DataTable
    Dim ReloadFlag As Boolean
    ''' <summary>
    ''' True only during a request in which a scanned table was applied through txt_acmWordNum; it
    ''' stops Page_PreRender from reloading DataGrid2 over the scanned ticks.
    ''' </summary>
    Dim FromScanFlag As Boolean = False
    Dim checkedCnt As Integer

    ''' <summary>
    ''' True when GetCashCsDT returns any row for the kind; it is passed to every GetCashDtlDT call.
    ''' </summary>
    Dim SortFlag As Boolean = False
    ''' <summary>
    ''' Public path string; set to "FrmShowCash.aspx" only when csmKind is "0" and the mod value is
    ''' neither "2" nor "5", and set empty otherwise.
    ''' </summary>
    Public strShowCashPath As String

    'GridView2生成資料 
    Private Sub Page_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete
        '庫存動支記錄簿
        objGrid2DT.Columns.Add("acmYear")
        ' Columns are untyped and are recreated on every request, because page fields do not
        ' survive postbacks; eleven of them form the key used to match DataGrid2 rows, and
        ' acvMoney carries the amount.
        objGrid2DT.Columns.Add("acmNo")
        objGrid2DT.Columns.Add("acvNo")
        objGrid2DT.Columns.Add("acmNo1")
        objGrid2DT.Columns.Add("acvNo1")
        objGrid2DT.Columns.Add("acmNo2")
        objGrid2DT.Columns.Add("acvNo2")
        objGrid2DT.Columns.Add("acpPayYear")
        objGrid2DT.Columns.Add("acpPayNo")
        objGrid2DT.Columns.Add("acvSubNo")
        objGrid2DT.Columns.Add("acvMoney")
        objGrid2DT.Columns.Add("acmNoPrv")

    End Sub
    '使用者登入檢查、選單權限設定及資料初始化
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim xMenuID As String
        Dim objDt As DataTable

        ' Session check runs before any session value is read, so the fields below assume a
        ' signed-in user.
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)
        intDefYear = CInt(Session("Default_Year"))
        intDefMonth = CInt(Session("Default_Month"))
        intDefYear = CInt(Session("Default_Year"))
        intDefMonth = CInt(Session("Default_Month"))
        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")
        strDefTeamNo = Session("default_TeamNo")
        strDefTeamName = Session("default_TeamName")

        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")

        ' A missing MenuID, or a menu record without PK_MnuNo, shows a message and ends the
        ' response, so no later step runs without a parsed mode string.
        xMenuID = Request.QueryString("MenuID")
        If xMenuID <> Nothing Then
            Dim objOrderList As SortedList
            Dim strSplit1() As String
            Dim intX As Integer
            objOrderList = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(xMenuID)
            If objOrderList("PK_MnuNo") & "" = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                ' mnuMode is an "&"-separated list of key=value pairs; for example
                ' "mod=1&UnitFilter=X&csmKind=0" sets strModFlag "1", strUnitFilter "X" and
                ' strCsmKind "0"; only the "mod" key is compared case-insensitively.
                strSplit1 = Split(objOrderList("mnuMode") & "", "&")
                For intX = 0 To UBound(strSplit1)
                    If LCase(Split(strSplit1(intX), "=")(0)) = "mod" Then
                        strModFlag = Split(strSplit1(intX), "=")(1)
                    ElseIf Split(strSplit1(intX), "=")(0) = "UnitFilter" Then '可視單位
                        strUnitFilter = Split(strSplit1(intX), "=")(1)
                    ElseIf Split(strSplit1(intX), "=")(0) = "csmKind" Then '代付，墊付
                        strCsmKind = Split(strSplit1(intX), "=")(1)
                    End If
                Next
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        '檔號先跳回主頁面
        ibtnSearchAcmWordNum.Attributes.Add("onclick", "OpenSearchMore('" & strCsmKind & "');")
        If strCsmKind = "0" And Not (strModFlag = "2" Or strModFlag = "5") Then
            strShowCashPath = "FrmShowCash.aspx"
        Else
            strShowCashPath = ""
        End If

        ' Copies the kind into a hidden field for client-side code.
        txt_csmKind.Text = strCsmKind '寫入隱藏欄位

        ' These three tables are loaded on every request, postbacks included, because their fields
        ' are empty at the start of each request.
        objCashKindDT = DB.Cash.DAT.CashKind.GetCashKindDT(strCsmKind, Nothing, strDefUserName)
        objDT_CashKindUser = DB.Cash.DAT.CtrlSet.GetCashKindUserDT(strCsmKind, strDefUserName)
        objDt = DB.Cash.DAT.CtrlSet.GetCashCsDT(strCsmKind)

        ' Example: when the cs table has rows and the user's cash-kind rows carry csCode A1 and
        ' B2, strCsCodeList becomes "'A1','B2'"; when the cs table is empty, both lists stay empty
        ' and SortFlag is false.
        If objDt.Rows.Count > 0 Then
            SortFlag = True
            If objDT_CashKindUser.Rows.Count = 0 Then
                strCsCodeList = GetCsCodeListData()
            Else
                strCsCodeList = GetCsCodeListData()
            End If
        Else
            SortFlag = False
            strCsCodeList = ""
            strCrCodeList = ""
        End If

        ' First-visit setup only; the sort lists are bound before the roster because
        ' BindDDLRosterData filters by ddl_SortList.SelectedValue, and BindGrid1Data only sets
        ' BindFlag, so the grid is bound later in Page_PreRender.
        If Not IsPostBack Then
            ' Index equals the default month; a month value of "0" is treated by BindGrid1Data as
            ' no month filter.
            DDLSortMonth.SelectedIndex = intDefMonth
            ' Two confirm dialogs in a row must both be accepted before the delete postback is
            ' sent.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")
            BindDDLSortData()
            BindDDLSortListData()
            BindDDLRosterData()
            BtnSaveStatus()
            BindGrid1Data()
        End If
    End Sub
    '代墊種類
    Sub BindDDLSortData()
        ' The user name is passed only when strCsCodeList is non-empty, so the lookup is narrowed
        ' to the user's codes only in that case.
        ddl_Sort.DataSource = DB.Cash.DAT.CtrlSet.GetCashCsDT(strCsmKind, IIf(strCsCodeList = "", "", strDefUserName))
        ddl_Sort.DataTextField = "csName"
        ddl_Sort.DataValueField = "csCode"
        ddl_Sort.DataBind()
        ' With more than one code, an item with an empty value is added; BindGrid1Data treats that
        ' empty value as "use strCsCodeList" instead of a single code.
        If ddl_Sort.Items.Count > 1 Then
            ToolsFun.WebDDListFun.AddItem(ddl_Sort.Items, "", "...")
        End If
    End Sub
    '代墊種類 清單
    Sub BindDDLSortListData()
        ' No blank item is added here, so when codes exist this list always holds a concrete code
        ' for the roster filter and for saving.
        ddl_SortList.DataSource = DB.Cash.DAT.CtrlSet.GetCashCsDT(strCsmKind, IIf(strCsCodeList = "", "", strDefUserName))
        ddl_SortList.DataTextField = "csName"
        ddl_SortList.DataValueField = "csCode"
        ddl_SortList.DataBind()
    End Sub
    '收款人
    Sub BindDDLRosterData()
        Dim objDT As DataTable
        ' The roster is filtered by the selected sort code, so this must run after ddl_SortList
        ' has been bound or changed; this lookup passes the login user name.
        objDT = DB.Cash.DAT.CtrlSet.GetCashCrDT(strCsmKind, IIf(strCsCodeList = "", "", strLoginUserName), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, ddl_SortList.SelectedValue)
        ddl_cashRoster.DataSource = objDT
        ddl_cashRoster.DataTextField = "crName"
        ddl_cashRoster.DataValueField = "crCode"
        ' With no rows, DataBind is skipped, so the list keeps whatever items it already held.
        If objDT.Rows.Count > 0 Then
            ddl_cashRoster.DataBind()
        End If
    End Sub
    '綁定控制項
    Sub BindDDLControlData() '代墊種類
        ' Rebinds all three dropdowns in one pass with the same filters as the separate binders,
        ' except that the roster lookup here passes the default user name.
        ddl_Sort.DataSource = DB.Cash.DAT.CtrlSet.GetCashCsDT(strCsmKind, IIf(strCsCodeList = "", "", strDefUserName))
        ddl_Sort.DataTextField = "csName"
        ddl_Sort.DataValueField = "csCode"
        ddl_Sort.DataBind()
        '代墊種類 清單
        ddl_SortList.DataSource = DB.Cash.DAT.CtrlSet.GetCashCsDT(strCsmKind, IIf(strCsCodeList = "", "", strDefUserName))
        ddl_SortList.DataTextField = "csName"
        ddl_SortList.DataValueField = "csCode"
        ddl_SortList.DataBind()
        '收款人
        ddl_cashRoster.DataSource = DB.Cash.DAT.CtrlSet.GetCashCrDT(strCsmKind, IIf(strCsCodeList = "", "", strDefUserName), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, ddl_SortList.SelectedValue)
        ddl_cashRoster.DataTextField = "crName"
        ddl_cashRoster.DataValueField = "crCode"
        ddl_cashRoster.DataBind()
        If ddl_Sort.Items.Count > 1 Then
            ToolsFun.WebDDListFun.AddItem(ddl_Sort.Items, "", "...")
        End If
    End Sub
    ''' <summary>
    ''' Builds a SQL-style list from the user's cash-kind rows: codes A1 and B2 give "'A1','B2'"
    ''' once the trailing comma is cut; no rows give "''", a single empty literal, so the result is
    ''' never empty.
    ''' </summary>
    Function GetCsCodeListData() As String
        GetCsCodeListData = ""
        If objDT_CashKindUser.Rows.Count > 0 Then
            For intx As Integer = 0 To objDT_CashKindUser.Rows.Count - 1
                GetCsCodeListData &= "'" & objDT_CashKindUser.Rows(intx)("csCode") & "'" & ","
            Next
        End If

        If GetCsCodeListData <> "" Then
            If Microsoft.VisualBasic.Right(GetCsCodeListData, 1) = "," Then
                GetCsCodeListData = Mid(GetCsCodeListData, 1, GetCsCodeListData.Length - 1)
            End If
        Else
            GetCsCodeListData = "''"
        End If
    End Function
    ''' <summary>
    ''' Same construction as GetCsCodeListData but over the crCode column.
    ''' </summary>
    Function GetCrCodeListData() As String
        GetCrCodeListData = ""
        If objDT_CashKindUser.Rows.Count > 0 Then
            For intx As Integer = 0 To objDT_CashKindUser.Rows.Count - 1
                GetCrCodeListData &= "'" & objDT_CashKindUser.Rows(intx)("crCode") & "'" & ","
            Next
        End If

        If GetCrCodeListData <> "" Then
            If Microsoft.VisualBasic.Right(GetCrCodeListData, 1) = "," Then
                GetCrCodeListData = Mid(GetCrCodeListData, 1, GetCrCodeListData.Length - 1)
            End If
        Else
            GetCrCodeListData = "''"
        End If
    End Function
    ''' <summary>
    ''' Same construction over the 可視單位 column of objCashKindDT.
    ''' </summary>
    Public Function GetSelDepData() As String
        GetSelDepData = ""
        If objCashKindDT.Rows.Count > 0 Then
            For intx As Integer = 0 To objCashKindDT.Rows.Count - 1
                GetSelDepData &= "'" & objCashKindDT.Rows(intx)("可視單位") & "'" & ","
            Next
        End If

        If GetSelDepData <> "" Then
            If Microsoft.VisualBasic.Right(GetSelDepData, 1) = "," Then
                GetSelDepData = Mid(GetSelDepData, 1, GetSelDepData.Length - 1)
            End If
        Else
            GetSelDepData = "''"
        End If
    End Function
    ''' <summary>
    ''' Runs after all event handlers, so the work status they set decides what is shown: search
    ''' result, browse record, or add/edit candidate details.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Deferred bind requested by BindGrid1Data; cleared so it happens once per request.
        If BindFlag Then
            DataGrid1.DataBind()
            BindFlag = False
        End If

        ' After a search, the first row (or the clamped selection) is loaded into the header, and
        ' its saved details are loaded into DataGrid2 with status "1".
        If Me.ViewState("strWorkStatus") = "search" Then
            '資料查詢
            Me.ViewState("strWorkStatus") = ""
            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                ' LBSort's ToolTip is split on commas: the first piece, quoted, filters
                ' GetCurrentData by code, and the second is passed to LoadGrid2Data where add mode
                ' passes the roster value.
                GetCurrentData(CInt(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip), , , , "'" & CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(0) & "'")
                LoadGrid2Data(intDefYear, CInt(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip), "1", CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(1))
            End If
        ElseIf Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                ' strAddNo is non-zero only in the request that saved a new record;
                ' MoveToCurrentData also switches month and page so the new row is visible.
                If strAddNo <> Nothing Then
                    MoveToCurrentData(strAddNo, , , , strCsCodeList)
                    strAddNo = Nothing
                Else
                    GetCurrentData(CInt(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip), , , , "'" & CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(0) & "'")
                End If
                LoadGrid2Data(intDefYear, CInt(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip), "1", CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(1))
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else
                ' An empty grid clears the header fields and empties DataGrid2.
                TxtClear()
                DataGrid2.DataSource = ""
                DataGrid2.DataBind()
            End If
            Me.ViewState("strWorkStatus") = ""
        Else
            '新增、修改、跳頁
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                If Me.ViewState("strWorkStatus") = "edit" Then
                    '104-01-21 修正由掃描查詢條件會計科目、無經費科目按搜尋時，會顯示"無經費科目"，但實際會開放可勾選，而撰寫動支單時會顯示無經費科目，
                    '原因由掃描查詢條件會計科目、無經費科目按搜尋時，將可勾選的動支單暫存於後端，當秀資料時會再秀Session
                    '而非修改，則不再重新秀再秀一次可動支清單，還是會秀出無經費科目
                    If FromScanFlag = False Then
                        '修改資料時需保有原動支資料選項
                        LoadGrid2Data(intDefYear, CInt(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip), 3, CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(1))
                    End If
                Else  'save
                    '104-01-21 修正由掃描查詢條件會計科目、無經費科目按搜尋時，會顯示"無經費科目"，但實際會開放可勾選，而撰寫動支單時會顯示無經費科目，原因由掃描查詢條件會計科目、無經費科目按搜尋時，將可勾選的動支單暫存於後端，當秀資料時會再秀一次可動支清單，還是會秀出無經費科目
                    If FromScanFlag = False Then
                        ' Status 2 with number 0 lists the candidate details for the chosen payee
                        ' when adding.
                        LoadGrid2Data(intDefYear, 0, 2, ddl_cashRoster.SelectedValue)
                    End If

                End If

            Else
                If Me.ViewState("strWorkStatus") = "edit" Then
                    '104-01-21 修正由掃描查詢條件會計科目、無經費科目按搜尋時，會顯示"無經費科目"，但實際會開放可勾選，而撰寫動支單時會顯示無經費科目，
                    '原因由掃描查詢條件會計科目、無經費科目按搜尋時，將可勾選的動支單暫存於後端，當秀資料時會再秀Session
                    '而非修改，則不再重新秀再秀一次可動支清單，還是會秀出無經費科目
                    If FromScanFlag = False Then
                        DataGrid2.DataSource = ""
                        DataGrid2.DataBind()
                    End If
                Else '"save"
                    '104-01-21 修正由掃描查詢條件會計科目、無經費科目按搜尋時，會顯示"無經費科目"，但實際會開放可勾選，而撰寫動支單時會顯示無經費科目，原因由掃描查詢條件會計科目、無經費科目按搜尋時，將可勾選的動支單暫存於後端，當秀資料時會再秀一次可動支清單，還是會秀出無經費科目
                    If FromScanFlag = False Then
                        LoadGrid2Data(intDefYear, 0, 2, ddl_cashRoster.SelectedValue)
                    End If

                End If
            End If
        End If
    End Sub
    '新增時按鈕狀態
    Private Sub BtnAddStatus()
        ' Edit mode reuses this layout; only the payee and sort list stay locked during edit,
        ' because changing them would change the candidate details of a record that already
        ' exists.
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False
        TBCsmDate.Enabled = True
        TBMemo.Enabled = True
        DDLSortMonth.Enabled = False
        ddl_PaymentKind.Enabled = False
        BtnPhrase.Disabled = False
        If Me.ViewState("strWorkStatus") <> "edit" Then
            ddl_cashRoster.Enabled = True
            ddl_SortList.Enabled = True
        Else
            ddl_cashRoster.Enabled = False
            ddl_SortList.Enabled = False
        End If
        txt_acmWordNum.Enabled = True
        ddl_Sort.Enabled = False
        ibtn_FromScan.Disabled = False
        btn_Reload.Enabled = True
        txtcsmPayDate.Enabled = True
        ' Stores page and row so DataGrid1_SelectedIndexChanged can restore them while the form is
        ' busy.
        GetCurrentIndex()
    End Sub
    '儲存時按鈕狀態
    Private Sub BtnSaveStatus()
        ' Browse layout: record actions on, entry fields off, and the file-number box cleared so a
        ' stale scan key isn't applied again.
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True
        TBCsmDate.Enabled = False
        TBMemo.Enabled = False
        DDLSortMonth.Enabled = True
        ddl_PaymentKind.Enabled = True
        BtnPhrase.Disabled = True
        ddl_cashRoster.Enabled = False
        ddl_Sort.Enabled = True
        ddl_SortList.Enabled = False
        txt_acmWordNum.Enabled = False
        txt_acmWordNum.Text = ""
        ibtn_FromScan.Disabled = True
        btn_Reload.Enabled = False
        txtcsmPayDate.Enabled = False
    End Sub
    '清除資料
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        ' True fills today's date through WDateToCDate, the same conversion used for displayed
        ' dates; false blanks the date.
        If parReSetFlag Then
            TBCsmDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(Format(Date.Today.Date, "yyyy/MM/dd"))
        Else
            TBCsmDate.Text = ""
        End If
        TBCsmYear.Text = intDefYear
        TBCsmNo.Text = ""
        TBCsmNo.ToolTip = ""
        TBCsmCnt.Text = 0
        TBCsmMoney.Text = 0
        TBMemo.Text = ""
        ' The sort list is reset before the roster is rebound, because the roster depends on the
        ' selected sort code.
        ddl_SortList.SelectedIndex = -1
        BindDDLRosterData()
        ddl_cashRoster.SelectedIndex = -1
        txt_acmWordNum.Text = ""
        txtcsmPayDate.Text = String.Empty
        txtBatchNo.Text = String.Empty
        txtBatchNo.ToolTip = String.Empty
    End Sub
    '新增按鈕按下
    Private Sub BtnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        ' Status must be set before the controls change, because DisableGrid1LinkBtn and
        ' BtnAddStatus read it.
        Me.ViewState("strWorkStatus") = "add"
        '執行清空資料
        TxtClear(True)

        '計算CsmNo
        TBCsmNo.ToolTip = ToolsFun.MsDbFun.GetDbTableYearInc("CashMain", "csmYear", intDefYear, "csmNo", 1, False)
        TBCsmNo.Text = TBCsmNo.ToolTip
        txtBatchNo.ToolTip = TBCsmNo.ToolTip
        GetCurrentIndex()
        DisableGrid1LinkBtn()
        BtnAddStatus()
    End Sub
    '修改按鈕按下
    Private Sub BtnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        ' Grid link buttons are set from the status in effect when this runs, which is before the
        ' status changes to "edit".
        DisableGrid1LinkBtn()
        If DataGrid1.Items.Count > 0 Then
            ' Edit requires a selected row inside the current page.
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                WebMsgFun.Show("請點選一筆資料。")
            Else
                Me.ViewState("strWorkStatus") = "edit"
                BtnAddStatus()
            End If
        Else
            WebMsgFun.Show("請點選一筆資料。")
            Exit Sub
        End If
    End Sub
    '取消按鈕按下
    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ' "cancel" sends Page_PreRender down the browse branch, which reloads the selected record
        ' and discards unsaved changes.
        Me.ViewState("strWorkStatus") = "cancel"
        FromScanFlag = False
        DisableGrid1LinkBtn()
        BindGrid1Data()
        BtnSaveStatus()
    End Sub
    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        ' objGrid2DT is empty at this point in a postback, so after this call it holds exactly the
        ' rows ticked in DataGrid2.
        SaveGrid2Data()
        '20180904
        '******************檢查是否有資料，如無則跳錯誤訊息
        If objGrid2DT.Rows.Count = 0 Then
            WebMsgFun.Show("您尚未選取任何欲支領的資料!")
        Else

            Dim xMsg As String
            DisableGrid1LinkBtn()
            xMsg = CheckAllInputData()
            ' A failed update returns "N" and exits with the status unchanged, so the form stays
            ' in add or edit mode with the user's input.
            If xMsg = "OK" Then
                If Me.ViewState("strWorkStatus") = "edit" Then
                    If UpdateEditData() = "N" Then
                        Exit Sub
                    End If
                ElseIf Me.ViewState("strWorkStatus") = "add" Then
                    '寫入Add資料庫
                    If UpdateAddData() = "N" Then
                        Exit Sub
                    End If
                    ' The new number lets Page_PreRender move to the added record; the grid index
                    ' is cleared first so the move starts from page 0.
                    strAddNo = "" & TBCsmNo.ToolTip
                    ClearGrid1Index()
                End If
                ' "save" sends Page_PreRender down the browse branch, which then resets the
                ' status.
                Me.ViewState("strWorkStatus") = "save"
                FromScanFlag = False
                BindGrid1Data()
                BtnSaveStatus()
            Else
                WebMsgFun.Show(xMsg)
                Exit Sub
            End If
        End If

    End Sub
    '刪除
    Private Sub BtnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        If DataGrid1.Items.Count > 0 Then
            Me.ViewState("strWorkStatus") = "Delete"
            UpdateDeleteData()
            ' Deleting the only row on a later page steps back one page; for example, one item on
            ' page 2 means page 1 is shown next.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If
            BindGrid1Data()
            Me.ViewState("strWorkStatus") = ""
        Else
            WebMsgFun.Show("無資料可刪除")
        End If
    End Sub
    '查詢
    Private Sub BtnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        ' TBFindSql holds the search dialog's text and is passed as the memo filter; status
        ' "search" makes Page_PreRender select and show the first matching row.
        Me.ViewState("strWorkStatus") = "search"
        ClearGrid1Index()
        BindGrid1Data(parCsmMemo:=TBFindSql.Value)
    End Sub
    '列印
    Private Sub BtnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        ' Only sets the status; Page_PreRender then treats the request as plain browsing.
        Me.ViewState("strWorkStatus") = "Print"
    End Sub


    Private Sub BindGrid1Data(Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCsmDate As String = Nothing, Optional ByVal parCsmCnt As Integer = 0, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCsmMemo As String = Nothing)
        ' Arguments go to LoadGrid1Data by position, where the memo is fourth; month "0" means no
        ' month filter, and a blank sort value uses the whole strCsCodeList instead of one quoted
        ' code.
        DataGrid1.DataSource = LoadGrid1Data(parCsmNo, parCsmDate, parCsmCnt, parCsmMemo, parSelectTxt, parWhereTxt, parOrderTxt, IIf(DDLSortMonth.SelectedValue = "0", "", DDLSortMonth.SelectedValue), , , IIf(ddl_Sort.SelectedValue = "", strCsCodeList, "'" & ddl_Sort.SelectedValue & "'"), strCsmKind)
        BindFlag = True
    End Sub
    Private Function LoadGrid1Data(Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCsmDate As String = Nothing, Optional ByVal parCsmCnt As Integer = 0, Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCsmMonth As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parUnitNo As String = Nothing, Optional ByVal parCsCode As String = Nothing, Optional ByVal parCsmKind As String = Nothing) As DataTable
        ' Every query is scoped to the default year; parCsmCnt is accepted here but not passed on.
        Return DB.Cash.DAT.ActCashDT.GetCashMainDT(intDefYear, parCsmNo, parCsmDate, parCsmMemo, parSelectTxt, parWhereTxt, parOrderTxt, parCsmMonth, parCreateUser, parUnitNo, parCsCode, parCsmKind)
    End Function
    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            ' Makes the pager cell span the grid's nine display columns.
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 9)
        End If
    End Sub
    '格式化
    Protected Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or _
           e.Item.ItemType = ListItemType.Item Or _
           e.Item.ItemType = ListItemType.SelectedItem Then
            ' The fifth cell holds the date, which is converted for display with WDateToCDate.
            e.Item.Cells(4).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(e.Item.Cells(4).Text)
        End If
    End Sub
    '選取
    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        If Me.ViewState("strWorkStatus") = "add" Or _
           Me.ViewState("strWorkStatus") = "edit" Or _
           Me.ViewState("strWorkStatus") = "search" Then
            ' While adding, editing or searching, a click on another row is undone by restoring
            ' the index saved by GetCurrentIndex.
            DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
        End If
    End Sub
    '換頁
    Protected Sub DataGrid1_PageIndexChanged(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' Paging is ignored in add, edit and search, so the record being worked on stays on
        ' screen.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            BindGrid1Data()
        End If
    End Sub
    '儲存是頁數
    Private Sub GetCurrentIndex()
        Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        Me.ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub
    '清空index
    Private Sub ClearGrid1Index()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub
    '編輯顯示#####################################################################################################
    '作業中狀態中之顯示
    Private Sub DisableGrid1LinkBtn()
        Dim intX As Integer

        ' Each row's first cell is assumed to hold the select LinkButton as its first control; it
        ' is enabled only outside add, edit and search.
        For intX = 0 To DataGrid1.Items.Count - 1
            If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
                CType(DataGrid1.Items(intX).Cells(0).Controls(0), LinkButton).Enabled = True
            Else
                CType(DataGrid1.Items(intX).Cells(0).Controls(0), LinkButton).Enabled = False
            End If
        Next
    End Sub
    '確定選取索引正確
    Private Sub CheckGrid1IndexValide()
        ' Clamps the selection into the current page: with 3 items, index 5 becomes 2 and -1
        ' becomes 0, so the Items(SelectedIndex) lookups that follow stay in range.
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub

    Private Sub GetCurrentData(Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCsmDate As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCsCode As String = Nothing)
        Dim objDT As DataTable
        ' Uses the month dropdown as a filter and shows only the first returned row; when nothing
        ' matches, the header is left unchanged.
        objDT = LoadGrid1Data(parCsmNo, parCsmDate, , , , parWhereTxt, parOrderTxt, DDLSortMonth.SelectedValue, , , parCsCode, strCsmKind)
        With objDT
            If .Rows.Count > 0 Then
                ShowGridSelectData(.Rows(0))
            End If
            .Dispose()
        End With
    End Sub

    Private Sub MoveToCurrentData(Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCsmDate As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parCsCode As String = Nothing, Optional ByVal parBatchNo As String = Nothing, Optional ByVal parCsmMemo As String = Nothing)
        Dim intX As Integer = -1
        Dim objDT As DataTable
        If Not String.IsNullOrEmpty(parBatchNo) Then
            ' Quotes in the batch number are doubled before it is appended to the extra WHERE
            ' text.
            parWhereTxt &= " AND ISNULL(O.cnOrderBatchNo, M.csmBatchNo)='" & Replace(parBatchNo, "'", "''") & "' "
        End If
        ' The first query has no month filter so the record's MTH column can be read and the month
        ' dropdown switched to it; the second query then lists that whole month without the number
        ' filter, so the row's position in the list can be found.
        objDT = LoadGrid1Data(parCsmNo, parCsmDate, , parCsmMemo, , parWhereTxt, parOrderTxt, , , , parCsCode, strCsmKind)
        If objDT.Rows.Count > 0 Then
            Dim intMth As Integer = Val(objDT.Rows(0)("MTH") & "")
            If intMth > 0 Then
                DDLSortMonth.SelectedValue = intMth
            End If
            objDT = LoadGrid1Data(, parCsmDate, , parCsmMemo, , parWhereTxt, parOrderTxt, DDLSortMonth.SelectedValue, , , parCsCode, strCsmKind)
        End If
        ' When the first query finds nothing, objDT is that empty table and nothing changes.
        If Not objDT Is Nothing AndAlso objDT.Rows.Count <> 0 Then
            If parCsmNo > 0 Then
                ' Finds the list index of the row with the default year and the requested number;
                ' a batch search matches BatchNo instead.
                intX = GetInt(objDT.AsEnumerable().Where(Function(xRow As DataRow) GetInt(xRow("csmYear").ToString()) = intDefYear AndAlso GetInt(xRow("csmNo").ToString()) = parCsmNo).Select(Function(xRow As DataRow) objDT.Rows.IndexOf(xRow)).FirstOrDefault.ToString())
            ElseIf Not String.IsNullOrEmpty(parBatchNo) Then
                intX = GetInt(objDT.AsEnumerable().Where(Function(xRow As DataRow) GetInt(xRow("csmYear").ToString()) = intDefYear AndAlso xRow("BatchNo").ToString() = parBatchNo).Select(Function(xRow As DataRow) objDT.Rows.IndexOf(xRow)).FirstOrDefault.ToString())
            End If
            If intX > -1 Then
                DataGrid1.DataSource = objDT
                ' Turns the list index into page and row; for example, index 23 with PageSize 10
                ' gives page 2, row 3.
                DataGrid1.SelectedIndex = intX Mod DataGrid1.PageSize
                DataGrid1.CurrentPageIndex = intX \ DataGrid1.PageSize
                DataGrid1.DataBind()
                ShowGridSelectData(objDT.Rows(intX))
            Else
                ToolsFun.WebMsgFun.Show("找不到該筆資料。")
            End If
        End If

    End Sub
    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        TBCsmYear.Text = parRow("csmYear")
        TBCsmNo.Text = parRow("csmNo")
        TBCsmNo.ToolTip = parRow("csmNo")
        TBCsmCnt.Text = Val(parRow("csmCnt") & "")
        ' "#,0" adds thousands separators, so 12345 shows as "12,345".
        TBCsmMoney.Text = Format(Val(parRow("csmMoney") & ""), "#,0")
        TBCsmDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parRow("csmSDate") & "")
        TBMemo.Text = parRow("csmMemo") & ""
        txtcsmPayDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parRow("csmPayDate") & "")
        txtBatchNo.Text = parRow("BatchNo").ToString
        txtBatchNo.ToolTip = parRow("csmNo")
        Try
            ' A code not present in the list makes SelectedValue throw; the catch clears the
            ' selection instead.
            ddl_SortList.SelectedValue = parRow("csCode") & ""
        Catch ex As Exception
            ddl_SortList.SelectedIndex = -1
        End Try
        ' The roster is rebound for the newly selected sort code before its value is looked up.
        BindDDLRosterData()
        Try
            ' FindByValue returns Nothing for an unknown code, IndexOf then gives -1, and the
            ' roster ends up with no selection.
            ddl_cashRoster.SelectedIndex = ddl_cashRoster.Items.IndexOf(ddl_cashRoster.Items.FindByValue(parRow("crCode") & ""))
        Catch ex As Exception
            ddl_cashRoster.SelectedIndex = -1
        End Try

    End Sub
    '檢查輸入資料，在儲存時執行，return值為OK可儲存，否則為錯誤訊息
    Private Function CheckAllInputData()
        Dim strMsg As String

        ' Blank dates are allowed; only non-empty text that StrToDate cannot parse is reported.
        If Trim(TBCsmDate.Text) <> "" Then
            If StrToDate(TBCsmDate.Text) Is Nothing Then
                If strMsg <> "" Then strMsg &= vbCrLf
                strMsg &= "請示日期日期格式錯誤。"
            End If
        End If

        If Trim(txtcsmPayDate.Text) <> "" Then
            If StrToDate(txtcsmPayDate.Text) Is Nothing Then
                If strMsg <> "" Then strMsg &= vbCrLf
                strMsg &= "付款日期日期格式錯誤。"
            End If
        End If


        Dim intX As Integer
        Dim iMoney As Double
        iMoney = 0
        ' Example: two selected rows of 1,000 and 250 give money 1250 and count 2; the money is
        ' written without separators, and the save routines strip commas anyway.
        For intX = 0 To objGrid2DT.Rows.Count - 1
            iMoney += Val(objGrid2DT.Rows(intX)("acvMoney") & "")
        Next
        TBCsmMoney.Text = iMoney
        TBCsmCnt.Text = objGrid2DT.Rows.Count
        If strMsg = "" Then
            strMsg = "OK"
        End If

        Return strMsg
    End Function
    '資料更新
    '刪除作業
    Private Function UpdateDeleteData() As String
        ' All delete steps share one connection and transaction, and commit happens only after the
        ' last step succeeds.
        Dim objConn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn()
        objConn.Open()
        Dim objCmd As SqlClient.SqlCommand = objConn.CreateCommand
        objCmd.CommandType = CommandType.Text
        Dim objTran As SqlClient.SqlTransaction = objConn.BeginTransaction
        objCmd.Connection = objConn
        objCmd.Transaction = objTran

        Try

            ' Removes the main record first, then its detail rows, both keyed by year and the
            ' number held in TBCsmNo.ToolTip.
            DB.Cash.DAT.BaseCash.DeleteCashMainData(intDefYear, CInt(TBCsmNo.ToolTip), Nothing, Nothing, Nothing, 0, 0, Nothing, Nothing, 0, False, Nothing, False, Nothing, Nothing, objCmd, objTran)
            '刪除撥還主檔明細檔
            DB.Cash.DAT.BaseCash.DeleteCashDtlData(intDefYear, CInt(TBCsmNo.ToolTip), 0, 0, 0, -1, -1, -1, -1, 0, 0, 0, objCmd, objTran)

            ' Looks up the csCode of the cash-kind row matching the current payee, kind, user and
            ' sort code; with no match an empty code is passed to the order-number delete.
            Dim drs As DataRow() = objCashKindDT.Select("crCode='" & ddl_cashRoster.SelectedValue & _
                                                        "' AND cskKind='" & strCsmKind & _
                                                        "' AND cskUser='" & strDefUserName & _
                                                        "' AND csCode='" & ddl_SortList.SelectedValue & "'")
            Dim strCsCode As String = ""
            If drs.Length > 0 Then
                strCsCode = drs(0)("csCode") & ""
            End If

            DB.Cash.DAT.CtrlSet.DeleteCashOrderNoData(strCsCode, , , intDefYear, TBCsmNo.ToolTip, objCmd, objConn, objTran)


            ' The pay-name list exists only for kind "0", which matches the insert done in
            ' UpdateAddData.
            If strCsmKind = "0" Then
                cashPayNameList.AutoDeleteCashPayNameListDT(intDefYear, CInt(TBCsmNo.Text), objConn, objTran)
            End If

            objTran.Commit()

            Return "Y"
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            objCmd.Dispose()
            objConn.Close() : objConn.Dispose()
        End Try
    End Function
    ' EditData
    Private Function UpdateEditData() As String
        Dim objConn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn()
        objConn.Open()
        Dim objCmd As SqlClient.SqlCommand = objConn.CreateCommand
        objCmd.CommandType = CommandType.Text
        Dim objTran As SqlClient.SqlTransaction = objConn.BeginTransaction
        objCmd.Connection = objConn
        objCmd.Transaction = objTran

        Try
            '先刪除原來資料再新增一遍
            '刪除撥還主檔明細檔
            DB.Cash.DAT.BaseCash.DeleteCashDtlData(intDefYear, CInt(TBCsmNo.ToolTip), 0, 0, 0, -1, -1, -1, -1, 0, 0, 0, objCmd, objTran, objConn)
            '寫入領墊繳款單主檔明細檔
            Dim intX As Integer

            With objGrid2DT
                For intX = 0 To .Rows.Count - 1
                    '寫入領墊繳款單主明細檔
                    DB.Cash.DAT.BaseCash.InsertCashDtlData(intDefYear, CInt(TBCsmNo.ToolTip), Val(.Rows(intX)("acmYear") & ""), Val(.Rows(intX)("acmNo") & ""), Val(.Rows(intX)("acvNo") & ""), Val(.Rows(intX)("acmNo1") & ""), Val(.Rows(intX)("acvNo1") & ""), Val(.Rows(intX)("acmNo2") & ""), Val(.Rows(intX)("acvNo2") & ""), Val(.Rows(intX)("acpPayYear") & ""), Val(.Rows(intX)("acpPayNo") & ""), Val(.Rows(intX)("acvSubNo") & ""), objCmd, objTran, objConn, Val(.Rows(intX)("acmNoPrv") & ""), intX + 1)
                Next
            End With

            '修改計畫代付(墊)領用主檔
            DB.BaseSql.DAT.BaseCash.EditCashMainData(intDefYear, CInt(TBCsmNo.ToolTip), TBCsmDate.Text, TBCsmDate.Text, TBMemo.Text, objGrid2DT.Rows.Count, Val(Replace(TBCsmMoney.Text, ",", "")), , , , True, strLoginUserName, , , ,
                                                             objCmd, objTran, objConn,
                                                             txtcsmPayDate.Text.Trim)

            '更新單位領用主檔筆數及金額
            DB.Cash.DAT.DiffUpdate.UpdateCashCntMoneyDT(intDefYear, TBCsmNo.ToolTip, , objCmd, objConn, objTran)

            ' Unlike add and delete, this pay-name step runs for every csmKind, looking up the
            ' record's main number and then updating the list by it.
            Dim intCsmMainNo As Integer = DB.Cash.DAT.cashPayNameList.SelectCsmMainNoVal(intDefYear, TBCsmNo.Text, objConn, objTran)
            DB.Cash.DAT.cashPayNameList.DeleteModifyCashPayNameListDT(intDefYear, TBCsmNo.Text, intCsmMainNo, objConn, objTran)


            objTran.Commit()

            Return "Y"
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            objCmd.Dispose()
            objConn.Close() : objConn.Dispose()
        End Try


    End Function
    ' Add
    Private Function UpdateAddData()
        Dim objConn As SqlClient.SqlConnection = ToolsFun.MsDbFun.NewConn()
        objConn.Open()
        Dim objCmd As SqlClient.SqlCommand = objConn.CreateCommand
        objCmd.CommandType = CommandType.Text
        Dim objTran As SqlClient.SqlTransaction = objConn.BeginTransaction
        objCmd.Connection = objConn
        objCmd.Transaction = objTran

        Try
            ' A new batch number is drawn inside the transaction and saved on the main record
            ' below.
            txtBatchNo.Text = BaseFun.GetNewCsmBatchNo(intDefYear, True, objConn, objTran)

            '20180926 修正，原為會計科目等跟Grid2 無經費項目做Check 才寫入動支單號
            Dim strCsCode As String = ""
            strCsCode = ddl_SortList.SelectedValue

            ' The next order number is queried without the transaction objects, by kind, user,
            ' year, sort code and payee.
            Dim intCnOrderNo As Integer = DB.Cash.DAT.CtrlSet.GetMaxCnOrderNoData("0", strCsmKind, strDefUserName, intDefYear, strCsCode, ddl_cashRoster.SelectedValue)
            ' Formatted order number: the last three digits of the zero-padded year, then the
            ' order number padded to three digits; year 95 and order 12 give "095012".
            Dim strCnOrderNo As String = Microsoft.VisualBasic.Right("0" & intDefYear, 3) & Microsoft.VisualBasic.Right("000" & intCnOrderNo, 3)
            ' Details, main record and totals are written only if the order-number insert returns
            ' "Y"; any "N" returns without Commit.
            If DB.Cash.DAT.CtrlSet.InsertCashOrderNoData(strCsCode, "0", strCsmKind, TBCsmNo.ToolTip, intDefYear, intCnOrderNo, strCnOrderNo, objCmd, objConn, objTran) = "Y" Then

                Dim intX As Integer
                With objGrid2DT
                    For intX = 0 To .Rows.Count - 1
                        '寫入領墊繳款單主明細檔(在一併寫入 20181001 新增動支單號)
                        DB.Cash.DAT.BaseCash.InsertCashDtlData(intDefYear, CInt(TBCsmNo.ToolTip), Val(.Rows(intX)("acmYear") & ""), Val(.Rows(intX)("acmNo") & ""), Val(.Rows(intX)("acvNo") & ""), Val(.Rows(intX)("acmNo1") & ""), Val(.Rows(intX)("acvNo1") & ""), Val(.Rows(intX)("acmNo2") & ""), Val(.Rows(intX)("acvNo2") & ""), Val(.Rows(intX)("acpPayYear") & ""), Val(.Rows(intX)("acpPayNo") & ""), Val(.Rows(intX)("acvSubNo") & ""), objCmd, objTran, objConn, Val(.Rows(intX)("acmNoPrv") & ""), intX + 1)

                    Next
                End With

                '寫入撥還主檔
                If BaseCash.InsertCashMainData(intDefYear, Val(TBCsmNo.ToolTip), TBCsmDate.Text, TBCsmDate.Text, TBMemo.Text, Val(TBCsmCnt.Text), Val(Replace(TBCsmMoney.Text, ",", "")), Nothing, Nothing, 0, True, strLoginUserName, False, Nothing, Nothing, objCmd, objTran, objConn,
                                                   txtBatchNo.Text.Trim, txtcsmPayDate.Text.Trim) = "Y" Then

                    '更新單位領用主檔筆數及金額
                    DB.Cash.DAT.DiffUpdate.UpdateCashCntMoneyDT(intDefYear, TBCsmNo.ToolTip, , objCmd, objConn, objTran)


                    '手動帳戶檔及領用計劃檔
                    If strCsmKind = "0" Then

                        ' Kind "0" also gets a pay-name list entry under the next per-year
                        ' csmMainNo from cashPayName.
                        Dim CsmMainNo As Integer = ToolsFun.MsDbFun.GetDbTableYearInc("cashPayName", "csmYear", intDefYear, "csmMainNo")
                        DB.Cash.DAT.cashPayNameList.AutoInsertCashPayNameListDT(intDefYear, CInt(TBCsmNo.Text), CsmMainNo, objConn, objTran)
                    End If
                    ' After the main record has stored the batch number, the box is overwritten to
                    ' show the numeric order number.
                    txtBatchNo.Text = intCnOrderNo
                    objTran.Commit()

                    Return "Y"
                Else
                    Return "N"
                End If
            Else
                Return "N"
            End If
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            Return "N"
        Finally
            objCmd.Dispose()
            objConn.Close() : objConn.Dispose()
        End Try
    End Function


    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If TBSearchSql.Text <> "" Then
            ' Jumps to a record by number within strCsCodeList and the current memo filter; the
            ' text is reset to the placeholder afterwards so the same input raises TextChanged
            ' again.
            MoveToCurrentData(GetInt(TBSearchSql.Text), , , , strCsCodeList, , TBFindSql.Value)
        End If
        TBSearchSql.Text = "尋找領用編號"
    End Sub
    Protected Sub TBSearchSql2_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql2.TextChanged
        If TBSearchSql2.Text <> "" Then
            ' Same jump, but by batch number, which MoveToCurrentData adds to its WHERE text.
            MoveToCurrentData(0, , , , strCsCodeList, TBSearchSql2.Text.Trim, TBFindSql.Value)
        End If
        TBSearchSql2.Text = "尋找領用批號"
    End Sub


    '=== 以下為DataGrid2部份 ===
    '=========================
    Private Sub LoadGrid2Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal parStatus As String = "1", Optional ByVal parCsCode As String = Nothing)
        Dim objDT As DataTable
        ' parStatus selects the set of detail rows: "1" for the saved record, 2 for add candidates
        ' (number 0), 3 for an edited record's own plus candidate rows; parCsCode receives the
        ' payee or LBSort value.
        objDT = DB.Cash.DAT.ActCashDT.GetCashDtlDT(parCsmYear, parCsmNo, parStatus, "1", "cashDtl", , , , strUnitFilter, "", strCsmKind,, "0", parCsCode, , SortFlag)
        DataGrid2.DataSource = objDT
        DataGrid2.DataBind()


        ' Rows with OrderFlag '1' become the new objGrid2DT, replacing the table built at
        ' InitComplete, so BindGrid2Data ticks exactly those rows.
        objDT.DefaultView.RowFilter = " OrderFlag='1' "
        objGrid2DT = objDT.DefaultView.ToTable.Copy

        BindGrid2Data()
    End Sub
    Private Function SaveGrid2Data() As Integer
        With DataGrid2
            Dim intX As Integer
            Dim objCB As HtmlControls.HtmlInputCheckBox
            Dim objNewRow As DataRow

            ' Reads the posted checkbox state of each DataGrid2 row and appends a copy of its key
            ' labels; money has its thousands separators removed before Val.
            For intX = 0 To .Items.Count - 1
                objCB = CType(.Items(intX).FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox)
                If Not (objCB Is Nothing) Then
                    If objCB.Checked Then
                        objNewRow = objGrid2DT.NewRow
                        objNewRow("acmYear") = Val(CType(.Items(intX).FindControl("labacmYear"), Label).Text)
                        objNewRow("acmNo") = Val(CType(.Items(intX).FindControl("labacmNo"), Label).Text)
                        objNewRow("acvNo") = Val(CType(.Items(intX).FindControl("labacvNo"), Label).Text)
                        objNewRow("acmNo1") = Val(CType(.Items(intX).FindControl("labacmNo1"), Label).Text)
                        objNewRow("acvNo1") = Val(CType(.Items(intX).FindControl("labacvNo1"), Label).Text)
                        objNewRow("acmNo2") = Val(CType(.Items(intX).FindControl("labacmNo2"), Label).Text)
                        objNewRow("acvNo2") = Val(CType(.Items(intX).FindControl("labacvNo2"), Label).Text)
                        objNewRow("acpPayYear") = Val(CType(.Items(intX).FindControl("labacpPayYear"), Label).Text)
                        objNewRow("acpPayNo") = Val(CType(.Items(intX).FindControl("labacpPayNo"), Label).Text)
                        objNewRow("acvSubNo") = Val(CType(.Items(intX).FindControl("labacvSubNo"), Label).Text)
                        objNewRow("acmNoPrv") = Val(CType(.Items(intX).FindControl("labacmNoPrv"), Label).Text)
                        objNewRow("acvMoney") = Val(Replace(CType(.Items(intX).FindControl("LBdgMoney"), Label).Text, ",", ""))
                        objGrid2DT.Rows.Add(objNewRow)
                    End If
                End If
            Next
        End With

        ' Returns checkedCnt, which this method does not change.
        Return checkedCnt
    End Function
    Private Sub BindGrid2Data()
        Dim intX, intY As Integer
        Dim objCB As HtmlControls.HtmlInputCheckBox
        Dim EnableFlag As Boolean

        ' Checkboxes, including the select-all box, are editable only in add and edit.
        If Me.ViewState("strWorkStatus") = "add" OrElse Me.ViewState("strWorkStatus") = "edit" Then
            EnableFlag = True
            DisableGrid2Checkbox(EnableFlag)
        Else
            EnableFlag = False
            DisableGrid2Checkbox(False)

        End If

        Dim canbedeleted As Boolean = True


        ' Each saved row ticks the first grid row whose eleven key labels match it; the inner loop
        ' stops there.
        If objGrid2DT.Rows.Count > 0 Then
            For intY = 0 To objGrid2DT.Rows.Count - 1
                With DataGrid2
                    For intX = 0 To .Items.Count - 1
                        If Val(objGrid2DT.Rows(intY)("acmYear") & "") = Val(CType(.Items(intX).FindControl("labacmYear"), Label).Text) And Val(objGrid2DT.Rows(intY)("acmNo") & "") = Val(CType(.Items(intX).FindControl("labacmNo"), Label).Text) And Val(objGrid2DT.Rows(intY)("acvNo") & "") = Val(CType(.Items(intX).FindControl("labacvNo"), Label).Text) And Val(objGrid2DT.Rows(intY)("acmNo1") & "") = Val(CType(.Items(intX).FindControl("labacmNo1"), Label).Text) And Val(objGrid2DT.Rows(intY)("acvNo1") & "") = Val(CType(.Items(intX).FindControl("labacvNo1"), Label).Text) And Val(objGrid2DT.Rows(intY)("acmNo2") & "") = Val(CType(.Items(intX).FindControl("labacmNo2"), Label).Text) And Val(objGrid2DT.Rows(intY)("acvNo2") & "") = Val(CType(.Items(intX).FindControl("labacvNo2"), Label).Text) And Val(objGrid2DT.Rows(intY)("acpPayYear") & "") = Val(CType(.Items(intX).FindControl("labacpPayYear"), Label).Text) And Val(objGrid2DT.Rows(intY)("acpPayNo") & "") = Val(CType(.Items(intX).FindControl("labacpPayNo"), Label).Text) And Val(objGrid2DT.Rows(intY)("acvSubNo") & "") = Val(CType(.Items(intX).FindControl("labacvSubNo"), Label).Text) And Val(objGrid2DT.Rows(intY)("acmNoPrv") & "") = Val(CType(.Items(intX).FindControl("labacmNoPrv"), Label).Text) Then
                            objCB = CType(.Items(intX).FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox)
                            If Not (objCB Is Nothing) Then
                                objCB.Checked = True
                                objCB.Disabled = IIf(EnableFlag, False, True)
                            End If

                            Dim IsReturn As String = CType(.Items(intX).FindControl("LBIsReturn"), Label).Text
                            ' Rows whose LBIsReturn is not "0" stay ticked and locked with a
                            ' tooltip, and they also block deleting the record.
                            If IsReturn <> "0" Then
                                objCB.Disabled = True
                                objCB.Attributes.Add("title", "已做撥還作業，無法取消選取!")
                                canbedeleted = False
                            End If


                            Exit For
                        End If
                    Next
                End With
            Next
        End If

        '將要刪除的收案，其所對應之已撥還明細檔db實貳摺本

        If Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "add" Then
            If Not canbedeleted Then
                BtnDelete.Enabled = False
                BtnDelete.ToolTip = "某筆動支已做撥還作業，故無法刪除!"
            Else
                BtnDelete.Enabled = True
                BtnDelete.ToolTip = ""

            End If

        End If


    End Sub
    ''' <summary>
    ''' Alternative tick routine: while browsing, rows with labOrderFlag 1 are ticked and locked; in
    ''' add or edit, saved rows are ticked by key, or, with none saved, flagged rows are ticked and
    ''' left editable.
    ''' </summary>
    Private Sub BindGrid2DataV1()
        Dim intX, intY As Integer
        Dim objCB As HtmlControls.HtmlInputCheckBox

        If Me.ViewState("strWorkStatus") <> "add" And Me.ViewState("strWorkStatus") <> "edit" Then
            With DataGrid2
                For intX = 0 To .Items.Count - 1
                    If Val(CType(.Items(intX).FindControl("labOrderFlag"), Label).Text) = 1 Then
                        objCB = CType(.Items(intX).FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox)
                        If Not (objCB Is Nothing) Then
                            objCB.Checked = True
                            objCB.Disabled = True
                        End If
                    End If
                Next
            End With
        Else
            If objGrid2DT.Rows.Count > 0 Then
                For intY = 0 To objGrid2DT.Rows.Count - 1
                    With DataGrid2
                        For intX = 0 To .Items.Count - 1
                            If objGrid2DT.Rows(intY)("acmYear") = Val(CType(.Items(intX).FindControl("labacmYear"), Label).Text) And objGrid2DT.Rows(intY)("acmNo") = Val(CType(.Items(intX).FindControl("labacmNo"), Label).Text) And objGrid2DT.Rows(intY)("acvNo") = Val(CType(.Items(intX).FindControl("labacvNo"), Label).Text) And objGrid2DT.Rows(intY)("acmNo1") = Val(CType(.Items(intX).FindControl("labacmNo1"), Label).Text) And objGrid2DT.Rows(intY)("acvNo1") = Val(CType(.Items(intX).FindControl("labacvNo1"), Label).Text) And objGrid2DT.Rows(intY)("acmNo2") = Val(CType(.Items(intX).FindControl("labacmNo2"), Label).Text) And objGrid2DT.Rows(intY)("acvNo2") = Val(CType(.Items(intX).FindControl("labacvNo2"), Label).Text) And objGrid2DT.Rows(intY)("acpPayYear") = Val(CType(.Items(intX).FindControl("labacpPayYear"), Label).Text) And objGrid2DT.Rows(intY)("acpPayNo") = Val(CType(.Items(intX).FindControl("labacpPayNo"), Label).Text) And objGrid2DT.Rows(intY)("acvSubNo") = Val(CType(.Items(intX).FindControl("labacvSubNo"), Label).Text) And objGrid2DT.Rows(intY)("acmNoPrv") = Val(CType(.Items(intX).FindControl("labacmNoPrv"), Label).Text) Then
                                If Not (objCB Is Nothing) Then
                                    objCB.Checked = True
                                End If
                                Exit For
                            End If
                        Next
                    End With
                Next
            Else
                With DataGrid2
                    For intX = 0 To .Items.Count - 1
                        If Val(CType(.Items(intX).FindControl("labOrderFlag"), Label).Text) = 1 Then
                            objCB = CType(.Items(intX).FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox)
                            If Not (objCB Is Nothing) Then
                                objCB.Checked = True
                                objCB.Disabled = False
                            End If
                        End If
                    Next
                End With
            End If
        End If
    End Sub
    Private Sub DataGrid2_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid2.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or _
            e.Item.ItemType = ListItemType.SelectedItem Or _
            e.Item.ItemType = ListItemType.AlternatingItem Or _
            e.Item.ItemType = ListItemType.EditItem Then
            ' Per-row rules for the select checkbox: missing funding names, a voucher already
            ' issued, and scanned state.
            Dim objCB As HtmlControls.HtmlInputCheckBox = CType(e.Item.FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox)

            Dim strPlanData As String = Replace(CType(e.Item.FindControl("lab_plnPlanName"), Label).Text, "&nbsp;", "")
            Dim strOutlayData As String = Replace(CType(e.Item.FindControl("lab_oulOutlayName"), Label).Text, "&nbsp;", "")
            Dim chkWordNum As String = CType(e.Item.FindControl("linkacmWordNum"), HyperLink).ToolTip
            Dim strAcpGroupNo As String = ""
            If CType(e.Item.FindControl("lbAcpGroupNo"), Label) IsNot Nothing Then strAcpGroupNo = CType(e.Item.FindControl("lbAcpGroupNo"), Label).Text

            ' A row counts as lacking funding data when either the plan or the outlay name is
            ' blank once "&nbsp;" is removed.
            If strPlanData = "" Or strOutlayData = "" Then

                '20180831 檢查是都是無經費科目，是的話則不允許寫入動支
                If strPlanData <> "" Then
                    Dim intacmYear As Integer = CInt(CType(e.Item.FindControl("LBdgAcmYear"), Label).Text)
                    Dim strPlnPlanCode As String = CType(e.Item.FindControl("LBdgPlnPlanCode"), Label).Text
                    Dim strUnitNo As String = CType(e.Item.FindControl("LBdgUnitNo"), Label).Text
                    ' With a plan but no outlay, non-outlay account codes are looked up for the
                    ' row's year, plan and unit; finding none makes the row unselectable.
                    Dim dtOutlay As DataTable = DB.Cash.DAT.ActAccCode.GetNonOutlayCodeDT(intacmYear, strPlnPlanCode, strUnitNo)


                    If dtOutlay.Rows.Count = 0 Then
                        ' Earlier rows with the same acmWordNum are disabled too; later rows are
                        ' not bound yet, so they are handled when their own turn comes.
                        For intX As Integer = 0 To e.Item.ItemIndex - 1
                            Dim wordNum As String = CType(DataGrid2.Items(intX).FindControl("linkacmWordNum"), HyperLink).ToolTip
                            Dim objCB1 As HtmlControls.HtmlInputCheckBox = CType(DataGrid2.Items(intX).FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox)
                            If wordNum = chkWordNum Then
                                objCB1.Disabled = True
                            End If
                        Next
                        objCB.Disabled = True
                        objCB.Attributes.Add("title", "未設定計畫或用途別名稱，無法支領")
                    End If

                End If

            Else
                objCB.Disabled = False
            End If

            ' A non-empty voucher group number locks the checkbox regardless of the rules above.
            If Not strAcpGroupNo = "" Then
                objCB.Disabled = True
                objCB.Attributes.Add("title", "已開傳票:" & strAcpGroupNo & "。無法異動!")
            End If


            ' acmWordNum is put on the checkbox so the client-side checkSelect can act on all rows
            ' with the same file number.
            objCB.Attributes.Add("alt", DataBinder.Eval(e.Item.DataItem, "acmWordNum"))
            objCB.Attributes.Add("onclick", "checkSelect('" & DataBinder.Eval(e.Item.DataItem, "acmWordNum") & "')")

            ' Only in a scan request does the bound table carry the checkedFlag column; the empty
            ' catch covers tables without it.
            If FromScanFlag Then
                Try
                    objCB.Attributes.Add("checked", DataBinder.Eval(e.Item.DataItem, "checkedFlag"))
                Catch ex As Exception

                End Try

            End If

        End If
    End Sub
    Private Sub DisableGrid2Checkbox(Optional ByVal EnableFlag As Boolean = False)
        With DataGrid2
            ' The header row is reached as the first child of the grid's first control; any
            ' failure to find or cast the select-all box is ignored.
            Dim objControl As Control = .Controls(0).Controls(0)

            Try
                CType(objControl.FindControl("CBdgSelectAll1"), CheckBox).Enabled = EnableFlag
            Catch ex As Exception

            End Try
        End With


    End Sub

    '月 選項改變時
    Private Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        ' BindGrid1Data only sets the data source, so the page and selection reset here still
        ' apply before Page_PreRender binds, where the -1 selection is clamped to 0.
        BindGrid1Data()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub
    '付款種類 選項改變時
    Private Sub ddl_PaymentKind_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddl_PaymentKind.SelectedIndexChanged
        BindGrid1Data()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub
    Protected Sub BtnSetCode_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim intRowIndex As Integer

        ' The row index travels in the sender's CssClass, read late-bound.
        intRowIndex = sender.cssclass
        Dim wordnum As String = CType(DataGrid2.Items(intRowIndex).FindControl("lbtn_acmWordNum"), LinkButton).ToolTip
        '導向取得資料

        Response.Redirect("../UI.Prod.Web/FrmProdPay.aspx?menuID=15A1&acmWordNum=" & wordnum)

    End Sub
    '屬性選項改變時
    Private Sub ddl_Sort_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddl_Sort.SelectedIndexChanged
        BindGrid1Data()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub
    '收案選項改變時
    Private Sub ddl_cashRoster_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddl_cashRoster.SelectedIndexChanged
        ' A new payee replaces the candidate details with that payee's status-2 rows, so the
        ' totals restart at zero.
        LoadGrid2Data(intDefYear, 0, 2, ddl_cashRoster.SelectedValue)
        TBCsmCnt.Text = "0"
        TBCsmMoney.Text = "0"
    End Sub
    '會計科目選項 改變
    Private Sub ddl_SortList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddl_SortList.SelectedIndexChanged
        ' The roster depends on the sort code, so it is rebound whenever the sort code changes.
        BindDDLRosterData()
    End Sub

    '檔號改變時 datagrid2內checkbox勾選
    Protected Sub txt_acmWordNum_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt_acmWordNum.TextChanged
        Dim objDT As DataTable
        FromScanFlag = True
        ' The scanned table is stored in the session under the file-number text; with no entry,
        ' nothing changes and the flag has no effect on DataGrid2.
        objDT = Session(txt_acmWordNum.Text) 'scan Table
        If objDT Is Nothing Then Exit Sub
        SaveDataGrid2_ScanDT(objDT)
        SumDataGrid2Data()
    End Sub
    ''' <summary>
    ''' Merges a scanned table into DataGrid2: it ticks the scanned rows, captures all ticks,
    ''' rebinds the candidates with flagged rows first, then re-ticks every flagged row; it returns
    ''' the scanned table.
    ''' </summary>
    Private Function SaveDataGrid2_ScanDT(ByVal objDT_Scan As DataTable)
        Dim checkedDT As DataTable '掃描過來的DT
        Dim GridDT As DataTable 'Grid2的DT
        Dim objSumDT As DataTable 'Scan+Grid2的資料
        Dim EnableFlag As Boolean
        Dim intX, intY, intZ As Integer
        Dim objCB As HtmlControls.HtmlInputCheckBox

        If Me.ViewState("strWorkStatus") = "add" OrElse Me.ViewState("strWorkStatus") = "edit" Then
            EnableFlag = True
        Else
            EnableFlag = False
        End If

        checkedDT = objDT_Scan

        ' First pass ticks the current grid rows that match a scanned row on ten keys (acmNoPrv is
        ' not compared), so SaveGrid2Data below includes them.
        For intX = 0 To checkedDT.Rows.Count - 1
            For intY = 0 To DataGrid2.Items.Count - 1
                objCB = CType(DataGrid2.Items(intY).FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox)
                If checkedDT.Rows(intX)("acmYear") = Val(CType(DataGrid2.Items(intY).FindControl("labacmYear"), Label).Text) And checkedDT.Rows(intX)("acmNo") = Val(CType(DataGrid2.Items(intY).FindControl("labacmNo"), Label).Text) And checkedDT.Rows(intX)("acvNo") = Val(CType(DataGrid2.Items(intY).FindControl("labacvNo"), Label).Text) And checkedDT.Rows(intX)("acmNo1") = Val(CType(DataGrid2.Items(intY).FindControl("labacmNo1"), Label).Text) And checkedDT.Rows(intX)("acvNo1") = Val(CType(DataGrid2.Items(intY).FindControl("labacvNo1"), Label).Text) And checkedDT.Rows(intX)("acmNo2") = Val(CType(DataGrid2.Items(intY).FindControl("labacmNo2"), Label).Text) And checkedDT.Rows(intX)("acvNo2") = Val(CType(DataGrid2.Items(intY).FindControl("labacvNo2"), Label).Text) And checkedDT.Rows(intX)("acpPayYear") = Val(CType(DataGrid2.Items(intY).FindControl("labacpPayYear"), Label).Text) And checkedDT.Rows(intX)("acpPayNo") = Val(CType(DataGrid2.Items(intY).FindControl("labacpPayNo"), Label).Text) And checkedDT.Rows(intX)("acvSubNo") = Val(CType(DataGrid2.Items(intY).FindControl("labacvSubNo"), Label).Text) Then '水平

                    If Not (objCB Is Nothing) Then
                        objCB.Checked = True
                        objCB.Disabled = IIf(EnableFlag, False, True)
                    End If

                    Exit For
                End If
            Next
        Next


        '存到objDT
        SaveGrid2Data()

        '重新bind  grid2內選項
        '取得grid2DT
        If Me.ViewState("strWorkStatus") = "edit" Then
            ' Edit reloads the edited record's rows (status 3) using the LBSort value; add reloads
            ' the payee's candidates (status 2).
            GridDT = DB.Cash.DAT.ActCashDT.GetCashDtlDT(intDefYear, CInt(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip), 3, "1", "cashDtl", , , , strUnitFilter, "", strCsmKind, , "0", CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(1), , SortFlag)
        Else
            GridDT = DB.Cash.DAT.ActCashDT.GetCashDtlDT(intDefYear, 0, 2, "1", "cashDtl", , , , strUnitFilter, "", strCsmKind, , "0", ddl_cashRoster.SelectedValue, , SortFlag)
        End If

        '新增cloumn
        GridDT.Columns.Add("CheckedFlag")

        ' "2" marks a scanned row, and "1" a row among the captured ticks; the captured check runs
        ' second, so a row in both ends up "1", which holds for every scanned row that was already
        ' in the grid.
        For Each grid2_ROW As DataRow In GridDT.Rows
            For Each scan_ROW As DataRow In objDT_Scan.Rows
                If grid2_ROW("acmYear") = scan_ROW("acmYear") _
                    And grid2_ROW("acmNo") = scan_ROW("acmNo") _
                    And grid2_ROW("acvNo") = scan_ROW("acvNo") _
                    And grid2_ROW("acmNo1") = scan_ROW("acmNo1") _
                    And grid2_ROW("acvNo1") = scan_ROW("acvNo1") _
                    And grid2_ROW("acmNo2") = scan_ROW("acmNo2") _
                    And grid2_ROW("acvNo2") = scan_ROW("acvNo2") _
                    And grid2_ROW("acpPayYear") = scan_ROW("acpPayYear") _
                    And grid2_ROW("acpPayNo") = scan_ROW("acpPayNo") _
                    And grid2_ROW("acvSubNo") = scan_ROW("acvSubNo") Then '水平
                    grid2_ROW("CheckedFlag") = "2"
                    Exit For
                End If
            Next
            For Each save_ROW As DataRow In objGrid2DT.Rows
                If grid2_ROW("acmYear") = save_ROW("acmYear") _
                    And grid2_ROW("acmNo") = save_ROW("acmNo") _
                    And grid2_ROW("acvNo") = save_ROW("acvNo") _
                    And grid2_ROW("acmNo1") = save_ROW("acmNo1") _
                    And grid2_ROW("acvNo1") = save_ROW("acvNo1") _
                    And grid2_ROW("acmNo2") = save_ROW("acmNo2") _
                    And grid2_ROW("acvNo2") = save_ROW("acvNo2") _
                    And grid2_ROW("acpPayYear") = save_ROW("acpPayYear") _
                    And grid2_ROW("acpPayNo") = save_ROW("acpPayNo") _
                    And grid2_ROW("acvSubNo") = save_ROW("acvSubNo") Then '水平
                    grid2_ROW("CheckedFlag") = "1"
                    Exit For
                End If
            Next
        Next
        '排序
        GridDT.DefaultView.Sort = "CheckedFlag DESC"
        DataGrid2.DataSource = GridDT.DefaultView.ToTable
        DataGrid2.DataBind()
        '篩選CheckedFlag=1的項目勾選
        GridDT.DefaultView.RowFilter = "CheckedFlag='1' OR CheckedFlag='2'"
        objSumDT = GridDT.DefaultView.ToTable
        '篩選出來的跑回圈，一樣篩選DATAGRID2內的值，並勾選
        For intZ = 0 To objSumDT.Rows.Count - 1
            For intY = 0 To DataGrid2.Items.Count - 1
                objCB = CType(DataGrid2.Items(intY).FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox)
                If objSumDT.Rows(intZ)("acmYear") = Val(CType(DataGrid2.Items(intY).FindControl("labacmYear"), Label).Text) And objSumDT.Rows(intZ)("acmNo") = Val(CType(DataGrid2.Items(intY).FindControl("labacmNo"), Label).Text) And objSumDT.Rows(intZ)("acvNo") = Val(CType(DataGrid2.Items(intY).FindControl("labacvNo"), Label).Text) And objSumDT.Rows(intZ)("acmNo1") = Val(CType(DataGrid2.Items(intY).FindControl("labacmNo1"), Label).Text) And objSumDT.Rows(intZ)("acvNo1") = Val(CType(DataGrid2.Items(intY).FindControl("labacvNo1"), Label).Text) And objSumDT.Rows(intZ)("acmNo2") = Val(CType(DataGrid2.Items(intY).FindControl("labacmNo2"), Label).Text) And objSumDT.Rows(intZ)("acvNo2") = Val(CType(DataGrid2.Items(intY).FindControl("labacvNo2"), Label).Text) And objSumDT.Rows(intZ)("acpPayYear") = Val(CType(DataGrid2.Items(intY).FindControl("labacpPayYear"), Label).Text) And objSumDT.Rows(intZ)("acpPayNo") = Val(CType(DataGrid2.Items(intY).FindControl("labacpPayNo"), Label).Text) And objSumDT.Rows(intZ)("acvSubNo") = Val(CType(DataGrid2.Items(intY).FindControl("labacvSubNo"), Label).Text) Then
                    If Not (objCB Is Nothing) Then
                        objCB.Checked = True
                        objCB.Disabled = IIf(EnableFlag, False, True)

                        Dim IsReturn As String = CType(DataGrid2.Items(intY).FindControl("LBIsReturn"), Label).Text
                        ' Rows already returned (LBIsReturn not "0") stay ticked but locked, as in
                        ' BindGrid2Data.
                        If IsReturn <> "0" Then
                            objCB.Disabled = True
                            objCB.Attributes.Add("title", "已做撥還作業，無法取消選取!")
                        End If
                    End If

                    Exit For
                End If
            Next
        Next


        Return objDT_Scan

    End Function
    ''' <summary>
    ''' Totals come from the rendered checkboxes, not from objGrid2DT; for example, ticked rows of
    ''' "1,000" and "250" give count 2 and money 1250.
    ''' </summary>
    Private Sub SumDataGrid2Data()
        Dim intX, intCheck As Integer
        Dim dgCheck As HtmlControls.HtmlInputCheckBox
        Dim lbMoney As Label
        Dim SumMoney As Double

        With DataGrid2
            For intX = 0 To .Items.Count - 1
                dgCheck = CType(.Items(intX).FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox)
                lbMoney = CType(.Items(intX).FindControl("LBdgMoney"), Label)
                If dgCheck.Checked = True Then
                    intCheck += 1
                    SumMoney += Val(Replace(lbMoney.Text, ",", ""))
                End If
            Next
            TBCsmCnt.Text = intCheck
            TBCsmMoney.Text = SumMoney
        End With
    End Sub


    ''' <summary>
    ''' Wraps ReloadFlag; btn_Reload_Click sets it to true.
    ''' </summary>
    Public Property ReloadState() As Boolean
        Get
            Return ReloadFlag
        End Get

        Set(ByVal value As Boolean)
            ReloadFlag = value
        End Set
    End Property
    Protected Sub btn_Reload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Reload.Click
        ReloadState = True

        ' Captures the current ticks into objGrid2DT before the difference check.
        SaveGrid2Data()

        If Me.ViewState("strWorkStatus") = "edit" Then
            ' Only in edit: runs the difference check for the selected record, then reads back the
            ' recomputed count and total money, shown with thousands separators; a total that
            ' TryParse cannot read shows as 0.
            BIZ.Cash.DAT.CachChange.CheckDiffrenceData("0", intDefYear, CInt(CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCsmNo"), Label).ToolTip), "", Nothing)
            Dim dt As DataTable = DB.Cash.DAT.DiffUpdate.UpdateCashCntMoneyDT(intDefYear, CInt(TBCsmNo.ToolTip))
            If dt.Rows.Count > 0 Then
                TBCsmCnt.Text = dt.Rows(0)("CNT").ToString
                Dim dMoney As New Decimal
                Decimal.TryParse(dt.Rows(0)("totalMoney").ToString, dMoney)
                TBCsmMoney.Text = dMoney.ToString("#,0")
            End If
        End If

    End Sub
End Class
