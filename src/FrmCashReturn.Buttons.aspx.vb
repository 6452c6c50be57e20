Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports DB.Cash.DAT
Imports DB.Base.BIZ
Imports ToolsFun

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page

#Region "Form ComboBox Data Bind"

    ''' <summary>
    ''' Fills the roster and sort dropdowns according to the mode in strModFlag ("4", "5" or "2").
    ''' Any other value leaves the DataSource already on each list. Both lists then bind by fixed
    ''' column names, so every source table must carry crName/crCode and csName/csCode respectively.
    ''' </summary>
    Public Sub BindDDLControlData()
        Select Case strModFlag
            Case "4"
                ' In mode "4" the user name is passed only when strCsCodeList is non-empty,
                ' otherwise an empty string. IIf evaluates both branches before choosing.
                ddl_cashRoster.DataSource = DB.Cash.DAT.CtrlSet.GetCashCrDT(strCsmKind, IIf(strCsCodeList = "", "", strDefUserName))
                ddl_Sort.DataSource = objDT_CashKindUser
            Case "5"
                ddl_cashRoster.DataSource = DB.Cash.DAT.CtrlSet.GetCashRosterDT
                ddl_Sort.DataSource = objDT_CashKindPassUser
            Case "2" '----繳回零用金
                ' Mode "2" takes its sort list from GetCashSortDT rather than from one of the
                ' per-user sort tables used by modes "4" and "5".
                Dim objDT As DataTable = DB.Cash.DAT.CtrlSet.GetCashSortDT
                ddl_cashRoster.DataSource = DB.Cash.DAT.CtrlSet.GetCashRosterDT
                ddl_Sort.DataSource = objDT
        End Select
        ddl_cashRoster.DataTextField = "crName"
        ddl_cashRoster.DataValueField = "crCode"
        ddl_cashRoster.DataBind()

        ddl_Sort.DataTextField = "csName"
        ddl_Sort.DataValueField = "csCode"
        ddl_Sort.DataBind()
        ' The entry with empty value and text "..." is added only when there is more than one
        ' sort. BindGrid1Data treats an empty ddl_Sort value as no sort filter and falls back to
        ' its parCsCode argument instead.
        If ddl_Sort.Items.Count > 1 Then
            Call WebDDListFun.AddItem(ddl_Sort.Items, "", "...")
        End If

    End Sub

    ''' <summary>
    ''' Joins the csCode of every row into single-quoted, comma-separated items, in the shape of an
    ''' SQL IN list. For example, rows A01 and B02 give 'A01','B02'.
    ''' </summary>
    Public Function GetCsCodeListData(ByVal objDT As System.Data.DataTable) As String
        Dim TmpStr As String = ""

        If objDT.Rows.Count > 0 Then
            '利用迴圈把所有的記錄展開
            For i As Integer = 0 To objDT.Rows.Count - 1 Step 1
                TmpStr &= "'" & objDT.Rows(i)("csCode") & "" & "',"
            Next
        End If

        If TmpStr <> "" Then
            ' Each item was appended with a trailing comma, so the last one is cut off here. Mid$
            ' is 1-based, so it keeps characters 1 through Length-1.
            If Right(TmpStr, 1) = "," Then
                TmpStr = Mid$(TmpStr, 1, TmpStr.Length - 1)
            End If
        Else
            ' With no rows the result is a single empty quoted item (two quote characters), so
            ' callers still receive one list element.
            TmpStr = "''"
        End If
        Return TmpStr
    End Function

    ''' <summary>
    ''' Same list-building pattern as GetCsCodeListData, but it reads the crCode column of
    ''' objDT_CashKindUser instead of a table passed in.
    ''' </summary>
    Public Function GetCrCodeListData() As String
        Dim TmpStr As String = ""
        Dim objDT As System.Data.DataTable = objDT_CashKindUser

        If objDT.Rows.Count > 0 Then
            '利用迴圈把所有的記錄展開
            For i As Integer = 0 To objDT.Rows.Count - 1 Step 1
                TmpStr &= "'" & objDT.Rows(i)("crCode") & "" & "',"
            Next
        End If

        If TmpStr <> "" Then
            If Right(TmpStr, 1) = "," Then
                TmpStr = Mid$(TmpStr, 1, TmpStr.Length - 1)
            End If
        Else
            TmpStr = "''"
        End If
        Return TmpStr
    End Function

    ''' <summary>
    ''' Same pattern over the cupCskUser column of objCashKindPassDT. An empty table gives the
    ''' two-quote item.
    ''' </summary>
    Public Function GetCreateUserData() As String
        Dim TmpStr As String = ""
        Dim objDT As System.Data.DataTable = objCashKindPassDT

        If objDT.Rows.Count > 0 Then
            '利用迴圈把所有的記錄展開
            For i As Integer = 0 To objDT.Rows.Count - 1 Step 1
                TmpStr &= "'" & objDT.Rows(i)("cupCskUser") & "" & "',"
            Next
        End If

        If TmpStr <> "" Then
            If Right(TmpStr, 1) = "," Then
                TmpStr = Mid$(TmpStr, 1, TmpStr.Length - 1)
            End If
        Else
            TmpStr = "''"
        End If
        Return TmpStr
    End Function

    ''' <summary>
    ''' Same pattern over the 可視單位 column of objCashKindDT.
    ''' </summary>
    Public Function GetSelDepData() As String
        Dim TmpStr As String = ""
        Dim objDT As System.Data.DataTable = objCashKindDT

        If objDT.Rows.Count > 0 Then
            '利用迴圈把所有的記錄展開
            For i As Integer = 0 To objDT.Rows.Count - 1 Step 1
                TmpStr &= "'" & objDT.Rows(i)("可視單位") & "" & "',"
            Next
        End If

        If TmpStr <> "" Then
            If Right(TmpStr, 1) = "," Then
                TmpStr = Mid$(TmpStr, 1, TmpStr.Length - 1)
            End If
        Else
            TmpStr = "''"
        End If
        Return TmpStr
    End Function

