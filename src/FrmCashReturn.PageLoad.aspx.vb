' Prepares the cash return page. At InitComplete it defines the column layout of the grid table
' and of a key/group-number table. On each Load it reads the session defaults, parses the menu's
' mnuMode string into mode settings, loads the cash kind and user setting tables, and builds
' tmpUserList. On the first request only, it binds the sort, sort list and roster drop-downs and
' the first grid. The strModFlag and tmpUserList values set during Load decide which data source
' each Bind method uses, so those binders depend on the permission parsing having run first.
Imports System.Data
Imports System.Data.SqlClient
Imports MyLib
Imports DB.LSBAct.DAT
Imports DB.SystemData.DAT
Imports DB.Cash.DAT
Imports MyLib.PubSub
Imports ToolsFun.WebMsgFun
Imports DB.ActToOldAcc.BIZ
Imports BL.Emp.Biz
Imports UI.Cash.Web.Global_asax
Imports DB.Base.BIZ
Imports System.Collections.Generic
Imports ToolsFun.WebDDListFun
Imports ToolsFun

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These columns are created before Load so later code can fill objGrid2DT rows. Only
    ''' FK_DetailNo is typed as Int32; every other column is added without a type and so holds
    ''' strings.
    ''' </summary>
    Private Sub Page_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete
        objGrid2DT.Columns.Add("acmYear")
        objGrid2DT.Columns.Add("acmNo")
        objGrid2DT.Columns.Add("acvNo")
        objGrid2DT.Columns.Add("acmNo1")
        objGrid2DT.Columns.Add("acvNo1")
        objGrid2DT.Columns.Add("acmNo2")
        objGrid2DT.Columns.Add("acvNo2")
        objGrid2DT.Columns.Add("acpPayYear")
        objGrid2DT.Columns.Add("acpPayNo")
        objGrid2DT.Columns.Add("acvSubNo")
        objGrid2DT.Columns.Add("acmNoPrv")
        objGrid2DT.Columns.Add("acvMoney")
        objGrid2DT.Columns.Add("FK_DetailNo", Type.GetType("System.Int32"))
        objGrid2DT.Columns.Add("FK_VisaNo")
        objGrid2DT.Columns.Add("csmPassFlag") '主管審核結果
        objGrid2DT.Columns.Add("csmUnitPassFlag") '單位主管審核結果
        objGrid2DT.Columns.Add("csmRejectCause")
        objGrid2DT.Columns.Add("csmUnitRejectCause") '單位主管退回原因

        objGrid2DT.Columns.Add("csmReturnFlag") '主管審核結果
        objGrid2DT.Columns.Add("csmUnitReturnFlag") '單位主管審核是否退回
        objGrid2DT.Columns.Add("CheckedFlag") '核取方塊
        objGrid2DT.Columns.Add("acpPayNo1")
        objGrid2DT.Columns.Add("acvSubNo1")
        objGrid2DT.Columns.Add("tmp")

        ' This table holds the account year and number, the payment year and number, and the
        ' payment group number for each entry.
        With objDT_KeyAndGroupNo
            .Columns.Add("acmYear")
            .Columns.Add("acmNo")
            .Columns.Add("acpPayYear")
            .Columns.Add("acpPayNo")
            .Columns.Add("acpGroupNo")
        End With

        ' These columns are added after the key table, so they come last in objGrid2DT's column
        ' order.
        objGrid2DT.Columns.Add("acmKidNum")
        objGrid2DT.Columns.Add("KidName")
        objGrid2DT.Columns.Add("empDepName")
        objGrid2DT.Columns.Add("empNum")
        objGrid2DT.Columns.Add("payName")
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        BasicData.CheckSession(Me, Session("Default_UserName"), 1)

        intDefYear = CInt(Session("Default_Year"))
        intDefMonth = CInt(Session("Default_Month"))

        intDefYear = CInt(Session("Default_Year")) : intDefMonth = CInt(Session("Default_Month"))
        strDefDepNo = Session("Default_UnitNo") : strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName") : strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo") : strDefTeamNo = Session("default_TeamNo")
        strDefTeamName = Session("default_TeamName") '部門隸屬

        strLoginDepName = Session("Login_UnitName") : strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo") : strLoginUserNo = Session("Login_UserNo")

        '權限
        Dim strMenuNo As String = Request.QueryString("MenuID")
        ' If there is no MenuID, or the menu row has no PK_MnuNo, the page shows the no-permission
        ' message and Response.End stops the request, so nothing below runs.
        If strMenuNo <> Nothing Then
            Dim DtSortMenu As SortedList = SysDataDT.GetMenuModeDT(strMenuNo)

            'ModFlag 1:新增 2:修改 3:審核 4:資料查詢-多(UNIT)

            If (DtSortMenu.Item("PK_MnuNo") & "") = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。") : Response.End()
            Else
                'Modeflag=1&csmKind=1
                Dim arrstrMenuMode() As String = Split(DtSortMenu.Item("mnuMode") & "", "&")
                ' mnuMode is an ampersand-separated list of key=value pairs. For example,
                ' "mod=4&csmKind=1&point=1" gives strModFlag "4", strCsmKind "1" and strCskStatus
                ' "1". The keys mod, csmKind and AutoPass are matched case-insensitively, while
                ' UnitFilter, point and myself must match case exactly.
                For intCounter As Integer = 0 To UBound(arrstrMenuMode)
                    If LCase(Split(arrstrMenuMode(intCounter), "=")(0)) = "mod" Then
                        strModFlag = Split(arrstrMenuMode(intCounter), "=")(1)
                    ElseIf LCase(Split(arrstrMenuMode(intCounter), "=")(0)) = LCase("csmKind") Then
                        strCsmKind = Split(arrstrMenuMode(intCounter), "=")(1)
                    ElseIf LCase(Split(arrstrMenuMode(intCounter), "=")(0)) = LCase("AutoPass") Then
                        strAutoPass = Split(arrstrMenuMode(intCounter), "=")(1)
                    ElseIf Split(arrstrMenuMode(intCounter), "=")(0) = "UnitFilter" Then
                        strUnitFilter = Split(arrstrMenuMode(intCounter), "=")(1)
                    ElseIf Split(arrstrMenuMode(intCounter), "=")(0) = "point" Then
                        strCskStatus = Split(arrstrMenuMode(intCounter), "=")(1)
                    ElseIf Split(arrstrMenuMode(intCounter), "=")(0) = "myself" Then
                        strMyself = Split(arrstrMenuMode(intCounter), "=")(1)
                    End If
                Next
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。") : Response.End()
        End If


        ' This runs before the empty-kind default is applied, so the script receives '' when the
        ' menu gave no csmKind.
        ibtnSearchAcmWordNum.Attributes.Add("onclick", "OpenSearchMore('" & strCsmKind & "');")

        If strCsmKind = "" Then  '旅差費整批傳票
            strCsmKind = "0"
        End If
        txt_csmKind.Text = strCsmKind
        txt_Point.Text = strCskStatus

        ' Only kind "0" outside modes 2 and 5 gets the FrmShowCash.aspx path; every other
        ' combination leaves the path empty.
        If strCsmKind = "0" And (strModFlag <> "2" And strModFlag <> "5") Then
            strShowCashPath = "FrmShowCash.aspx"
        Else
            strShowCashPath = ""
        End If

        ' 取得簽呈基本設定檔       
        objCashKindDT = CashKind.GetCashKindDT(strCsmKind, , strDefUserName, , , , strModFlag)
        ' 取得登入者的簽呈設定檔 
        objDT_CashKindUser = CtrlSet.GetCashKindUserDT(strCsmKind, strDefUserName)
        ' 取得登入者的簽呈設定檔 
        objDT_CashKindPassUser = CtrlSet.GetCashSortUserDT(CsKind:=strCsmKind, UsrNo:=strDefUserName)

        Dim dt1 As DataTable
        dt1 = CtrlSet.GetCashCsDT(csmKind:=strCsmKind)

        ' Mode 2 uses no user list, and mode 5 builds it from the pass-user table. Any other mode
        ' builds it from the login user's own kind settings, but only when the kind has cs codes
        ' in dt1; SortFlag records which case applied.
        If strModFlag = "2" Then
            tmpUserList = ""
        ElseIf strModFlag = "5" Then
            tmpUserList = GetCsCodeListData(objDT_CashKindPassUser)
        Else
            If dt1.Rows.Count > 0 Then
                SortFlag = True : tmpUserList = GetCsCodeListData(objDT_CashKindUser)
            Else
                SortFlag = False : tmpUserList = ""
            End If
        End If


        ' On the first request, the month list item at the index equal to the default month is
        ' selected.
        If Not IsPostBack Then
            DDLSortMonth.SelectedIndex = intDefMonth
            ' Both confirm dialogs must be accepted for the click to go through; cancelling either
            ' returns false.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")

            ' The sort list is bound before the roster because, in modes 4 and 2, the roster query
            ' filters by ddl_SortList.SelectedValue.
            Call BindDDLSortData() : Call BindDDLSortListData() : Call BindDDLRosterData()
            Call BindGrid1Data(0, , , , , , , , , tmpUserList)

            cbCskUser.Checked = IIf(strMyself = "1", True, False)
        End If

        ' This check runs on every request, including postbacks, because strCskStatus is parsed
        ' from the menu on each load.
        If strCskStatus = "1" Then ' 單位主管審核
            CBAccUnitPassFlag.Visible = True
        Else
            CBAccUnitPassFlag.Visible = False
        End If
    End Sub

    '明細類別資料-主管可能轉出去,需重新審核
    Sub BindDDLSortData()
        ' In mode 4, the query filters by the user name only when tmpUserList is non-empty. For
        ' any mode other than 2, 4 or 5, DataSource is left unchanged before DataBind.
        Select Case strModFlag
            Case "4"
                ddl_Sort.DataSource = CtrlSet.GetCashCsDT(strCsmKind, IIf(tmpUserList = "", "", strDefUserName))
            Case "5"
                ddl_Sort.DataSource = objDT_CashKindPassUser
            Case "2"
                ddl_Sort.DataSource = CtrlSet.GetCashCsDT(strCsmKind)
        End Select

        ddl_Sort.DataTextField = "csName" : ddl_Sort.DataValueField = "csCode" : ddl_Sort.DataBind()
        ' The "..." item with an empty value is inserted at index 0 only when there is more than
        ' one choice, so a single choice stays selected by default.
        If ddl_Sort.Items.Count > 1 Then
            WebDDListFun.AddItem(ddl_Sort.Items, "", "...", 0)
        End If

    End Sub

    ''' <summary>
    ''' Uses the same sources as BindDDLSortData for each mode, but never adds the empty "..." item,
    ''' so its SelectedValue is always a real code whenever there are rows.
    ''' </summary>
    Sub BindDDLSortListData()
        Select Case strModFlag
            Case "4"
                ddl_SortList.DataSource = CtrlSet.GetCashCsDT(strCsmKind, IIf(tmpUserList = "", "", strDefUserName))
            Case "5"
                ddl_SortList.DataSource = objDT_CashKindPassUser
            Case "2"
                ddl_SortList.DataSource = CtrlSet.GetCashCsDT(strCsmKind)
        End Select

        ddl_SortList.DataTextField = "csName" : ddl_SortList.DataValueField = "csCode" : ddl_SortList.DataBind()
    End Sub

    Sub BindDDLRosterData()
        Dim objCashRoster As New DataTable
        ' Mode 5 takes the whole roster without a kind or sort-list filter, while modes 4 and 2
        ' narrow it by kind and the selected sort list.
        Select Case strModFlag
            Case "4" '查詢
                objCashRoster = CtrlSet.GetCashCrDT(strCsmKind, IIf(tmpUserList = "", "", strDefUserName), , , , , , , ddl_SortList.SelectedValue)
            Case "5" ' 結帳
                objCashRoster = CtrlSet.GetCashRosterDT
            Case "2" '修改
                objCashRoster = CtrlSet.GetCashCrDT(strCsmKind, , , , , , , , ddl_SortList.SelectedValue)
        End Select

        ddl_cashRoster.DataSource = objCashRoster
        ddl_cashRoster.DataTextField = "crName" : ddl_cashRoster.DataValueField = "crCode"

        ' DataBind runs only when rows exist; for modes other than 2, 4 and 5, the new empty table
        ' leaves the drop-down unbound.
        If objCashRoster.Rows.Count > 0 Then
            ddl_cashRoster.DataBind()
        End If
    End Sub
End Class
