' Approves or unapproves one cash return batch, identified by TBCsmBatchNo.ToolTip, at the
' accounting level and at the accounting-unit level. AccPassProcess is the main path. It
' optionally clears the accounting-side voucher data, then links actPayVisa rows to the batch
' through SaveDetailNoInPayVisa. Next it sets the pass flags, updates each DataGrid2 detail row
' and the batch total, and renumbers FK_DetailNo through SetFK_DetailNoOrder. Last, it stamps
' acpGroupNo on actPay. AccUnitPassProcess follows the same ownership and error pattern but only
' sets the unit flag and the per-row unit states. Every step uses one shared command, connection
' and transaction, so a failure anywhere rolls back the whole approval, either here or in the
' caller that owns the transaction.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns "Y" on success, or "N" after an error has been rolled back and shown to the user;
    ''' when a caller owns the transaction, errors are thrown instead and nothing is returned.
    ''' </summary>
    Private Function AccPassProcess() As Object
        ' 資料庫連結與開始交易
        Dim myCmd As SqlCommand
        Dim myCn As SqlConnection
        Dim myTrans As SqlTransaction

        ' MSTranFlag decides ownership. Only when it is True does this method commit, roll back,
        ' show errors and dispose the connection. Otherwise every error is rethrown so the caller
        ' can roll back its own transaction.
        Dim MSTranFlag As Boolean = MyDBTools.DBSQLTool.CheckConnection(myCmd, myTrans, myCn)

        Try
            With myCmd
                ' The CommandTimeout property is in seconds; it is read from the CommandTimeOut
                ' app setting, with "240" passed to GetDef as the default text.
                .CommandTimeout = ToolsFun.StrFun.atoi(ToolsFun.StrFun.GetDef(System.Configuration.ConfigurationSettings.AppSettings("CommandTimeOut"), "240"))
            End With
            Dim dteAccPassDate As String
            ' An empty or unparsable date box yields Nothing, so the pass date falls back to
            ' today's date, stored as text.
            dteAccPassDate = ToolsFun.WebDateFun.StrToDate(TXTpassDate.Text, 0)
            If dteAccPassDate Is Nothing Then
                dteAccPassDate = Date.Today.Date
            End If

            Dim strAccProceso As String = ""
            Dim strUseVisaAcc As String
            ' Val turns the setting into a number, so a missing setting becomes 0 and " 1" still
            ' compares equal to "1"; the result is kept as text for the two checks below.
            strUseVisaAcc = Val(Configuration.ConfigurationManager.AppSettings("SentVisaDataToAccSys") & "")
            If strUseVisaAcc = "1" Then       ' 寫入會計系統
                ' Clears this batch's voucher data on the accounting side before the links and
                ' flags below are rewritten; this only happens when voucher data is sent to the
                ' accounting system.
                DB.ActToOldAcc.BIZ.PayVisaToAccData.DeleteAccVisaData(intDefYear, 0, 0, 0, 0, 0, TBCsmBatchNo.ToolTip, myCmd, myCn, myTrans)
            End If
            ' Copies each cashDtl1.csmOrderFlag into the matching actPayVisa.FK_DetailNo before
            ' the flags change; on approval, SetFK_DetailNoOrder later overwrites these values
            ' with a fresh 1..n sequence.
            SaveDetailNoInPayVisa(intDefYear, TBCsmBatchNo.ToolTip, myCmd, myTrans, myCn)
            ' Both checkboxes are written as "1" or "0", and strAccProceso is always an empty
            ' string here.
            DB.Cash.DAT.BaseFun.UpdateAccPassFlag(intDefYear,
                                                  TBCsmBatchNo.ToolTip,
                                                  IIf(CBAccPassFlag.Checked, "1", "0"),
                                                  dteAccPassDate,
                                                  strDefUserName,
                                                  strAccProceso,
                                                  myCn, myCmd, myTrans, strAutoPass,
                                                  IIf(CBAccUnitPassFlag.Checked, "1", "0"))

            ' Running total of the grid's LBdgMoney amounts, handed to UpdateCashMainDT once every
            ' row has been processed.
            Dim DtlRealAmt As Double = 0
            With Me.DataGrid2
                '↓逐筆更新會計系統實占金額
                For i As Integer = 0 To .Items.Count - 1
                    ' Each grid row carries its full voucher key in labels. CInt throws on an
                    ' empty or non-numeric label, which aborts the whole approval through the
                    ' catch blocks below.
                    Dim IntCsdYear As Integer = CInt(CType(.Items(i).FindControl("LBdgAcmYear"), Label).Text)      '轉帳年度
                    Dim IntCsdNo As Integer = CInt(CType(.Items(i).FindControl("LBdgAcmNo"), Label).Text)      '(轉帳)編號
                    Dim IntCsdSeq As Integer = CInt(CType(.Items(i).FindControl("LBdgAcvNo"), Label).Text)      '(轉帳)項次
                    Dim IntCsdNo1 As Integer = CInt(CType(.Items(i).FindControl("LBdgAcmNo1"), Label).Text)   '待付轉數
                    Dim IntCsdSeq1 As Integer = CInt(CType(.Items(i).FindControl("LBdgAcvNo1"), Label).Text)  '待付項次
                    Dim IntCsdNo2 As Integer = CInt(CType(.Items(i).FindControl("LBdgAcmNo2"), Label).Text)   '應付轉數
                    Dim IntCsdSeq2 As Integer = CInt(CType(.Items(i).FindControl("LBdgAcvNo2"), Label).Text)  '應付項次
                    Dim IntCsdPayYear As Integer = CInt(CType(.Items(i).FindControl("LBdgAcpPayYear"), Label).Text) '應付年度
                    Dim IntCsdPayCode As Integer = CInt(CType(.Items(i).FindControl("LBdgAcpPayNo"), Label).Text)  '付款項次
                    Dim IntCsdSubCode As Integer = CInt(CType(.Items(i).FindControl("LBdgAcvSubNo"), Label).Text)   '分割項次

                    Dim IntCsdPayCode1 As Integer = CInt(CType(.Items(i).FindControl("LBdgAcpPayNo1"), Label).Text)  '媒體付款項次
                    Dim IntCsdSubCode1 As Integer = CInt(CType(.Items(i).FindControl("LBdgAcvSubNo1"), Label).Text)  '媒體分割項次


                    Dim StrStateCode As String
                    Dim strCommand As String
                    Dim StrStateCode1 As String
                    ' Checked gives "1" (approved) and unchecked gives "0"; only StrStateCode1 is
                    ' passed on, and strCommand is empty in both branches.
                    If CBAccPassFlag.Checked = True Then
                        StrStateCode = "1"   '審核
                        StrStateCode1 = "1"
                        strCommand = ""
                    Else
                        StrStateCode = "0"
                        StrStateCode1 = "0"
                        strCommand = ""
                    End If
                    ' Thousands separators are removed before Val, so "1,234.50" adds 1234.5, and
                    ' a blank label adds 0.
                    DtlRealAmt = DtlRealAmt + Val(Replace(CType(.Items(i).FindControl("LBdgMoney"), Label).Text, ",", ""))
                    ' The approval state goes in the first and third arguments while the
                    ' unit-state arguments stay "0"; AccUnitPassProcess uses the opposite
                    ' positions.
                    Call DB.Cash.DAT.Cash1.GetUpdateData(StrStateCode1, "0", StrStateCode1, "0",
                                                    intDefYear, TBCsmBatchNo.ToolTip, IntCsdYear, IntCsdNo, IntCsdSeq, IntCsdNo1, IntCsdSeq1,
                                                    IntCsdNo2, IntCsdSeq2, IntCsdPayYear, IntCsdPayCode, IntCsdSubCode, strCommand, Nothing, myCmd, myCn, myTrans, strModFlag, strAutoPass, "1", IntCsdPayCode1, IntCsdSubCode1)

                Next

                ' Writes the summed amount to the batch's main record after all detail rows are
                ' updated; for rows of 1,000 and 250.5 it receives 1250.5.
                Call DB.Cash.DAT.DiffUpdate.UpdateCashMainDT(intDefYear, TBCsmBatchNo.ToolTip, "1", myCmd, myCn, myTrans, DtlRealAmt)
            End With

            If strUseVisaAcc = "1" Then
                ' Voucher data is rebuilt only on approval, so on unapproval the data deleted at
                ' the start stays removed.
                If CBAccPassFlag.Checked = True Then
                    Dim intNewVisaNo As Integer = 0
                    ' The order of these calls matters: FK_DetailNo is renumbered first, and only
                    ' then do ChkAccExchNo and ClearVisaNoNotThisCsmNo run; the same intNewVisaNo
                    ' variable is handed to all three.
                    SetFK_DetailNoOrder(intDefYear, , , , , , , , , , TBCsmBatchNo.ToolTip, , "1", myCmd, myCn, myTrans, intNewVisaNo)
                    DB.BaseSql.DAT.PayVisaToAccData.ChkAccExchNo(intDefYear, 0, 0, 0, 0, 0, 0, 0, 0, 0, TBCsmBatchNo.ToolTip, Nothing, "1", myCmd, myCn, myTrans, intNewVisaNo)
                    ClearVisaNoNotThisCsmNo(intDefYear, TBCsmBatchNo.ToolTip, intNewVisaNo, myCmd, myCn, myTrans)
                End If
            End If

            ' 更新購案付款 23.01.36 /增加資料連結：cashMain2.raReturnBatchNo=actPay.acpGroupNo 
            Dim updstr As New Text.StringBuilder
            With updstr
                ' Links the batch's purchase payments to the voucher batch by setting acpGroupNo
                ' on each actPay row reached through cashDtl1. acmNo is matched on acmNoPrv when
                ' that is non-zero, otherwise on acmNo; for example, acmNoPrv 0 with acmNo 15
                ' matches actPay.acmNo 15.
                .Append("UPDATE actPay " & vbCrLf)
                .Append("SET" & vbCrLf)
                .Append("acpGroupNo=@parCsmBatchNo" & vbCrLf)
                .Append("FROM cashDtl1 D1 JOIN cashMain1 M1" & vbCrLf)
                .Append("ON M1.csmYear=d1.csmYear AND M1.csmNo=D1.csmNo" & vbCrLf)
                .Append("                WHERE (M1.csmYear =@parCsmYear And M1.csmNo =@parCsmNo)" & vbCrLf)
                .Append("AND actPay.acmYear=D1.acmYear " & vbCrLf)
                .Append("AND actPay.acmNo=ISNULL(NULLIF(D1.acmNoPrv,0), D1.acmNo)" & vbCrLf)
                .Append("AND actPay.acpPayYear=D1.acpPayYear" & vbCrLf)
                .Append("AND actPay.acpPayNo=D1.acpPayNo" & vbCrLf)
            End With

            Dim updpara As New MyDBTools.DBBaseTool.ParameterCollection
            With updpara
                .Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmYear", intDefYear, SqlDbType.SmallInt))
                .Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmNo", TBCsmBatchNo.ToolTip, SqlDbType.Int))
                ' Approval stamps the value of hdfPayVisaBatchNo, while unapproval writes an empty
                ' string, which detaches those payments again.
                If CBAccPassFlag.Checked Then
                    .Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmBatchNo", hdfPayVisaBatchNo.Value, SqlDbType.VarChar))
                Else
                    .Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmBatchNo", "", SqlDbType.VarChar))
                End If
            End With

            MyDBTools.DBSQLTool.GetDBExec(updstr.ToString, updpara, myCn, myTrans)

            ' Commits only when this method owns the transaction; a caller's transaction stays
            ' open for that caller to commit.
            If MSTranFlag = True Then myTrans.Commit()

            ' The date box is cleared only after success, so a failed attempt keeps the date the
            ' user entered.
            TXTpassDate.Text = ""
            Return "Y"
        Catch myerr As SqlException
            If MSTranFlag = True Then
                myTrans.Rollback()
                ' SQL Server error 208 is an invalid object name; here it is reported as the
                ' accounting system's tables for the year not having been created yet.
                If myerr.Number = "208" Then
                    ToolsFun.WebMsgFun.Show("會計系統尚未建立本年度所需資料表，請先登錄會計系統建立本年度所需資料表，再重新使用本單元。")
                Else
                    ToolsFun.WebMsgFun.Show(myerr.Message)
                End If
            Else
                ' Without ownership the error goes to the caller, with 208 converted into the same
                ' message as a plain Exception so the caller can roll back.
                If myerr.Number = "208" Then
                    Throw New Exception("會計系統尚未建立本年度所需資料表，請先登錄會計系統建立本年度所需資料表，再重新使用本單元。")
                Else
                    Throw myerr
                End If
            End If
            ' Reached only on the owner path, after the rollback and message.
            Return "N"
        Catch ex As Exception
            If MSTranFlag = True Then
                myTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"
        Finally
            ' The transaction, command and connection are released only when this method created
            ' them; otherwise they remain the caller's.
            If MSTranFlag = True Then
                myTrans.Dispose()
                myCmd.Dispose()
                myCn.Close()
                myCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sets or clears the accounting-unit approval from CBAccUnitPassFlag and updates each grid
    ''' row's unit state. The optional arguments let a caller share its transaction. ChecMSDbCon
    ''' decides ownership, with the same commit, rollback and throw rules as AccPassProcess.
    ''' </summary>
    Private Function AccUnitPassProcess(Optional ByVal parSqlCm As SqlCommand = Nothing,
                                      Optional ByVal parSqlCn As SqlConnection = Nothing,
                                      Optional ByVal parSqlTrans As SqlTransaction = Nothing) As Object
        ' 資料庫連結與開始交易
        Dim MSTranFlag As Boolean = DB.BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parSqlCn)

        Try

            ' The unit pass date is always today's date, stored as text; no date box is read.
            Dim dteAccUnitPassDate As String = Date.Today.Date

            Dim strAccProceso As String = ""
            DB.Cash.DAT.BaseFun.UpdateAccUnitPassFlag(intDefYear,
                                                  TBCsmBatchNo.ToolTip,
                                                  IIf(CBAccUnitPassFlag.Checked, "1", "0"),
                                                  dteAccUnitPassDate,
                                                  strDefUserName,
                                                  strAccProceso, parSqlCn, parSqlCm, parSqlTrans)

            With Me.DataGrid2
                '↓逐筆更新會計系統實占金額
                For i As Integer = 0 To .Items.Count - 1
                    Dim IntCsdYear As Integer = CInt(CType(.Items(i).FindControl("LBdgAcmYear"), Label).Text)      '轉帳年度
                    Dim IntCsdNo As Integer = CInt(CType(.Items(i).FindControl("LBdgAcmNo"), Label).Text)      '(轉帳)編號
                    Dim IntCsdSeq As Integer = CInt(CType(.Items(i).FindControl("LBdgAcvNo"), Label).Text)      '(轉帳)項次
                    Dim IntCsdNo1 As Integer = CInt(CType(.Items(i).FindControl("LBdgAcmNo1"), Label).Text)   '待付轉數
                    Dim IntCsdSeq1 As Integer = CInt(CType(.Items(i).FindControl("LBdgAcvNo1"), Label).Text)  '待付項次
                    Dim IntCsdNo2 As Integer = CInt(CType(.Items(i).FindControl("LBdgAcmNo2"), Label).Text)   '應付轉數
                    Dim IntCsdSeq2 As Integer = CInt(CType(.Items(i).FindControl("LBdgAcvNo2"), Label).Text)  '應付項次
                    Dim IntCsdPayYear As Integer = CInt(CType(.Items(i).FindControl("LBdgAcpPayYear"), Label).Text) '應付年度
                    Dim IntCsdPayCode As Integer = CInt(CType(.Items(i).FindControl("LBdgAcpPayNo"), Label).Text)  '付款項次
                    Dim IntCsdSubCode As Integer = CInt(CType(.Items(i).FindControl("LBdgAcvSubNo"), Label).Text)   '分割項次

                    Dim IntCsdPayCode1 As Integer = CInt(CType(.Items(i).FindControl("LBdgAcpPayNo1"), Label).Text)  '媒體付款項次
                    Dim IntCsdSubCode1 As Integer = CInt(CType(.Items(i).FindControl("LBdgAcvSubNo1"), Label).Text)  '媒體分割項次

                    Dim StrStateCode As String
                    Dim StrStateCode1 As String
                    Dim strCommand As String
                    If CBAccUnitPassFlag.Checked = True Then
                        StrStateCode = "1"   '審核
                        StrStateCode1 = "1"
                        strCommand = ""
                    Else
                        StrStateCode = "0"
                        StrStateCode1 = "0"
                        strCommand = ""
                    End If
                    ' Here the state goes in the second and fourth arguments, and strCommand swaps
                    ' places with Nothing compared with AccPassProcess. No amount total or
                    ' main-record update follows the loop.
                    Call DB.Cash.DAT.Cash1.GetUpdateData("0", StrStateCode, "0", StrStateCode1, intDefYear, TBCsmBatchNo.ToolTip, IntCsdYear, IntCsdNo, IntCsdSeq, IntCsdNo1, IntCsdSeq1, IntCsdNo2, IntCsdSeq2,
                                                        IntCsdPayYear, IntCsdPayCode, IntCsdSubCode, Nothing, strCommand, parSqlCm, parSqlCn, parSqlTrans, strModFlag, strAutoPass, "1", IntCsdPayCode1, IntCsdSubCode1)
                Next
            End With

            ' Commits only as owner, leaving a caller's transaction open.
            If MSTranFlag = True Then parSqlTrans.Commit()

            Return "Y"

        Catch myerr As SqlException
            If MSTranFlag = True Then
                parSqlTrans.Rollback()
                If myerr.Number = "208" Then
                    ToolsFun.WebMsgFun.Show("會計系統尚未建立本年度所需資料表，請先登錄會計系統建立本年度所需資料表，再重新使用本單元。")
                Else
                    ToolsFun.WebMsgFun.Show(myerr.Message)
                End If
            Else
                If myerr.Number = "208" Then
                    Throw New Exception("會計系統尚未建立本年度所需資料表，請先登錄會計系統建立本年度所需資料表，再重新使用本單元。")
                Else
                    Throw myerr
                End If
            End If
            Return "N"
        Catch ex As Exception
            If MSTranFlag = True Then
                parSqlTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
            Return "N"
        Finally
            If MSTranFlag = True Then
                parSqlTrans.Dispose()
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes this batch's accounting-side voucher data through the DB.BaseSql module, using the
    ''' command, connection and transaction the caller passes.
    ''' </summary>
    Private Sub DelVisaInAcc(Optional ByVal parSqlCm As SqlCommand = Nothing,
                                 Optional ByVal parSqlCn As SqlConnection = Nothing,
                                 Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData(intDefYear, 0, 0, 0, 0, 0, TBCsmBatchNo.ToolTip, parSqlCm, parSqlCn, parSqlTrans)
    End Sub

    ''' <summary>
    ''' Runs the same ChkAccExchNo step as AccPassProcess, but with 0 in place of a renumbered visa
    ''' number and within the caller's transaction.
    ''' </summary>
    Private Sub SaveVisaInAcc(Optional ByVal parSqlCm As SqlCommand = Nothing,
                                  Optional ByVal parSqlCn As SqlConnection = Nothing,
                                  Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        DB.BaseSql.DAT.PayVisaToAccData.ChkAccExchNo(intDefYear, 0, 0, 0, 0, 0, 0, 0, 0, 0, TBCsmBatchNo.ToolTip, Nothing, "1", parSqlCm, parSqlCn, parSqlTrans, 0)
    End Sub

    ''' <summary>回寫actPayVisa(付款憑證媒體檔)-FK_DetailNo憑證與現金內部檔案連結識別碼(單位應付沖現金回收案件), 
    '''並依本張傳票編號最禁編號排序給予編號
    ''' </summary>
    ''' <param name="parCsmNo">現金收入主檔編號</param>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parCn"></param>
    ''' <param name="parTrans"></param>
    ''' <remarks></remarks>
    Private Sub SaveDetailNoInPayVisa(ByVal parAcmYear As Integer, ByVal parCsmNo As Integer,
                                      Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parCn As SqlConnection = Nothing)
        ' The join covers the year plus all ten voucher key columns, so each cashDtl1 row of the
        ' batch updates only its own actPayVisa row; the year and batch number are integers
        ' concatenated into the SQL text.
        Dim strWord As String
        strWord = " Update actPayVisa Set FK_DetailNo = CD1.csmOrderFlag --, FK_VisaNo = CD1.csmNo " & vbCrLf
        strWord = strWord & " From cashDtl1 CD1 Join actPayVisa PV " &
            "On PV.acmYear=CD1.acmYear And PV.acmNo=CD1.acmNo And PV.acvNo=CD1.acvNo " & vbCrLf &
            "               And PV.acmNo1=CD1.acmNo1 And PV.acvNo1=CD1.acvNo1 And PV.acmNo2=CD1.acmNo2 And PV.acvNo2=CD1.acvNo2 " & vbCrLf &
            "               And PV.acpPayYear =CD1.acpPayYear And PV.acpPayNo=CD1.acpPayNo And PV.acvSubNo=CD1.acvSubNo " & vbCrLf &
            "       Where CD1.csmYear=" & parAcmYear & " And csmNo=" & parCsmNo
        ' Reusing the caller's command replaces its previous CommandText and runs the update
        ' inside the caller's transaction.
        parSqlCm.CommandText = strWord
        ToolsFun.MsDbFun.GetDbExec(parSqlCm, parCn, parTrans, -1)
    End Sub

    ''' <summary>回寫actPayVisa(付款憑證媒體檔)-FK_DetailNo憑證與現金內部檔案連結識別碼
    ''' </summary>
    ''' <param name="parSqlCm"></param>
    ''' <param name="parCn"></param>
    ''' <param name="parTrans"></param>
    ''' <remarks>應對合併檔，並依項次(acvOrderFlag)順序決定計一以序號(沖銷與普施資料分開)</remarks>
    Private Sub SetFK_DetailNoOrder(ByVal parAcmYear As Integer,
                                     Optional ByVal parAcmNoPrv As Integer = 0,
                                     Optional ByVal parAcvNo As Integer = 0,
                                     Optional ByVal parAcmNo1 As Integer = 0 _
                                     , Optional ByVal parAcvNo1 As Integer = 0 _
                                     , Optional ByVal parAcmNo2 As Integer = 0 _
                                     , Optional ByVal parAcvNo2 As Integer = 0 _
                                     , Optional ByVal parAcpPayYear As Integer = 0 _
                                     , Optional ByVal parAcpPayNo As Integer = 0 _
                                     , Optional ByVal parAcvSubNo As Integer = 0 _
                                     , Optional ByVal parCsmNo As Integer = 0 _
                                     , Optional ByVal parAcpProdVisaKind As String = Nothing _
                                     , Optional ByVal parSendBgtDepFlag As String = "1" _
                                     , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                     , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                     , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                     , Optional ByRef parNewVisaNo As Integer = 0)
        ' Any exception in this method is rethrown, so AccPassProcess rolls the approval back
        ' and shows the message.
        Try
            Dim dt As DataTable
            ' Reads the batch's voucher rows through the caller's transaction, so uncommitted
            ' changes made earlier in the same approval are visible.
            dt = GetPayVisaDT2(parAcmYear, parAcmNoPrv, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, parAcvSubNo, 0, parCsmNo, parAcpProdVisaKind, parSqlCm, parSqlCn, parSqlTrans)
            Dim pdr As DataRow()
            ' An empty filter returns every row, sorted by plan code, outlay code and word number,
            ' then by the voucher keys; that order decides the numbering.
            pdr = dt.Select("", "acvPlanCode,acvOutlayCode,acmWordNum,acmNo,acvNo ,acpPayNo,acvSubNo")
            Dim dtR As DataTable
            ' Clone copies only the schema, so importing the sorted rows rebuilds the table in
            ' sorted order.
            dtR = dt.Clone

            '重新排序
            For Each dr As DataRow In pdr
                dtR.ImportRow(dr)
            Next

            Dim dtC As DataTable = dtR.Copy

            '給予編號
            Dim ix As Integer = 0
            ' Numbering starts at 1 in sorted order, so three rows receive FK_DetailNo 1, 2 and 3.
            For ix = 0 To dtR.Rows.Count - 1
                dtC.Rows(ix).Item("FK_DetailNo") = ix + 1
            Next

            Dim strWord As String
            strWord = ""
            For ix = 0 To dtC.Rows.Count - 1
                ' 回寫actPayVisa(付款憑證媒體檔)-FK_DetailNo憑證與現金內部檔案連結識別碼
                Dim FK_DetailNO As String = dtC.Rows(ix).Item("FK_DetailNo")
                Dim tcAcmYear As Integer = dtC.Rows(ix).Item("acmYear")
                Dim tcAcmNo As Integer = dtC.Rows(ix).Item("acmNo")
                Dim tcAcpPayYear As Integer = dtC.Rows(ix).Item("acpPayYear")
                Dim tcAcpPayNo As Integer = dtC.Rows(ix).Item("acpPayNo")
                Dim tcAcvNo As Integer = dtC.Rows(ix).Item("acvNo")
                Dim tcAcmNo1 As Integer = dtC.Rows(ix).Item("acmNo1")
                Dim tcAcvNo1 As Integer = dtC.Rows(ix).Item("acvNo1")
                Dim tcAcmNo2 As Integer = dtC.Rows(ix).Item("acmNo2")
                Dim tcAcvNo2 As Integer = dtC.Rows(ix).Item("acvNo2")
                Dim tcAcvSubNo As Integer = dtC.Rows(ix).Item("acvSubNo")
                ' Each row gets its own UPDATE, matched on year and the nine other key columns, so
                ' every actPayVisa row receives the number of its own sorted position.
                strWord = strWord & " Update actPayVisa Set FK_DetailNo = " & FK_DetailNO & vbCrLf
                strWord = strWord & " From actPayVisa PV  where " & vbCrLf _
                    & " PV.acmYear =" & tcAcmYear & vbCrLf _
                    & "and PV.acmNo =" & tcAcmNo & vbCrLf _
                    & "and PV.acpPayYear =" & tcAcpPayYear & vbCrLf _
                    & "and PV.acpPayNo =" & tcAcpPayNo & vbCrLf _
                    & "and PV.acvNo =" & tcAcvNo & vbCrLf _
                    & "and PV.acmNo1 =" & tcAcmNo1 & vbCrLf _
                    & "and PV.acvNo1 =" & tcAcvNo1 & vbCrLf _
                    & "and PV.acmNo2 =" & tcAcmNo2 & vbCrLf _
                    & "and PV.acvNo2 =" & tcAcvNo2 & vbCrLf _
                    & "and PV.acvSubNo =" & tcAcvSubNo & ";"
                strWord = strWord & "       "
                parSqlCm.CommandText = strWord
                ToolsFun.MsDbFun.GetDbExec(parSqlCm, parSqlCn, parSqlTrans, -1)
                ' strWord is emptied after each execution so the next command holds only the next
                ' row's update.
                strWord = ""
            Next
        Catch ex As Exception
            Throw
        Finally
        End Try

    End Sub

End Class
