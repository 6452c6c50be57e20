' Saves edits to a cash return batch, keyed by year intDefYear and the batch number held in
' TBCsmBatchNo.ToolTip, inside one SQL transaction per call. UpdateEditData_ByPassUser records
' pass and reject decisions with a pass date, and UpdateEditData saves plain edits. Both rebuild
' the batch from page state: they rewrite the header with EditCashMain1Data, delete and reinsert
' every detail row from objGrid2DT, and gather keys for kinds "0" and "1" that UpdateAcpGroupNo
' then applies. Both return "Y" after commit and "N" after a rollback, showing the exception
' message to the user.
Imports System.Data.SqlClient
Imports ToolsFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.ControlFun
Imports DB.LSBAct.DAT
Imports DB.BaseSql.DAT
Imports DB.SystemData.DAT.PubCode
Imports DB.Cash.DAT
Imports DB.BasicData.DAT
Imports BL.Emp.BIZ.Emp
Imports System.Configuration

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page

    'キー、流用番号情報を格納する
    'そのv情報から、入金書の流用番号を一挙に更新する処理に使う。

    '   チェック対象項目を更新
    Private Function UpdateEditData_ByPassUser() As String

        Dim dblAllMoney As Double

        ' The connection, command and transaction are shared by every database call below, so all
        ' deletes and inserts commit or roll back together.
        Dim objCn_Update As SqlClient.SqlConnection = MsDbFun.NewConn
        objCn_Update.Open()
        Dim objCmd As SqlClient.SqlCommand = objCn_Update.CreateCommand
        Dim tran As SqlTransaction
        objCmd.CommandType = CommandType.Text
        tran = objCn_Update.BeginTransaction
        objCmd.Connection = objCn_Update
        objCmd.Transaction = tran

        Try
            ' Val turns the setting into a number before it becomes a string, so a missing or
            ' blank setting gives "0". Only a value that parses to 1 gives "1" and turns on
            ' sending the vouchers to the accounting system.
            Dim strSentVisaDataToAccSys As String = Val(ConfigurationManager.AppSettings("SentVisaDataToAccSys") & "")

            If strSentVisaDataToAccSys = "1" Then
                Call PayVisaToAccData.DeleteAccVisaData(intDefYear, 0, 0, 0, 0, 0, TBCsmBatchNo.ToolTip, , objCn_Update, tran)

            End If

            Dim strPassDate As String = WebDateFun.StrToDate(TXTpassDate.Text, 0)
            ' If the text box cannot be read as a date, today's date is used, stored as a string.
            If strPassDate Is Nothing Then strPassDate = Date.Today.Date

            '   チェック対象項目を更新
            Dim dblCsmMoney As Double = 0
            Dim intAllChkFlag As Integer = 0
            ' Counts and totals only rows whose CheckedFlag reads "1"; a null flag becomes "" and
            ' is skipped.
            For myLoop As Integer = 0 To objGrid2DT.Rows.Count - 1
                If objGrid2DT.Rows(myLoop).Item("CheckedFlag") & "" = "1" Then
                    ' Commas are stripped before Val because Val stops at the first comma, e.g.
                    ' "1,250" would give 1 but "1250" gives 1250.
                    dblCsmMoney += Val(Replace(objGrid2DT.Rows(myLoop).Item("acvMoney") & "", ",", ""))
                    intAllChkFlag = intAllChkFlag + 1
                End If
            Next

            Dim strDg2Money As String
            Dim dblDg2Money As Double
            Dim objLBdgMoney As System.Web.UI.WebControls.Label
            Dim objCB_dgPassFlag As System.Web.UI.HtmlControls.HtmlInputCheckBox
            ' This total comes from the rendered grid's pass checkboxes, not from objGrid2DT, and
            ' is used only when strModFlag is "2".
            For i As Integer = 0 To DataGrid2.Items.Count - 1

                objLBdgMoney = DataGrid2.Items(i).FindControl("LBdgMoney")
                objCB_dgPassFlag = DataGrid2.Items(i).FindControl("CBdgPassFlag")

                If objCB_dgPassFlag.Checked = True Then
                    strDg2Money = Replace(objLBdgMoney.Text, ",", "")
                    dblDg2Money = Val(strDg2Money)

                    dblAllMoney += dblDg2Money

                End If
            Next

            ' Only flags "5" and "2" update the header; for any other value the detail rows below
            ' are still rewritten.
            Select Case strModFlag
                Case "5"
                    ' For flag "5" the header amount is the total of checked rows in objGrid2DT,
                    ' and the pass flag is always "1".
                    Call DB.Cash.DAT.BaseCash.EditCashMain1Data(
                    intDefYear, TBCsmBatchNo.ToolTip, strCsmKind, TBCsmSDate.Text, TBCsmEDate.Text, TBCsmBatchNo.Text, TBMemo.Text,
                    objGrid2DT.Rows.Count, dblCsmMoney,
                    , , 0, False, , False, strLoginUserName, , , , , ,
                    , tran, objCn_Update,
                     "1", strPassDate, Now, strDefUserName, "4")
                Case "2"
                    ' For flag "2" the header amount is the grid checkbox total, and the pass flag
                    ' is "" when no row in objGrid2DT was checked, else "1".
                    Call DB.Cash.DAT.BaseCash.EditCashMain1Data(
                    intDefYear, TBCsmBatchNo.ToolTip, strCsmKind, TBCsmSDate.Text, TBCsmEDate.Text, TBCsmBatchNo.Text, TBMemo.Text,
                    objGrid2DT.Rows.Count, dblAllMoney,
                    , , 0, False, , False, strLoginUserName, ,
                    IIf(intAllChkFlag = 0, "", "1"), strPassDate, Now, strDefUserName,
                    , tran, objCn_Update, , , , , strModFlag)
            End Select


            ' Deletes every detail row of the batch so the loop below can insert objGrid2DT as the
            ' complete new set of details.
            Call DB.Cash.DAT.BaseCash.DeleteCashDtl1Data(intDefYear, TBCsmBatchNo.ToolTip, , , , , , , , , , , , tran, objCn_Update)

            For i As Integer = 0 To objGrid2DT.Rows.Count - 1
                ' A row whose csmPassFlag is true is saved with "1" in both pass arguments and an
                ' empty reject cause; otherwise it gets "0" and keeps its csmRejectCause.
                Call DB.Cash.DAT.BaseCash.InsertCashDtl1Data(intDefYear,
                                                      TBCsmBatchNo.ToolTip,
                                                      Val(objGrid2DT.Rows(i).Item("acmYear") & ""), Val(objGrid2DT.Rows(i).Item("acmNo") & ""),
                                                      Val(objGrid2DT.Rows(i).Item("acvNo") & ""),
                                                      Val(objGrid2DT.Rows(i).Item("acmNo1") & ""), Val(objGrid2DT.Rows(i).Item("acvNo1") & ""), Val(objGrid2DT.Rows(i).Item("acmNo2") & ""), Val(objGrid2DT.Rows(i).Item("acvNo2") & ""),
                                                      Val(objGrid2DT.Rows(i).Item("acpPayYear") & ""), Val(objGrid2DT.Rows(i).Item("acpPayNo") & ""),
                                                      Val(objGrid2DT.Rows(i).Item("acvSubNo") & ""), Val(objGrid2DT.Rows(i).Item("acmNoPrv") & ""),
                                                      Val(objGrid2DT.Rows(i).Item("FK_DetailNo") & ""),
                                                      , tran, objCn_Update,
                                                      IIf(objGrid2DT.Rows(i).Item("csmPassFlag") & "" = True, "1", "0"),
                                                      ,
                                                      IIf(objGrid2DT.Rows(i).Item("csmPassFlag") & "" = True, "", objGrid2DT.Rows(i).Item("csmRejectCause") & ""),
                                                      , IIf(objGrid2DT.Rows(i).Item("csmPassFlag") & "" = True, "1", "0"),
                                                      , Val(objGrid2DT.Rows(i).Item("acpPayNo1") & ""))

                If strCsmKind = "0" OrElse strCsmKind = "1" Then
                    ' The key uses acmNoPrv when it is positive, else acmNo; e.g. acmNoPrv 0 and
                    ' acmNo 15 give 15, while acmNoPrv 12 gives 12. Rows not passed hand Nothing
                    ' instead of the visa batch number.
                    Call CollectKeyAndGroupNo(
                       Val(objGrid2DT.Rows(i).Item("acmYear") & ""),
                           IIf(Val(objGrid2DT.Rows(i).Item("acmNoPrv") & "") > 0, Val(objGrid2DT.Rows(i).Item("acmNoPrv") & ""), Val(objGrid2DT.Rows(i).Item("acmNo") & "")),
                       Val(objGrid2DT.Rows(i).Item("acpPayYear") & ""), Val(objGrid2DT.Rows(i).Item("acpPayNo") & ""),
                        IIf(objGrid2DT.Rows(i).Item("csmPassFlag") & "" = False, Nothing, hdfPayVisaBatchNo.Value))
                    '戻しだから 否決の場合 キーのクリア
                End If
            Next

            If strCsmKind = "0" OrElse strCsmKind = "1" Then
                ' Reads as (result = "Y") = False. Leaving here returns Nothing, not "Y" or "N",
                ' and skips both Commit and Rollback.
                If UpdateAcpGroupNo(objCn_Update, tran) = "Y" = False Then Exit Function
            End If

            ' Runs after the details are rebuilt, so it sees the new pass flags for this batch.
            Call DiffUpdate.UpdateCashMainPassDT(intDefYear, TBCsmBatchNo.ToolTip, "1", objCmd, objCn_Update, tran)

            ' The sync runs only when the setting is "1" and the checkbox is ticked. The new
            ' voucher number from the exchange number check is passed on to the clearing step.
            If strSentVisaDataToAccSys = "1" AndAlso CBAccPassFlag.Checked Then

                Dim intNewVisaNo As Integer = 0

                ' Must come before ClearVisaNoNotThisCsmNo, which needs the voucher number this
                ' call sets in intNewVisaNo.
                Call PayVisaToAccData.ChkAccExchNo(intDefYear, , , , , , , , , , TBCsmBatchNo.ToolTip, , "1", objCmd, objCn_Update, tran, intNewVisaNo)
                Call ClearVisaNoNotThisCsmNo(intDefYear, TBCsmBatchNo.ToolTip, intNewVisaNo, objCmd, objCn_Update, tran)

            End If
            tran.Commit()
            UpdateEditData_ByPassUser = "Y"
        Catch objEx As Exception
            WebMsgFun.Show(objEx.Message)
            ' Rolls back every step above, including the voucher delete, so the batch stays as it
            ' was before the call.
            tran.Rollback()
            Return "N"
        Finally
            ' Runs on every exit, including the early Exit Function paths.
            objCmd.Dispose()
            objCn_Update.Close()
            objCn_Update.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Plain edit save with no pass decisions: the header keeps the money typed in TBCsmMoney, and
    ''' kind "3" batches also get their payee list filled.
    ''' </summary>
    Private Function UpdateEditData() As String
        Dim objCn_Update As SqlClient.SqlConnection = MsDbFun.NewConn
        objCn_Update.Open()
        Dim objCmd As SqlClient.SqlCommand = objCn_Update.CreateCommand
        Dim tran As SqlTransaction
        objCmd.CommandType = CommandType.Text
        tran = objCn_Update.BeginTransaction
        objCmd.Connection = objCn_Update
        objCmd.Transaction = tran

        Try
            ' Same setting rule as in UpdateEditData_ByPassUser: only a value that parses to 1
            ' gives "1".
            Dim strSentVisaDataToAccSys As String = Val(ConfigurationManager.AppSettings("SentVisaDataToAccSys") & "")

            If strSentVisaDataToAccSys = "1" Then
                Call PayVisaToAccData.DeleteAccVisaData(intDefYear, 0, 0, 0, 0, 0, TBCsmBatchNo.ToolTip, objCmd, objCn_Update, tran)

            End If

            Dim strPassDate As String = Date.Today.Date

            ' Every detail row of the batch is removed here and rebuilt from objGrid2DT below,
            ' inside the same transaction.
            Call DB.Cash.DAT.BaseCash.DeleteCashDtl1Data(intDefYear, TBCsmBatchNo.ToolTip, , , , , , , , , , ,
                                                        objCmd, tran, objCn_Update)

            If strCsmKind = "0" OrElse strCsmKind = "1" Then
                ' The key table kept in session from an earlier step is loaded; UpdateAcpGroupNo
                ' is then called once for each of its rows with the visa batch number.
                objDT_KeyAndGroupNo = Session("objDT_KeyAndGroupNo")
                With objDT_KeyAndGroupNo
                    For ii As Integer = 0 To .Rows.Count - 1
                        Call UpdateAcpGroupNo(objCn_Update, tran, hdfPayVisaBatchNo.Value)
                    Next
                End With
            End If
            ' Empties the shared key table so it holds nothing from the session when the loop
            ' below collects keys again.
            objDT_KeyAndGroupNo.Rows.Clear()
            With objGrid2DT
                For i As Integer = 0 To .Rows.Count - 1
                    Dim intFK_DetailNo = Val(.Rows(i).Item("FK_DetailNo") & "")
                    ' For kind "3" the detail number is the row position plus one, so the third
                    ' row gets 3 whatever FK_DetailNo it held.
                    If strCsmKind = "3" Then intFK_DetailNo = i + 1
                    Call DB.Cash.DAT.BaseCash.InsertCashDtl1Data(intDefYear,
                                                                 TBCsmBatchNo.ToolTip,
                                                                 Val(.Rows(i).Item("acmYear") & ""), Val(.Rows(i).Item("acmNo") & ""),
                                                                 Val(.Rows(i).Item("acvNo") & ""),
                                                                 Val(.Rows(i).Item("acmNo1") & ""), Val(.Rows(i).Item("acvNo1") & ""), Val(.Rows(i).Item("acmNo2") & ""), Val(.Rows(i).Item("acvNo2") & ""),
                                                                 Val(.Rows(i).Item("acpPayYear") & ""), Val(.Rows(i).Item("acpPayNo") & ""),
                                                                 Val(.Rows(i).Item("acvSubNo") & ""), Val(.Rows(i).Item("acmNoPrv") & ""),
                                                                 intFK_DetailNo,
                                                                 , tran, objCn_Update, , , , , , ,
                                                                 Val(.Rows(i).Item("acpPayNo1") & ""),
                                                                 Val(.Rows(i).Item("acvSubNo1") & ""))

                    If strCsmKind = "0" OrElse strCsmKind = "1" Then
                        Call CollectKeyAndGroupNo(
                            Val(.Rows(i).Item("acmYear") & ""),
                            IIf(Val(.Rows(i).Item("acmNoPrv") & "") > 0, Val(.Rows(i).Item("acmNoPrv") & ""), Val(.Rows(i).Item("acmNo") & "")),
                            Val(.Rows(i).Item("acpPayYear") & ""), Val(.Rows(i).Item("acpPayNo") & ""),
                            hdfPayVisaBatchNo.Value)
                    End If
                Next
            End With


            ' The header amount is the text in TBCsmMoney with commas removed, e.g. "12,500" gives
            ' 12500; the row count is the size of objGrid2DT.
            Call DB.Cash.DAT.BaseCash.EditCashMain1Data(
            intDefYear, TBCsmBatchNo.ToolTip, strCsmKind, TBCsmSDate.Text, TBCsmEDate.Text, TBCsmBatchNo.Text, TBMemo.Text,
            objGrid2DT.Rows.Count, Val(Replace(TBCsmMoney.Text, ",", "")),
            , , 0, False, , False, strLoginUserName, , , , , ,
            objCmd, tran, objCn_Update, , , , ,
            "4")

            If strCsmKind = "0" OrElse strCsmKind = "1" Then
                ' As in UpdateEditData_ByPassUser, a result other than "Y" returns Nothing and
                ' leaves the transaction uncommitted.
                If UpdateAcpGroupNo(objCn_Update, tran) = "Y" = False Then Exit Function
            End If


            ' Recomputes the batch's count and money figures from the rebuilt detail rows.
            Call DiffUpdate.UpdateCashCntMoneyDT(intDefYear, TBCsmBatchNo.ToolTip, "1", objCmd, objCn_Update, tran)

            If strCsmKind = "3" Then
                ' An existing main number for the batch is reused; 0 means none was found, so the
                ' next number for this year is taken from cashPayName1.
                Dim intCsmMainNo As Integer = cashPayNameList1.SelectCsmMainNoVal(intDefYear, TBCsmBatchNo.ToolTip, objCn_Update, tran)
                If intCsmMainNo = 0 Then
                    intCsmMainNo = GetDbTableYearInc("cashPayName1", "csmYear", intDefYear, "csmMainNo", 1, False)

                End If
                ' Fills the payee name list for the batch using the kind chosen in
                ' ddlcsmPayNameKind.
                Call cashPayNameList1.AutoInsertCashPayNameList1DT(intDefYear, TBCsmBatchNo.ToolTip, intCsmMainNo,
                 ddlcsmPayNameKind.SelectedValue, objCn_Update, tran)

            End If

            tran.Commit()
            UpdateEditData = "Y"

        Catch objEx As Exception
            WebMsgFun.Show(objEx.Message)
            ' Any failure after BeginTransaction, including one in the payee list step, undoes the
            ' whole save.
            tran.Rollback()
            Return "N"
        Finally
            objCmd.Dispose()
            objCn_Update.Close()
            objCn_Update.Dispose()
        End Try

    End Function
End Class