#End Region

    ''' <summary>
    ''' Runs after the click handlers in the page lifecycle, so handlers only set
    ''' ViewState("strWorkStatus"), DataSource and flags, and the binding happens here. There are
    ''' three branches: "search"; any status other than add/edit (including "", "cancel", "save",
    ''' "Delete", "Print"); and add/edit.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' 執行查詢後，把要顯示的 GRID DATA 再執行 DATABINDING 一次
        If BindFlag Then
            ' BindFlag is set by BindGrid1Data. Binding here, once, reflects whatever data source
            ' the handlers left, and the flag is cleared so it is not bound twice.
            DataGrid1.DataBind()
            BindFlag = False
        End If

        '---查詢按鈕執行後，將資料帶出後再指到第一筆
        If Me.ViewState("strWorkStatus") = "search" Then
            '---將左邊的LIST資料帶出來
            BindGrid1Data(parCsCode:=tmpUserList)
            Me.ViewState("strWorkStatus") = ""
            DataGrid1.DataBind() '---用了這行之後PAGE才可以顯示
            If DataGrid1.Items.Count > 0 Then
                ' Cell 2 of the selected row holds the record number, parsed with CInt. The LBSort
                ' label's ToolTip holds two comma-separated parts: the first is quoted and passed
                ' to GetCurrentData, the second goes to LoadGrid2Data. For example, a ToolTip of
                ' "A01,R05" gives 'A01' and R05.
                CheckGrid1IndexValide()
                ' The "V" in the first cell marks the selected row visually.
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                GetCurrentData(CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text), Nothing, Nothing, Nothing, _
                               "'" & CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(0) & "'")
                LoadGrid2Data(intDefYear, CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text), _
                              "1", strModFlag, CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(1), False)
            Else
                DataGrid2.DataSource = Nothing
                DataGrid2.DataBind()
            End If
            Call BtnSaveStatus()

        ElseIf Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                ' strAddNo is set by BtnSave_Click after a successful add. Here the page moves to
                ' that new record once and resets strAddNo to 0, so later postbacks follow the
                ' grid's own selection.
                If strAddNo <> 0 Then
                    MoveToCurrentData(strAddNo, Nothing, Nothing, Nothing, Nothing, tmpUserList)
                    strAddNo = 0
                Else
                    GetCurrentData(CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text), Nothing, Nothing, Nothing, _
                                   "'" & CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(0) & "'")
                End If
                LoadGrid2Data(intDefYear, CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text), _
                              "1", strModFlag, CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(1), False)
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else '當沒有資料時,清除所有資料
                ' With no rows, the form is blanked and both pass checkboxes are disabled so
                ' nothing can be ticked on an empty page.
                Call TxtClear()
                DataGrid2.DataSource = Nothing
                DataGrid2.DataBind()

                CBAccPassFlag.Enabled = False
                CBAccUnitPassFlag.Enabled = False
            End If
            ' Resetting the status makes the next postback take this browse branch again unless a
            ' handler sets a new status.
            Me.ViewState("strWorkStatus") = ""
            Call BtnSaveStatus()
        Else

            ' Add/edit branch: the status is left as it is, so the page stays in entry mode across
            ' postbacks until Save or Cancel changes it. The detail grid is skipped when
            ' FromScanFlag is set.
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                If Me.ViewState("strWorkStatus") = "edit" Then
                    If FromScanFlag = False Then
                        ' In edit mode the detail mode is 1 when ViewState("DetailPass") is True,
                        ' otherwise 3. DetailPass is then cleared, so mode 1 applies to a single
                        ' postback only.
                        LoadGrid2Data(intDefYear, CInt(DataGrid1.Items(DataGrid1.SelectedIndex).Cells(2).Text), _
                                  IIf(Me.ViewState("DetailPass") = True, 1, 3), strModFlag, CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBSort"), Label).ToolTip.Split(",")(1), Me.ViewState("DetailPass"))
                    End If
                    Me.ViewState("DetailPass") = False

                Else '新增時 明細只帶未來源單號資料
                    If FromScanFlag = False Then
                        ' In add mode there is no record yet, so record number 0 and mode 2 are
                        ' used, filtered by the roster value chosen in ddl_cashRoster.
                        LoadGrid2Data(intDefYear, 0, 2, strModFlag, ddl_cashRoster.SelectedValue, False)
                    End If
                End If

            Else
                If Me.ViewState("strWorkStatus") = "edit" Then
                    If FromScanFlag = False Then
                        ' Binding an empty string as the source empties the detail grid when
                        ' editing with no list rows.
                        DataGrid2.DataSource = ""
                        DataGrid2.DataBind()
                    End If
                Else '新增時 明細只帶未來源單號資料
                    If FromScanFlag = False Then
                        LoadGrid2Data(intDefYear, 0, 2, strModFlag, ddl_cashRoster.SelectedValue, False)
                    End If
                End If
            End If
        End If
        ' Browse-only adjustment; during add/edit the button states set by BtnAddStatus are kept.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            CheckBtnFun()
        End If
    End Sub
    ''' <summary>
    ''' Turns off Edit and Delete when the list has no rows; with rows it changes nothing.
    ''' </summary>
    Private Sub CheckBtnFun()
        If DataGrid1.Items.Count > 0 Then
        Else

            BtnEdit.Enabled = False
            BtnDelete.Enabled = False


        End If
    End Sub

    ''' <summary>
    ''' Puts the form into entry mode. Both shown callers set ViewState("strWorkStatus") to "add" or
    ''' "edit" before calling, and the branches below depend on that value, so the order must be
    ''' kept.
    ''' </summary>
    Private Sub BtnAddStatus()
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Enabled = False
        btnDetailPass.Enabled = False
        TBCsmSDate.Enabled = True
        TBCsmEDate.Enabled = True
        TBMemo.Enabled = True
        ' A new record starts with both pass flags unchecked and the import button enabled.
        If Me.ViewState("strWorkStatus") = "add" Then
            CBAccUnitPassFlag.Checked = False
            CBAccPassFlag.Checked = False
            ibtn_FromScan.Disabled = False
        End If

        ' The roster and sort list can be chosen only when adding. In edit they are locked, and
        ' the import button is enabled only in mode "4".
        If Me.ViewState("strWorkStatus") <> "edit" Then
            ddl_cashRoster.Enabled = True
            ddl_SortList.Enabled = True

        Else
            ddl_cashRoster.Enabled = False
            ddl_SortList.Enabled = False
            If strModFlag = "4" Then
                ibtn_FromScan.Disabled = False  '有匯入的按鈕
            Else
                ibtn_FromScan.Disabled = True  '有匯出卡關資料的按鈕
            End If
        End If

        ddl_Sort.Enabled = False
        DDLSortMonth.Enabled = False
        btn_Reload.Enabled = True
        ' With both shown callers setting the status to add or edit first, CBAccPassFlag ends up
        ' disabled on either path here.
        If Me.ViewState("DetailPass") = True Then '明細帳不開放過帳
            CBAccPassFlag.Enabled = False
        Else
            If Me.ViewState("strWorkStatus") = "add" OrElse Me.ViewState("strWorkStatus") = "edit" Then '明細帳不開放明細帳審核
                CBAccPassFlag.Enabled = False
            Else
                CBAccPassFlag.Enabled = True
            End If

        End If

        '---依類別決定明細帳審核及過帳日期是否開放
        If strModFlag <> "2" Then
            TXTpassDate.Enabled = False
        Else
            TXTpassDate.Enabled = True
        End If

        If Me.ViewState("strWorkStatus") = "add" Then
            ddlcsmPayNameKind.Enabled = True
        End If
        Call GetCurrentIndex()
    End Sub

    ''' <summary>
    ''' Restores browse-mode controls. Edit and Delete are off when either pass flag is checked. In
    ''' modes "2" and "5", Add and Edit are then forced off regardless, while Delete keeps the state
    ''' set above.
    ''' </summary>
    Private Sub BtnSaveStatus()
        If CBAccPassFlag.Checked = True Or CBAccUnitPassFlag.Checked Then
            BtnEdit.Enabled = False
            BtnDelete.Enabled = False
        Else
            BtnEdit.Enabled = True
            BtnDelete.Enabled = True
        End If

        BtnAdd.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Enabled = True
        TBCsmSDate.Enabled = False
        TBCsmEDate.Enabled = False
        TBMemo.Enabled = False

        If strModFlag <> "2" Then
            btnDetailPass.Enabled = False
        Else
            btnDetailPass.Enabled = True
        End If

        If strModFlag = "2" Or strModFlag = "5" Then
            BtnAdd.Enabled = False
            BtnEdit.Enabled = False
        End If

        ddl_cashRoster.Enabled = False
        ddl_Sort.Enabled = True
        DDLSortMonth.Enabled = True
        ddl_SortList.Enabled = False
        ' Clears the word-number text and disables the import button, so neither carries over from
        ' an add or edit.
        txt_acmWordNum.Text = ""
        ibtn_FromScan.Disabled = True
        ' Reload is available in browse mode only for mode "2"; BtnAddStatus enables it for entry.
        If strModFlag = "2" Then
            btn_Reload.Enabled = True
        Else
            btn_Reload.Enabled = False
        End If
        '---依類別決定明細帳審核及過帳日期是否開放

        If strModFlag <> "2" Then
            TXTpassDate.Enabled = False
        Else
            TXTpassDate.Enabled = True
        End If
        ddlcsmPayNameKind.Enabled = False

    End Sub

    ''' <summary>
    ''' With parReSetFlag True (used by BtnAdd_Click), both dates get today's date passed through
    ''' BaseBiz.WDateToCDate in yyyy/MM/dd form. The pass flag is checked only when strAutoPass is
    ''' "1". With False, the dates are blanked and both flags unchecked. The unit pass flag is not
    ''' touched on the True path.
    ''' </summary>
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        If parReSetFlag Then
            TBCsmSDate.Text = BaseBiz.WDateToCDate(Format(System.DateTime.Today.Date, "yyyy/MM/dd"))
            TBCsmEDate.Text = BaseBiz.WDateToCDate(Format(System.DateTime.Today.Date, "yyyy/MM/dd"))
            If strAutoPass = "1" Then
                CBAccPassFlag.Checked = True
            Else
                CBAccPassFlag.Checked = False
            End If
        Else
            TBCsmSDate.Text = ""
            TBCsmEDate.Text = ""
            CBAccPassFlag.Checked = False
            CBAccUnitPassFlag.Checked = False
        End If
        CBAccPassFlag.ToolTip = ""
        CBAccUnitPassFlag.ToolTip = ""
        TBCsmYear.Text = CStr(intDefYear)
        TBCsmBatchNo.Text = ""
        TBCsmBatchNo.ToolTip = ""
        TBBatchNo.Text = ""
        TBBatchNo.ToolTip = ""
        ' Count and money are reset to "0". BtnSave_Click rejects a zero count outside mode "2".
        TBCsmCnt.Text = CStr(0)
        TBCsmMoney.Text = CStr(0)
        TBMemo.Text = ""

        LBFK_VisaNo.Text = ""
        ddl_SortList.SelectedIndex = -1
        ' The roster list is rebound before its selection is cleared, so SelectedIndex -1 applies
        ' to the fresh items.
        Call BindDDLRosterData()
        ddl_cashRoster.SelectedIndex = -1
        txt_acmWordNum.Text = ""

    End Sub

    ''' <summary>
    ''' During add/edit, detail columns 1 and 2 are hidden except in mode "2". In every other status
    ''' they are shown. Callers must set the status before calling this.
    ''' </summary>
    Sub SetGrid2ColoumnsDisable()
        If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Then
            If strModFlag <> "2" Then
                DataGrid2.Columns(1).Visible = False
                DataGrid2.Columns(2).Visible = False
            Else
                DataGrid2.Columns(1).Visible = True
                DataGrid2.Columns(2).Visible = True
            End If

        Else

            DataGrid2.Columns(1).Visible = True
            DataGrid2.Columns(2).Visible = True
        End If
    End Sub


    ''' <summary>
    ''' The order matters: the status is set to "add" before SetGrid2ColoumnsDisable and
    ''' BtnAddStatus read it.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        txtStatus.Text = "add"
        objDT_KeyAndGroupNo.Rows.Clear()
        Me.ViewState("strWorkStatus") = "add"
        Call SetGrid2ColoumnsDisable()
        Call TxtClear(True)
        ' The next batch number comes from MsDbFun.GetDbTableYearInc on CashMain1 (csmYear/csmNo
        ' for intDefYear). It is kept in the ToolTip as a hidden key, which BtnSave_Click later
        ' reads into strAddNo.
        TBCsmBatchNo.ToolTip = MsDbFun.GetDbTableYearInc("CashMain1", "csmYear", intDefYear, "csmNo", 1, False)
        TBBatchNo.ToolTip = TBCsmBatchNo.ToolTip
        Call GetCurrentIndex()
        Call DisableGrid1LinkBtn()
        Call BtnAddStatus()

    End Sub

    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        txtStatus.Text = "edit"
        ' CheckBillFlag returns a non-empty message when the record cannot be changed, and that
        ' message blocks the edit.
        Dim strCheckMsg As String = DB.Cash.DAT.cashPayName1.CheckBillFlag(CInt(TBCsmYear.Text), CInt(TBCsmBatchNo.ToolTip))
        If strCheckMsg <> "" Then
            WebMsgFun.Show(strCheckMsg)
            Exit Sub
        End If

        Call DisableGrid1LinkBtn()
        If DataGrid1.Items.Count > 0 Then
            ' Rejects a SelectedIndex outside 0 to Items.Count-1 as well as an empty list.
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                WebMsgFun.Show("請點選一筆資料。")
                Exit Sub
            End If
        Else
            WebMsgFun.Show("請點選一筆資料。")
            Exit Sub
        End If

        objDT_KeyAndGroupNo.Rows.Clear()
        ' Detail rows are captured with SaveGrid2Data only for kinds "0" and "1", before the
        ' status switches to "edit".
        If strCsmKind = "0" OrElse strCsmKind = "1" Then
            SaveGrid2Data()
        End If
        Me.ViewState("strWorkStatus") = "edit"
        Call BtnAddStatus()
        Call SetGrid2ColoumnsDisable()
    End Sub

    ''' <summary>
    ''' The "cancel" status sends PreRender through the browse branch, which reloads the selected
    ''' record from the rebound list.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        txtStatus.Text = ""
        Me.ViewState("strWorkStatus") = "cancel"
        Call SetGrid2ColoumnsDisable()
        Call DisableGrid1LinkBtn()
        BindGrid1Data(parCsCode:=tmpUserList)
        Call BtnSaveStatus()

    End Sub

    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        If strModFlag <> "2" Then
            ' Outside mode "2" a record must contain selected detail rows. Val returns 0 for
            ' non-numeric text, so blank text is rejected too.
            If Val(TBCsmCnt.Text) = 0 Then
                WebMsgFun.Show("您尚未選取任何欲撥還的資料!")
                Exit Sub
            End If
        End If


        ' Detail rows are captured before validation so that CheckAllInputData sees them. It
        ' returns "OK" or a message to show.
        SaveGrid2Data()
        Call DisableGrid1LinkBtn()
        Dim strCheckMsg As String = CheckAllInputData()
        If strCheckMsg = "OK" Then
            If Me.ViewState("strWorkStatus") = "edit" Then
                If strModFlag = "4" Then
                    ' An update returning "N" exits with the status unchanged, so the page stays
                    ' in entry mode for correction.
                    If UpdateEditData() = "N" Then Exit Sub
                Else
                    ' Outside mode "4", a second detail capture runs before the pass-user update.
                    SaveGrid2Data2() '明細檔分入DataAttr2
                    If UpdateEditData_ByPassUser() = "N" Then Exit Sub
                End If
            ElseIf Me.ViewState("strWorkStatus") = "add" Then
                If UpdateAddData() = "N" Then Exit Sub
                ' Storing the new number lets PreRender move to the added record once the list is
                ' rebound.
                strAddNo = CInt(TBCsmBatchNo.ToolTip)
                Call ClearGrid1Index()
            End If

            ' The "save" status makes PreRender take the browse branch after the rebind.
            Me.ViewState("strWorkStatus") = "save"
            TXTpassDate.Text = ""
            txtStatus.Text = ""
            Call SetGrid2ColoumnsDisable()
            Call BindGrid1Data(parCsCode:=tmpUserList)
            Call BtnSaveStatus()

        Else
            WebMsgFun.Show(strCheckMsg)
            Exit Sub
        End If
    End Sub

    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        Dim strCheckMsg As String = DB.Cash.DAT.cashPayName1.CheckBillFlag(CInt(TBCsmYear.Text), CInt(TBCsmBatchNo.ToolTip))
        If strCheckMsg <> "" Then
            WebMsgFun.Show(strCheckMsg)
            Exit Sub
        End If

        objDT_KeyAndGroupNo.Rows.Clear()
        If strCsmKind = "0" OrElse strCsmKind = "1" Then
            SaveGrid2Data()
        End If
        If DataGrid1.Items.Count > 0 Then
            Me.ViewState("strWorkStatus") = "Delete"
            UpdateDeleteData()
            ' When the only row on a non-first page is deleted, the page index steps back. For
            ' example, page 2 holding one item becomes page 1, so the rebound grid does not land
            ' on an empty page.
            If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                DataGrid1.CurrentPageIndex -= 1
            End If
            Call BindGrid1Data(parCsCode:=tmpUserList)
            Me.ViewState("strWorkStatus") = ""
        Else
            WebMsgFun.Show("無資料可刪除")
        End If
    End Sub

    ''' <summary>
    ''' Only sets the status and clears the selection; the query itself runs in PreRender's "search"
    ''' branch.
    ''' </summary>
    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        Me.ViewState("strWorkStatus") = "search"
        ClearGrid1Index()
    End Sub

    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        ' Only records the status; PreRender handles "Print" like any browse status.
        Me.ViewState("strWorkStatus") = "Print"

    End Sub

    ''' <summary>
    ''' The memo argument is overwritten by the TBFindSql hidden field whatever the caller passes.
    ''' The pass filter treats a null csmPassFlag as '0', with quotes doubled. A non-empty ddl_Sort
    ''' value replaces parCsCode as one quoted item; for example, A01 becomes 'A01'.
    ''' </summary>
    Private Sub BindGrid1Data(Optional ByVal parCsmNo As Integer = 0, _
                              Optional ByVal parCsmSDate As String = Nothing, _
                              Optional ByVal parCsmEDate As String = Nothing, _
                              Optional ByVal parCsmCnt As Integer = 0, _
                              Optional ByVal parCsmMemo As String = Nothing, _
                              Optional ByVal parSelectTxt As String = Nothing, _
                              Optional ByVal parWhereTxt As String = Nothing, _
                              Optional ByVal parOrderTxt As String = Nothing, _
                              Optional ByVal parCreateUser As String = Nothing, _
                              Optional ByVal parCsCode As String = Nothing)
        '---將左邊的LIST資料帶出來
        parCsmMemo = TBFindSql.Value
        If ddl_PassFlag.SelectedValue <> Nothing Then
            parWhereTxt &= " AND ISNULL(csmPassFlag,'0') ='" & Replace(ddl_PassFlag.SelectedValue, "'", "''") & "' "
        End If
        Dim objDT As DataTable = LoadGrid1Data(parCsmNo:=parCsmNo, _
                                               parCsmSDate:=parCsmSDate, _
                                               parCsmEDate:=parCsmEDate, _
                                               parCsmCnt:=parCsmCnt, _
                                               parCsmMemo:=parCsmMemo, _
                                               parSelectTxt:=parSelectTxt, _
                                               parWhereTxt:=parWhereTxt, _
                                               parOrderTxt:=parOrderTxt, _
                                               parCsmMonth:=DDLSortMonth.SelectedValue, _
                                               parCreateUser:=parCreateUser, _
                                               parCsCode:=IIf(ddl_Sort.SelectedValue <> "", "'" & Replace(ddl_Sort.SelectedValue, "'", "''") & "'", parCsCode))

        DataGrid1.DataSource = objDT
        ' Binding is deferred to PreRender, which checks this flag.
        BindFlag = True
    End Sub
    ''' <summary>
    ''' Adds the page's intDefYear and strCsmKind to the filters and forwards them to
    ''' ActCashDT.GetCashMain1DT, which supplies the list table.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parCsmNo As Integer = 0, _
                                   Optional ByVal parCsmSDate As String = Nothing, _
                                   Optional ByVal parCsmEDate As String = Nothing, _
                                   Optional ByVal parCsmCnt As Integer = 0, _
                                   Optional ByVal parCsmMemo As String = Nothing, _
                                   Optional ByVal parSelectTxt As String = Nothing, _
                                   Optional ByVal parWhereTxt As String = Nothing, _
                                   Optional ByVal parOrderTxt As String = Nothing, _
                                   Optional ByVal parCsmUnitNo As String = Nothing, _
                                   Optional ByVal parCsmMonth As String = Nothing, _
                                   Optional ByVal parCreateUser As String = Nothing, _
                                   Optional ByVal parCsCode As String = Nothing) As DataTable
        '---將左邊的LIST資料帶出來
        Return ActCashDT.GetCashMain1DT(intDefYear, strCsmKind, parCsmNo, parCsmSDate, parCsmEDate, parCsmMemo, parSelectTxt, parWhereTxt, parOrderTxt, parCsmUnitNo, parCsmMonth, parCreateUser, parCsCode)
    End Function

    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            ' Makes the pager cell span 11 columns so it stretches across the grid.
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 11)
        End If
    End Sub
    Protected Sub DataGrid1_ItemDataBound(ByVal sender As Object, _
       ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        ' Only data rows are converted; header, footer and pager rows keep their text.
        If e.Item.ItemType = ListItemType.AlternatingItem _
            Or e.Item.ItemType = ListItemType.Item _
            Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' Cell 3 holds a date that is shown after conversion by BaseBiz.WDateToCDate, the same
            ' conversion TxtClear uses for new dates.
            e.Item.Cells(3).Text = BaseBiz.WDateToCDate(e.Item.Cells(3).Text)
        End If
    End Sub

End Class
