' Loads candidate detail rows into DataGrid2, adds the rows the user ticks to the working table
' objGrid2DT, and saves a new batch built from that table in one SQL Server transaction.
' LoadGrid2Data chooses a query from strCsmKind and ViewState("strWorkStatus"), binds DataGrid2
' with every returned row, and copies only rows whose OrderFlag is '1' into objGrid2DT.
' SaveGrid2Data appends the ticked DataGrid2 rows to objGrid2DT and numbers the new ones.
' UpdateAddData then writes an order-number row, one detail row for each row of objGrid2DT, and
' the main row, followed by follow-up updates, and commits only after that whole path runs. For
' kinds "0" and "1", both save methods call CollectKeyAndGroupNo for each row.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ToolsFun.WebMsgFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.ExcelDateFun
Imports DB.Cash.DAT
Imports ToolsFun.MsDbFun
Imports Microsoft.Office.Interop
Imports System.Data
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports UI.BaseWeb
Imports System.Math
Imports ComponentArt.Web.UI


Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page

#Region "控制項宣告"
    '出支票控制項

    '退款合計沖銷檔
    '第一個GRID
#End Region
    ''' <summary>
    ''' 新增主檔
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UpdateAddData()
        Dim conn As SqlClient.SqlConnection = NewConn() '連結資料庫
        conn.Open() '開啟連結
        Dim cmd As SqlClient.SqlCommand = conn.CreateCommand() '建立指令
        cmd.CommandType = CommandType.Text '設定為 SQL 敘述
        ' Every write below that is handed conn and myTrans shares this transaction;
        ' GetMaxCnOrderNoData and GetDbTableYearInc are not handed either one.
        Dim myTrans As SqlClient.SqlTransaction = conn.BeginTransaction
        cmd.Connection = conn
        cmd.Transaction = myTrans
        Dim chk As Boolean = True
        Try
            '=======================================
            '自動帶出批號
            TBCsmBatchNo.Text = BaseFun.GetNewCsmBatchNo(intDefYear, chk, conn, myTrans, "cashMain1")
            Dim tmpCsCode As String = "" '類別
            Dim tmpNo As Integer = 0 '最大號
            Dim tmpBatchNo As String = "" '新批號
            tmpCsCode = ddl_SortList.SelectedValue
            tmpNo = CtrlSet.GetMaxCnOrderNoData("1", strCsmKind, strDefUserName, intDefYear, tmpCsCode, ddl_cashRoster.SelectedValue)
            ' The three-digit year and the three-digit sequence are joined, e.g. intDefYear 112
            ' and tmpNo 7 give "112" & "007" = "112007", and year 99 gives "099"; a sequence above
            ' 999 keeps only its last three digits.
            tmpBatchNo = Right("0" & intDefYear, 3) & Right("000" & tmpNo, 3)
            ' The batch text and the kind are joined with an underscore, e.g. "112007_1", and this
            ' value is passed to CollectKeyAndGroupNo in the loop below.
            hdfPayVisaBatchNo.Value = tmpBatchNo & "_" & strCsmKind
            TBBatchNo.Text = tmpBatchNo
            ' Any result other than "Y" here, from InsertCashMain1Data or from UpdateAcpGroupNo
            ' leaves by Exit Try. That skips Commit, so closing the connection in Finally discards
            ' the transaction and the function returns Nothing, not "N".
            If CtrlSet.InsertCashOrderNoData(tmpCsCode, "1", strCsmKind, TBCsmBatchNo.ToolTip, intDefYear, tmpNo, tmpBatchNo, Nothing, conn, myTrans) = "Y" Then
                '建立成功做Grid2的群組編號

                objDT_KeyAndGroupNo.Rows.Clear()

                ' Each key column is read as Val(x & ""), so a DBNull or blank cell becomes 0
                ' rather than throwing; CInt on the ToolTip does throw on non-numeric text, which
                ' lands in Catch and rolls everything back.
                With objGrid2DT
                    Dim j As Integer
                    For j = 0 To .Rows.Count - 1

                        BaseCash.InsertCashDtl1Data(intDefYear, CInt(TBCsmBatchNo.ToolTip),
                            Val(.Rows(j)("acmYear") & ""),
                            Val(.Rows(j)("acmNo") & ""),
                            Val(.Rows(j)("acvNo") & ""),
                            Val(.Rows(j)("acmNo1") & ""),
                            Val(.Rows(j)("acvNo1") & ""),
                            Val(.Rows(j)("acmNo2") & ""),
                            Val(.Rows(j)("acvNo2") & ""),
                            Val(.Rows(j)("acpPayYear") & ""),
                            Val(.Rows(j)("acpPayNo") & ""),
                            Val(.Rows(j)("acvSubNo") & ""),
                            Val(.Rows(j)("acmNoPrv") & ""),
                            Val(.Rows(j)("FK_DetailNo") & ""),
                            Nothing, myTrans, conn, , , , , , ,
                            Val(.Rows(j)("acpPayNo1") & ""),
                            Val(.Rows(j)("acvSubNo1") & "")
                            )

                        If strCsmKind = "0" OrElse strCsmKind = "1" Then '只有收回文件可抓取
                            ' The previous voucher number is used when it is positive, otherwise
                            ' acmNo, e.g. acmNoPrv 0 and acmNo 15 give 15.
                            CollectKeyAndGroupNo(Val(.Rows(j)("acmYear") & ""), IIf(Val(.Rows(j)("acmNoPrv") & "") > 0, Val(.Rows(j)("acmNoPrv") & ""), Val(.Rows(j)("acmNo") & "")), Val(.Rows(j)("acpPayYear") & ""), Val(.Rows(j)("acpPayNo") & ""), hdfPayVisaBatchNo.Value)
                        End If
                    Next

                End With
                ' The detail count is the row count of objGrid2DT, and the amount has its commas
                ' removed before Val, e.g. "1,234,500" becomes 1234500 and an empty box becomes 0.
                If BaseCash.InsertCashMain1Data(intDefYear, TBCsmBatchNo.ToolTip, strCsmKind, TBCsmSDate.Text, TBCsmEDate.Text,
                    TBCsmBatchNo.Text, TBMemo.Text, objGrid2DT.Rows.Count, Val(Replace(TBCsmMoney.Text, ",", "")), , , 0, True, strLoginUserName, False, , , , , , ,
                    Nothing, myTrans, conn) = "Y" Then

                    If strCsmKind = "0" OrElse strCsmKind = "1" Then '只有收回文件可抓取
                        If UpdateAcpGroupNo(conn, myTrans, Nothing) <> "Y" Then Exit Try
                    Else
                    End If
                    ' These three calls run only after the main row was written and inside the
                    ' same transaction; their results are not checked, so only an exception keeps
                    ' Commit from running.
                    DiffUpdate.UpdateCashCntMoneyDT(intDefYear, TBCsmBatchNo.ToolTip, "1", cmd, conn, myTrans)
                    SaveDetailNoInPayVisa(intDefYear, TBCsmBatchNo.ToolTip, cmd, myTrans, conn)
                    BaseFun.ChkCsmBatchNo(TBCsmBatchNo.Text, intDefYear, TBCsmBatchNo.ToolTip, True, chk, conn, myTrans)
                    If strCsmKind = "3" Then
                        ' For kind "3", the next set number is fetched and pay-name list rows are
                        ' inserted under it before the commit.
                        Dim intSetNo As Integer = GetDbTableYearInc("cashPayName1", "csmYear", intDefYear, "csmMainNo", 1, False, , )
                        cashPayNameList1.AutoInsertCashPayNameList1DT(intDefYear, TBCsmBatchNo.ToolTip, intSetNo, ddlcsmPayNameKind.SelectedValue, conn, myTrans)
                    End If
                    '=======================================
                    TBBatchNo.Text = tmpBatchNo
                    myTrans.Commit()
                Else
                    Exit Try
                End If
            Else
                Exit Try
            End If
            ' This line is reached only through the Commit above, because every other path leaves
            ' by Exit Try or by Catch.
            Return "Y"
        Catch ex As Exception
            ' Any exception raised by the steps above, including a type conversion, undoes all
            ' writes made so far, shows the message, and returns "N".
            myTrans.Rollback()
            Show(ex.Message)
            Return "N"
        Finally
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Function

    Protected Sub TBSearchSql_TextChanged(ByVal sender As System.Object,
             ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged '連結此函數
        If TBSearchSql.Text <> "" Then
            ' The trimmed search text is passed to MoveToCurrentData as its second argument, and
            ' tmpUserList is passed last.
            Call MoveToCurrentData(0, TBSearchSql.Text.Trim(), , , , tmpUserList)
        End If
        ' The box is reset to its prompt text after every change, so entering the same batch
        ' number again still raises TextChanged.
        TBSearchSql.Text = "尋找撥還批號"
    End Sub
    ''' <summary>
    ''' 載入退款合計沖銷檔資料
    ''' </summary>
    ''' <param name="parCsmYear">年度</param>
    ''' <param name="parCsmNo">編號</param>
    ''' <param name="parStatus">1：已審核　0：未審核</param>
    ''' <remarks></remarks>
    Private Sub LoadGrid2Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
        Optional ByVal parStatus As String = "1", Optional ByVal parModFlag As String = "2",
        Optional ByVal parCrCode As String = Nothing, Optional ByVal parDetailPass As Boolean = False)
        Dim objDT As DataTable
        Dim tmpCskStatus As String = "0"
        Dim tmpStr As String = ""
        Dim rsTmp As DataTable = Nothing
        ' Only mode "2" reads the kind/user settings, and it reads them for the creator of the row
        ' selected in DataGrid1, so a selection must exist there; tmpCskStatus becomes "1" only
        ' when that row's cskStatus is "1".
        If parModFlag = "2" Then
            rsTmp = CtrlSet.GetCashKindUserDT(strCsmKind, CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCreateUser"), Label).Text, )
            If rsTmp.Rows.Count > 0 Then
                If rsTmp.Rows(0)("cskStatus") & "" = "1" Then tmpCskStatus = "1"
            End If
        End If
        tmpStr = ""
        ' A user filter is set only when cbCskUser is ticked: status "3" filters by the selected
        ' row's creator, status "2" by the current default user, and any other status leaves it
        ' empty.
        If parStatus = "3" Then
            If cbCskUser.Checked Then tmpStr = CType(DataGrid1.Items(DataGrid1.SelectedIndex).FindControl("LBCreateUser"), Label).Text
        ElseIf parStatus = "2" Then
            If cbCskUser.Checked Then tmpStr = strDefUserName
        End If

        Select Case strCsmKind
            Case "1" '收回文件

                ' When the page is not adding or editing, the stored detail rows are read from
                ' GetCashDtl1DT without the user and status filters.
                If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then

                    objDT = ActCashDT.GetCashDtl1DT(parCsmYear, parCsmNo, parStatus,
                        IIf(CBAccPassFlag.Checked, "1", "0"), , , , parModFlag, ,
                        , , parCrCode, , , SortFlag,
                        , , , "1")
                Else
                    ' An unset ViewState value compares as not True, so it also takes this branch.
                    If ViewState("DetailPass") <> True Then
                        Dim chkdate As String = ""
                        If ViewState("strWorkStatus") = "edit" Then
                            Dim intRowIndex As Integer = 0
                            intRowIndex = DataGrid1.SelectedIndex
                            If intRowIndex = -1 Then intRowIndex = 0
                            ' In edit mode the date comes from cell 3 of the selected DataGrid1
                            ' row, and row 0 is used when nothing is selected; a new record uses
                            ' today.
                            chkdate = StrToDate(DataGrid1.Items(intRowIndex).Cells(3).Text, 0)
                        Else
                            chkdate = Date.Today.ToString
                        End If
                        ' New records, and edited records dated after the fixed cutoff, use the
                        ' filtered query with the kind and sort category; older edited records are
                        ' reloaded with status "1" and no user filter.
                        If ViewState("strWorkStatus") <> "edit" OrElse chkdate > CDate("2010/08/24") Then

                            objDT = ActCashDT.GetCashDtl1DT(parCsmYear, parCsmNo, parStatus,
                                IIf(CBAccPassFlag.Checked, "1", "0"), , ,, parModFlag, tmpStr,
                                IIf(tmpCskStatus = "1", "0", "1"), "0", parCrCode, , , SortFlag,
                              "0", strCsmKind, ddl_SortList.SelectedValue, "1"
                            )
                        Else
                            objDT = ActCashDT.GetCashDtl1DT(parCsmYear, parCsmNo, "1",
                                 IIf(CBAccPassFlag.Checked, "1", "0"), , , , parModFlag, ,
                                 , , parCrCode, , , SortFlag,
                               , , , "1")
                        End If
                    Else

                        objDT = ActCashDT.GetCashDtl1DT(parCsmYear, parCsmNo, parStatus,
                            IIf(CBAccPassFlag.Checked, "1", "0"), , , , parModFlag, ,
                            , , parCrCode, , , SortFlag,
                            , , , "1")
                    End If
                End If
            Case "0" '出支票
                ' strCskStatus is a page-level value, separate from the local tmpCskStatus; unless
                ' it is "1", kind "0" always uses the filtered query and passes parDetailPass.
                If strCskStatus <> "1" Then

                    objDT = ActCashDT.GetCashDtl1DT(parCsmYear, parCsmNo, parStatus,
                    IIf(CBAccPassFlag.Checked, "1", "0"), , , , parModFlag, tmpStr,
                    IIf(tmpCskStatus = "1", "0", "1"), "0", parCrCode, parDetailPass, , SortFlag,
                    "0", "0", ddl_SortList.SelectedValue, "1")

                Else
                    If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then

                        objDT = ActCashDT.GetCashDtl1DT(parCsmYear, parCsmNo, parStatus,
                            IIf(CBAccPassFlag.Checked, "1", "0"), , , , parModFlag, ,
                            , , parCrCode, , , SortFlag,
                            , , , "1")
                    Else
                        ' While adding or editing, the candidate rows come from the "cashDtl"
                        ' source and are limited by strUnitFilter and tmpDepList, rather than from
                        ' the saved detail table.
                        objDT = ActCashDT.GetCashDtlDT(parCsmYear, parCsmNo, parStatus, "1", "cashDtl", , , ,
                        strUnitFilter, tmpDepList, strCsmKind, , "1",
                        parCrCode, , , )
                    End If
                End If

            Case "2", "3"
                '零用金傳票抓已檢核的原始憑證資料
                If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then

                    objDT = ActCashDT.GetCashDtl1DT(parCsmYear, parCsmNo, parStatus,
                        IIf(CBAccPassFlag.Checked, "1", "0"), , , , parModFlag, ,
                        , , parCrCode, , , SortFlag,
                        , strCsmKind, ddl_SortList.SelectedValue, "1")
                Else
                    If ViewState("DetailPass") <> True Then
                        ' Kinds "2" and "3" add the selected pay-name kind to this query.
                        objDT = ActCashDT.GetCashDtlDT(parCsmYear, parCsmNo, parStatus, "1", "cashDtl", , , ,
                        strUnitFilter, tmpDepList, strCsmKind, , "1",
                        parCrCode, , SortFlag, ddlcsmPayNameKind.SelectedValue)
                    Else

                        objDT = ActCashDT.GetCashDtl1DT(parCsmYear, parCsmNo, parStatus,
                            IIf(CBAccPassFlag.Checked, "1", "0"), , , , parModFlag, ,
                            , , parCrCode, , , SortFlag,
                            , , , "1")

                    End If
                End If
        End Select
        ' A kind not matched above leaves objDT as Nothing, so DataGrid2 binds to no rows.
        DataGrid2.DataSource = objDT
        DataGrid2.DataBind()


        If objDT IsNot Nothing Then
            If objDT.Rows.Count > 0 Then
                ' The filter is set after DataBind, so the grid shows all returned rows while
                ' objGrid2DT receives only the rows whose OrderFlag is '1'.
                objDT.DefaultView.RowFilter = " OrderFlag='1' "
            End If
        End If
        ' A Nothing or empty result leaves objGrid2DT as it was, so rows from an earlier load
        ' remain in it.
        If Not objDT Is Nothing AndAlso objDT.Rows.Count > 0 Then
            objGrid2DT = objDT.DefaultView.ToTable.Copy
        End If
        BindGrid2Data()
    End Sub
    ''' <summary>
    ''' 儲存退款合計沖銷檔的資料
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveGrid2Data()
        Dim tmpMax As Integer = 0
        Dim objRe As DataRow
        Dim i As Integer
        Dim objCK As HtmlInputCheckBox
        With DataGrid2
            '先計算所有此次加入之新資料
            For i = 0 To .Items.Count - 1
                ' Grid rows without the CBdgSelect checkbox are skipped, as are rows where it is
                ' not ticked.
                objCK = .Items(i).FindControl("CBdgSelect")
                If objCK IsNot Nothing Then
                    If objCK.Checked Then
                        objRe = objGrid2DT.NewRow

                        objRe("acmYear") = CType(.Items(i).FindControl("LBdgAcmYear"), Label).Text
                        objRe("acmNo") = CType(.Items(i).FindControl("LBdgAcmNo"), Label).Text
                        objRe("acvNo") = CType(.Items(i).FindControl("LBdgAcvNo"), Label).Text
                        objRe("acmNo1") = CType(.Items(i).FindControl("LBdgAcmNo1"), Label).Text
                        objRe("acvNo1") = CType(.Items(i).FindControl("LBdgAcvNo1"), Label).Text
                        objRe("acmNo2") = CType(.Items(i).FindControl("LBdgAcmNo2"), Label).Text
                        objRe("acvNo2") = CType(.Items(i).FindControl("LBdgAcvNo2"), Label).Text
                        objRe("acpPayYear") = CType(.Items(i).FindControl("LBdgAcpPayYear"), Label).Text
                        objRe("acpPayNo") = CType(.Items(i).FindControl("LBdgAcpPayNo"), Label).Text
                        objRe("acvSubNo") = CType(.Items(i).FindControl("LBdgAcvSubNo"), Label).Text
                        objRe("acmNoPrv") = CType(.Items(i).FindControl("LBdgAcmNoPrv"), Label).Text
                        ' A blank detail number becomes 0, which marks the row for numbering at
                        ' the end of this method.
                        objRe("FK_DetailNo") = Val(CType(.Items(i).FindControl("LBdgFK_DetailNo"), Label).Text & "")
                        objRe("acvMoney") = Val(Replace(CType(.Items(i).FindControl("LBdgMoney"), Label).Text, ",", ""))

                        objRe("acpPayNo1") = CType(.Items(i).FindControl("LBdgAcpPayNo1"), Label).Text
                        objRe("acvSubNo1") = CType(.Items(i).FindControl("LBdgAcvSubNo1"), Label).Text

                        objGrid2DT.Rows.Add(objRe)
                        ' Outside edit mode, each added row of kind "0" or "1" is collected
                        ' without the batch value; UpdateAddData later clears objDT_KeyAndGroupNo
                        ' and collects again with hdfPayVisaBatchNo.
                        If ViewState("strWorkStatus") <> "edit" Then
                            If strCsmKind = "0" OrElse strCsmKind = "1" Then '只有收回文件可抓取
                                CollectKeyAndGroupNo(objRe("acmYear"), IIf(Val(objRe("acmNoPrv") & "") > 0, Val(objRe("acmNoPrv") & ""), Val(objRe("acmNo") & "")), objRe("acpPayYear"), objRe("acpPayNo"))

                            End If
                        End If

                    End If
                End If
            Next
            If ViewState("strWorkStatus") <> "edit" Then
                If strCsmKind = "0" OrElse strCsmKind = "1" Then '只有收回文件可抓取
                    ' The table is kept in Session so that it lasts past this request.
                    Session("objDT_KeyAndGroupNo") = objDT_KeyAndGroupNo '保存於SESSION中
                End If
            End If
            ' After the descending sort, the first view row holds the highest detail number, e.g.
            ' existing 1, 2 and 5 give tmpMax 5; an empty table gives 0.
            objGrid2DT.DefaultView.Sort = "FK_DetailNo Desc"
            If objGrid2DT.DefaultView.Count > 0 Then
                tmpMax = Val(objGrid2DT.DefaultView(0)("FK_DetailNo") & "")
            Else
                tmpMax = 0
            End If
            ' Only rows whose number is null or 0 remain in the view.
            objGrid2DT.DefaultView.RowFilter = "IsNull(FK_DetailNo,0)=0 "
            ' Each assignment makes a row leave the filtered view, so the loop walks backwards to
            ' keep the lower indices valid; two new rows with tmpMax 5 get 7 at index 1 and then 6
            ' at index 0. The sort and filter are still set on DefaultView after this method ends.
            For i = objGrid2DT.DefaultView.Count - 1 To 0 Step -1
                objGrid2DT.DefaultView.Item(i)("FK_DetailNo") = tmpMax + i + 1
            Next
        End With
    End Sub

End Class
