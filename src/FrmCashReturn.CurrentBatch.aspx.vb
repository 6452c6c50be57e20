' Drives the cash-return batch page: it moves between grid rows and pages, copies the chosen batch
' row into the form, and validates input before saving. It also deletes a batch with its linked
' records inside one SQL transaction. The ViewState keys strWorkStatus, intPageNo and intRecNo
' carry the grid position across postbacks. GetCurrentIndex saves that position, and
' DataGrid1_SelectedIndexChanged restores it while the status is add, edit or search.
' ShowGridSelectData keeps csmNo in the batch text box ToolTip, and UpdateDeleteData later reads
' that ToolTip as the key for every delete step.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebConvertFun

Imports DB.Base.BIZ.BaseBiz
Imports DB.Cash.DAT
Imports DB.BaseSql.DAT

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' While a record is open, any new selection is overridden by the row index saved in
    ''' ViewState("intRecNo"), so the grid stays on the record being worked on.
    ''' </summary>
    Protected Sub DataGrid1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DataGrid1.SelectedIndexChanged
        '更改ViewState的狀態，否則第二次過去畫面會自動帶入第一次的DataGrid1.SelectedIndex
        '沒這一行，會變成查詢時，要按兩下 查詢資料才會顯示
        If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Or Me.ViewState("strWorkStatus") = "search" Then
            DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
        End If
    End Sub

    ''' <summary>
    ''' Paging is only honoured in browse mode. In add, edit or search mode the page does not
    ''' change, so the grid cannot leave the current record.
    ''' </summary>
    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
            DataGrid1.CurrentPageIndex = e.NewPageIndex
            Call BindGrid1Data(0, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, tmpUserList)
        End If
    End Sub

    ''' <summary>
    ''' Saves the page and row so DataGrid1_SelectedIndexChanged can put the selection back on later
    ''' postbacks.
    ''' </summary>
    Private Sub GetCurrentIndex()
        Me.ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        Me.ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    ''' <summary>
    ''' Returns the grid to its first page with no row selected (-1).
    ''' </summary>
    Private Sub ClearGrid1Index()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' The first control in each row's first cell is cast to LinkButton. The buttons are enabled
    ''' only outside add, edit and search, so no other row can be picked mid-edit.
    ''' </summary>
    Private Sub DisableGrid1LinkBtn()
        Dim i As Integer
        With DataGrid1
            For i = 0 To .Items.Count - 1
                If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
                    CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Clamps the selection into the item range. With 5 items, 7 becomes 4 and -1 becomes 0. With
    ''' an empty grid, -1 also becomes 0.
    ''' </summary>
    Private Sub CheckGrid1IndexValide()
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Loads with the given filters and shows only the first row returned. An empty result leaves
    ''' the form fields as they were.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parCsmNo As Integer = 0, _
                               Optional ByVal parCsmDate As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, _
                               Optional ByVal parOrderTxt As String = Nothing, _
                               Optional parCsCode As String = Nothing
    )
        Dim ObjDT As New Data.DataTable
        ObjDT = LoadGrid1Data(parCsmNo, parCsmDate, Nothing, 0, Nothing, Nothing, parWhereTxt, parOrderTxt, Nothing, Nothing, Nothing, parCsCode)

        With ObjDT
            If .Rows.Count > 0 Then
                ShowGridSelectData(.Rows(0))
            End If
            .Dispose()
        End With

    End Sub

    ''' <summary>
    ''' Works in two passes. The first query finds the target row's month, and the second reloads
    ''' that whole month so the grid shows it. The matching row is then located, its page and
    ''' in-page index are computed, and the row is shown.
    ''' </summary>
    Private Sub MoveToCurrentData(Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCsmBatchNo As String = Nothing, Optional ByVal parCsmDate As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional parCsCode As String = Nothing)
        Dim ObjDT As New Data.DataTable

        ' In VB, comparing a string with Nothing treats Nothing as "", so an empty batch number
        ' also skips this filter. Single quotes in the value are doubled before it goes into the
        ' SQL text.
        If parCsmBatchNo <> Nothing Then '用csmBatchNo定位資料
            parWhereTxt = " AND ISNULL(O.cnOrderBatchNo, C1.csmBatchNo)='" & Replace(parCsmBatchNo, "'", "''") & "' "
        End If
        ObjDT = LoadGrid1Data(parCsmNo, parCsmDate, Nothing, 0, Nothing, Nothing, parWhereTxt, parOrderTxt, Nothing, Nothing, Nothing, parCsCode)
        If ObjDT.Rows.Count > 0 Then '若找到該月份的資料，定位在該月份的資料
            parWhereTxt = ""
            ' Val of the MTH column plus "" gives 0 for a null or empty value, and then the month
            ' dropdown keeps its current choice.
            Dim tmpSortMonth As Integer = Val(ObjDT.Rows(0)("MTH") & "")
            If tmpSortMonth > 0 Then
                Me.DDLSortMonth.SelectedValue = tmpSortMonth
            End If
            ObjDT = LoadGrid1Data(parCsmNo, parCsmDate, Nothing, 0, Nothing, Nothing, parWhereTxt, parOrderTxt, Nothing, Me.DDLSortMonth.SelectedValue, Nothing, parCsCode)
        End If

        With ObjDT
            If .Rows.Count > 0 Then
                ' When both csmNo and a batch number are given, csmNo wins and the batch number is
                ' only used for the month lookup.
                If parCsmNo > 0 Then
                    For i As Integer = 0 To .Rows.Count - 1
                        If .Rows(i)("csmYear") = intDefYear And .Rows(i)("csmNo") = parCsmNo Then
                            DataGrid1.DataSource = ObjDT
                            ' Converts the table row index into page terms, e.g. PageSize 10 and i
                            ' = 23 give page 2 with row 3 selected.
                            DataGrid1.SelectedIndex = i Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = i \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            ShowGridSelectData(.Rows(i))
                            Exit For
                        ElseIf i = .Rows.Count - 1 Then
                            Call ToolsFun.WebMsgFun.Show("找不到該筆資料。")
                        End If
                    Next
                ElseIf parCsmBatchNo <> Nothing Then
                    For i As Integer = 0 To .Rows.Count - 1
                        If .Rows(i)("csmYear") = intDefYear And .Rows(i)("BatchNo") = parCsmBatchNo Then
                            DataGrid1.DataSource = ObjDT
                            DataGrid1.SelectedIndex = i Mod DataGrid1.PageSize
                            DataGrid1.CurrentPageIndex = i \ DataGrid1.PageSize
                            DataGrid1.DataBind()
                            ShowGridSelectData(.Rows(i))
                            Exit For
                        ElseIf i = .Rows.Count - 1 Then
                            Call ToolsFun.WebMsgFun.Show("找不到該筆資料。")
                        End If
                    Next
                End If
            End If
            .Dispose()
        End With
    End Sub

    Private Sub ShowGridSelectData(ByVal parRow As Data.DataRow)
        Me.TBCsmYear.Text = parRow("csmYear") & ""
        Me.TBCsmBatchNo.Text = parRow("csmBatchNo") & ""
        ' csmNo is kept in the ToolTip. UpdateDeleteData reads TBCsmBatchNo.ToolTip as the batch
        ' key for its deletes.
        Me.TBCsmBatchNo.ToolTip = parRow("csmNo") & ""

        Me.TBBatchNo.Text = parRow("BatchNo") & ""
        Me.TBBatchNo.ToolTip = parRow("csmNo") & "" '將序號存入ToolTip屬性
        ' Joins BatchNo and cskKind with an underscore, e.g. "A01" and "2" give "A01_2".
        ' UpdateDeleteData passes this value to UpdateAcpGroupNo.
        Me.hdfPayVisaBatchNo.Value = parRow("BatchNo") & "_" & parRow("cskKind") & ""
        Me.TBCsmCnt.Text = Val(parRow("csmCnt") & "")
        ' Rounds to a whole number with thousands separators, e.g. 1234567.4 shows as "1,234,567".
        Me.TBCsmMoney.Text = Format(Val(parRow("csmMoney") & ""), "#,0")
        Me.TBCsmSDate.Text = WDateToCDate(parRow("csmSDate") & "")
        Me.TBCsmEDate.Text = WDateToCDate(parRow("csmEDate") & "")

        Me.TBMemo.Text = parRow("csmMemo") & ""

        Try
            ' Setting SelectedValue to a code that is not in the list throws, and the catch then
            ' clears the selection instead.
            Me.ddl_SortList.SelectedValue = parRow("csCode") & ""
        Catch ex As Exception
            Me.ddl_SortList.SelectedIndex = -1
        End Try
        ' The roster list is rebound after the category is chosen and before crCode is looked up.
        ' If FindByValue returns Nothing, IndexOf gives -1, which clears the selection.
        Call Me.BindDDLRosterData()
        Try
            Me.ddl_cashRoster.SelectedIndex = Me.ddl_cashRoster.Items.IndexOf(Me.ddl_cashRoster.Items.FindByValue(parRow("crCode") & ""))
        Catch ex As Exception
            Me.ddl_cashRoster.SelectedIndex = -1
        End Try

        '22/4/9調整送會計系統後，得由會計業務關帳，總務處不能自行取消確認。
        If (parRow("csmPassFlag") & "") = "1" Then
            Me.CBAccPassFlag.Checked = True
            ' The ToolTip shows who passed the batch and when, separated by a full-width bar.
            Me.CBAccPassFlag.ToolTip = parRow("csmPassUser") & "｜" & parRow("csmPassDate") & ""
        Else
            Me.CBAccPassFlag.Checked = False
            Me.CBAccPassFlag.ToolTip = ""
        End If

        If (parRow("csmUnitPassFlag") & "") = "1" Then
            Me.CBAccUnitPassFlag.Checked = True
            Me.CBAccUnitPassFlag.ToolTip = parRow("csmUnitPassUser") & "｜" & parRow("csmUnitPassDate") & ""
        Else
            Me.CBAccUnitPassFlag.Checked = False
            Me.CBAccUnitPassFlag.ToolTip = ""
        End If

        '請款流程：申請人請款完成後，單位主管須確認請款正確才能送出由會計主管確認後，以線上撥款
        '若資料來至現金收入作帳，因不經單位主管，則不顯示 單位是否核可
        '撥款憑單作帳來源 UnitPassFlag:null/0(來自請款) 1(來自收入)
        Me.CBAccUnitPassFlag.Visible = IIf((parRow("UnitPassFlag") & "") = "0", False, True)

        Dim tmpDateSpl() As String
        ' Splits the pass date on "/" and shifts the year part down by 1911, e.g. "2023/05/01"
        ' becomes "112/05/01". If the date has fewer than three parts, e.g. an empty value, the
        ' index throws and the raw text is shown.
        tmpDateSpl = (parRow("csmPassDate") & "").Split("/")
        Try
            Me.TXTpassDate.Text = Val(tmpDateSpl(0)) - 1911 & "/" & tmpDateSpl(1) & "/" & tmpDateSpl(2)
        Catch ex As Exception
            Me.TXTpassDate.Text = parRow("csmPassDate") & ""
        End Try

        ' strModFlag chooses which of the two approval checkboxes the user may change, and whether
        ' changing it posts back.
        Select Case strModFlag
            Case "2" '登入模式是 總務處(批次批價) CashPass
                '22/4/9調整送會計系統後，得由會計業務關帳，總務處不能自行取消確認。
                '「單位確認許可」開啟時，先由請款單位確認再由總務人員再行作業；22/4/15起停用 直接關閉「單位確認許可」作帳
                If strAutoPass = "1" Then
                    '不經單位同意可作帳，只顯示若已建檔，為總務處確認作帳不可取消
                    Me.CBAccPassFlag.Enabled = True
                    ' Posting back lets the pass checkbox take effect as soon as it is ticked,
                    ' without waiting for unit approval.
                    Me.CBAccPassFlag.AutoPostBack = True
                    Me.CBAccUnitPassFlag.Enabled = False
                    Me.CBAccUnitPassFlag.AutoPostBack = False
                Else
                    '開啟 單位需先確認，只有單位未確認 總務處才可作帳
                    If (parRow("UnitPassFlag") & "" = "1") AndAlso Me.CBAccUnitPassFlag.Checked = False Then
                        '單位需作業而尚未作業時不得作業，使能態消失
                        Me.CBAccPassFlag.Enabled = False
                        ' The pass box is locked while unit approval is required (UnitPassFlag
                        ' "1") but not yet given.
                        Me.CBAccPassFlag.AutoPostBack = False
                        Me.CBAccUnitPassFlag.Enabled = False
                        Me.CBAccUnitPassFlag.Enabled = False
                    Else
                        '不需單位作業或已作業完，總務處可再作業
                        Me.CBAccPassFlag.Enabled = True
                        ' The pass box is open because unit approval is either not required or
                        ' already ticked.
                        Me.CBAccPassFlag.AutoPostBack = True
                        Me.CBAccUnitPassFlag.Enabled = False
                        Me.CBAccUnitPassFlag.Enabled = False
                    End If
                End If
            Case "5" '登入模式是 B類審核 CashUnitPass
                '登入模式是 單位經費審核->申請人送交->單位主管確認->會計核章[會計系統]
                '所以，總務人員不能確認，只能檢查單位主管已確認，才能會計確認->由系統直接「以線上撥款」
                If Me.CBAccPassFlag.Checked Then
                    ' Once the pass flag is set, both boxes are locked in this mode.
                    Me.CBAccUnitPassFlag.Enabled = False
                    Me.CBAccUnitPassFlag.AutoPostBack = False
                    Me.CBAccPassFlag.Enabled = False
                Else
                    ' Before the pass flag is set, only the unit box can be ticked in this mode,
                    ' and ticking it posts back.
                    Me.CBAccUnitPassFlag.Enabled = True
                    Me.CBAccUnitPassFlag.AutoPostBack = True
                    Me.CBAccPassFlag.Enabled = False
                End If
            Case Else 'ELSE 常用，總務單位作業模式，只看，通常不作其他操作
                '22/4/8起：總務單位 總務處不能自行取消確認
                '使用原因，避免總務單位亂按，有送會計系統，因會計關帳，無法批次，故總務單位不能確認作帳
                Me.CBAccPassFlag.Enabled = False
                ' In every other mode both boxes are read-only.
                Me.CBAccUnitPassFlag.Enabled = False
        End Select

        '0 'null 現金(一般)
        '1 '學資金
        '2 '現金(員工收據) 抬頭
        '3 '稿酬,講稿酬
        '4 '獎學金
        '5 '其他
        If parRow("csmPayNameKind") & "" = "2" Then
            ' Only kind "2" is copied into the dropdown. For any other kind the dropdown keeps
            ' whatever it showed before.
            Me.ddlcsmPayNameKind.SelectedValue = parRow("csmPayNameKind")
        End If

    End Sub

    ''' <summary>
    ''' Returns "OK" when nothing fails, otherwise the messages joined by line breaks. tmpErr starts
    ''' as Nothing, which VB compares equal to "", so no break goes before the first message.
    ''' </summary>
    Private Function CheckAllInputData()
        Dim tmpErr As String

        If Trim(TBCsmSDate.Text) <> "" Then
            ' An entry that StrToDate cannot parse comes back as Nothing and is reported as a
            ' format error.
            If StrToDate(TBCsmSDate.Text, 0) Is Nothing Then
                If tmpErr <> "" Then tmpErr = tmpErr & vbCrLf
                tmpErr = tmpErr & "撥還開始日期格式錯誤。"
            End If
        Else
            If tmpErr <> "" Then tmpErr = tmpErr & vbCrLf
            tmpErr = tmpErr & "撥還開始日期不得為空白。"
        End If
        If Trim(TBCsmEDate.Text) <> "" Then
            If StrToDate(TBCsmEDate.Text, 0) Is Nothing Then
                If tmpErr <> "" Then tmpErr = tmpErr & vbCrLf
                tmpErr = tmpErr & "撥還結束日期格式錯誤。"
            End If
        Else
            If tmpErr <> "" Then tmpErr = tmpErr & vbCrLf
            tmpErr = tmpErr & "撥還結束日期不得為空白。"
        End If

        '重新計算稿費金額
        Dim i As Integer
        Dim tmpCsmMoney As Double = 0
        ' Whether or not validation fails, the money and count boxes are overwritten from the
        ' detail table objGrid2DT. For example, rows of 100 and 250.5 give 350.5 and a count of 2.
        For i = 0 To objGrid2DT.Rows.Count - 1
            tmpCsmMoney = tmpCsmMoney + Val(objGrid2DT.Rows(i)("acvMoney") & "")
        Next
        TBCsmMoney.Text = tmpCsmMoney
        TBCsmCnt.Text = objGrid2DT.Rows.Count


        If tmpErr = "" Then
            tmpErr = "OK"
        End If

        CheckAllInputData = tmpErr
    End Function

    Private Function UpdateDeleteData() As String
        ' Every delete step below shares this one command, connection and transaction, so they
        ' only take effect together when Commit runs.
        Dim objConn As SqlConnection = ToolsFun.MsDbFun.NewConn
        objConn.Open()
        Dim objComm As SqlCommand = objConn.CreateCommand
        objComm.CommandType = CommandType.Text
        Dim objTrans As SqlTransaction = objConn.BeginTransaction
        objComm.Connection = objConn
        objComm.Transaction = objTrans

        Try
            '2023/1/7升版,configfile則增加 var.Add("SentVisaDataToAccSys", "1")
            Dim tSentVisaDataToAccSys As String = System.Configuration.ConfigurationManager.AppSettings("SentVisaDataToAccSys") & ""
            ' Val turns the setting into a number and back into a string, so a missing or
            ' non-numeric setting becomes "0" and skips the accounting-system delete.
            tSentVisaDataToAccSys = Val(tSentVisaDataToAccSys)
            '注意：尚未有寫到DB.PayVisaData2()<-PayVisaData的資料

            If tSentVisaDataToAccSys = "1" Then
                '判斷傳入之參數，則刪除該年度所有批號內之傳票資料
                DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData(intDefYear, 0, 0, 0, 0, 0, (TBCsmBatchNo.ToolTip), objComm, objConn, objTrans)
            End If
            ' Each step is keyed by intDefYear and the csmNo kept in TBCsmBatchNo.ToolTip by
            ' ShowGridSelectData.
            ClearDetailNoInPayVisa(intDefYear, TBCsmBatchNo.ToolTip, objComm, objTrans, objConn)

            DB.BaseSql.DAT.BaseCash.DeleteCashMain1Data(intDefYear, TBCsmBatchNo.ToolTip, Nothing, Nothing, Nothing, 0, 0, Nothing, Nothing, 0, False, Nothing, False, Nothing, Nothing, objComm, objTrans, Nothing)
            DB.BaseSql.DAT.BaseCash.DeleteCashDtl1Data(intDefYear, TBCsmBatchNo.ToolTip, 0, 0, 0, -1, -1, -1, -1, 0, 0, 0, objComm, objTrans, Nothing)
            ' Val turns a blank or non-numeric voucher label into 0.
            ClearVisaNoNotThisCsmNo(intDefYear, TBCsmBatchNo.ToolTip, Val(LBFK_VisaNo.Text), objComm, objConn, objTrans)
            Dim arrCashKindRows() As DataRow
            ' Finds the cash-kind row that matches the selected roster, kind, user and category.
            ' When none matches, tCsCode stays "".
            arrCashKindRows = objCashKindDT.Select("crCode='" & ddl_cashRoster.SelectedValue & "' AND cskKind='" & strCsmKind & "' AND cskUser='" & strDefUserName & "' AND csCode='" & ddl_SortList.SelectedValue & "'")
            Dim tCsCode As String = ""
            If arrCashKindRows.Length > 0 Then
                tCsCode = arrCashKindRows(0)("csCode") & ""
            End If
            '刪除作業，清除已核准作帳的序號
            Call CtrlSet.DeleteCashOrderNoData(tCsCode, "1", strCsmKind, intDefYear, TBCsmBatchNo.ToolTip, objComm, objConn, objTrans)
            '原Cash請款比對，改lsbType-Key才拆分
            '刪除作業ACP稿費資料更新
            Dim i As Integer
            With objDT_KeyAndGroupNo
                For i = 0 To .Rows.Count - 1
                    ' Called once for each row of objDT_KeyAndGroupNo, with the combined batch and
                    ' kind value built in ShowGridSelectData.
                    UpdateAcpGroupNo(objConn, objTrans, hdfPayVisaBatchNo.Value)
                Next
            End With

            '學資金2013/2/22檔在學生學資金明細檔，因此刪除同批次資料
            If strCsmKind = "3" Then
                ' Detail rows stored in the separate list are removed only for kind "3".
                Call cashPayNameList1.AutoDeleteCashPayNameList1DT(intDefYear, TBCsmBatchNo.ToolTip, objConn, objTrans)
            End If
            ' Commit is reached only when no earlier step throws. When a step throws, the message
            ' is shown, "N" is returned, and Finally closes the connection.
            objTrans.Commit()
            UpdateDeleteData = "Y"

        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            UpdateDeleteData = "N"

        Finally
            objComm.Dispose()
            objConn.Close()
            objConn.Dispose()

        End Try

    End Function
End Class
