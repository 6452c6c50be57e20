Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.BaseSql.DAT
    ''' <summary>撥還批次傳票寫入會計系統：會計系統每年度一個傳票明細檔 accVisa&lt;民國年&gt;（該年度未建立時 SQL Server 錯誤 208）</summary>
    Partial Public Class PayVisaToAccData
        ''' <summary>會計系統該年度傳票明細檔名稱</summary>
        Friend Shared Function AccVisaTable(ByVal parYear As Integer) As String
            ' No padding is applied, so year 113 gives accVisa113. Table names cannot be
            ' parameters, so the name is spliced into the SQL.
            Return "accVisa" & parYear
        End Function

        ''' <summary>批次參數（每個命令各用一份）：年度、編號、傳票號、購案付款種類</summary>
        Private Shared Function CsmPara(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                                        Optional ByVal parVisaNo As Integer = 0, Optional ByVal parVisaKind As String = Nothing) As DBBaseTool.ParameterCollection
            Dim para As New DBBaseTool.ParameterCollection
            ' Both callers pass parAcmYear here, so the batch's csmYear is matched against the
            ' accounting year.
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            ' @parVisaNo is added only when positive, and the statements that use it take
            ' ChkAccExchNo's MAX+1 number.
            If parVisaNo > 0 Then para.Add(DBSQLTool.GetSqlParameter("@parVisaNo", parVisaNo, SqlDbType.Int))
            ' This parameter is added under the same non-empty test that appends the
            ' acpProdVisaKind condition in ChkAccExchNo; the two tests must agree.
            If parVisaKind & "" <> "" Then para.Add(DBSQLTool.GetSqlParameter("@parVisaKind", parVisaKind, SqlDbType.VarChar))
            Return para
        End Function

        ''' <summary>刪除本撥還批次(parCsmNo)在會計系統之傳票資料，並清除付款憑證媒體檔之傳票連結(FK_VisaNo)；par2–par6 保留（傳 0 表全部）</summary>
        Public Shared Sub DeleteAccVisaData(ByVal parAcmYear As Integer, ByVal par2 As Integer, ByVal par3 As Integer, ByVal par4 As Integer,
                                            ByVal par5 As Integer, ByVal par6 As Integer, ByVal parCsmNo As Integer,
                                            Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing,
                                            Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            Dim strLines As String = "SELECT PV.FK_VisaNo FROM cashDtl1 CD JOIN actPayVisa PV ON " & BaseFun.VisaKeyJoin("CD", "PV") &
                                     " WHERE CD.csmYear=@parCsmYear AND CD.csmNo=@parCsmNo AND PV.FK_VisaNo IS NOT NULL"
            ' Deletes every accVisa line whose voucher number is linked to a line of this batch.
            ' It must run before the UPDATE below, which clears FK_VisaNo and would leave this
            ' subquery empty.
            DB.Cash.DAT.BaseCash.Cash1Exec("DELETE FROM " & AccVisaTable(parAcmYear) & " WHERE FK_VisaNo IN (" & strLines & ")",
                             CsmPara(parAcmYear, parCsmNo), parSqlCm, parSqlCn, parSqlTrans)
            ' actPayVisa appears unaliased as the outer table of the correlated subquery.
            DB.Cash.DAT.BaseCash.Cash1Exec("UPDATE actPayVisa SET FK_VisaNo=NULL WHERE EXISTS (SELECT 1 FROM cashDtl1 CD WHERE CD.csmYear=@parCsmYear AND CD.csmNo=@parCsmNo AND " &
                             BaseFun.VisaKeyJoin("CD", "actPayVisa") & ")", CsmPara(parAcmYear, parCsmNo), parSqlCm, parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>審核後將本撥還批次未退回之明細寫成會計系統一張傳票：取該年度新傳票號(parNewVisaNo 傳回)，
        ''' 回寫付款憑證媒體檔 FK_VisaNo，並依 FK_DetailNo 寫入傳票明細；parSendBgtDepFlag "1" 時帶預算單位別名</summary>
        Public Shared Sub ChkAccExchNo(ByVal parAcmYear As Integer, Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parAcvNo As Integer = 0,
                                       Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcvNo1 As Integer = 0,
                                       Optional ByVal parAcmNo2 As Integer = 0, Optional ByVal parAcvNo2 As Integer = 0,
                                       Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0,
                                       Optional ByVal parAcvSubNo As Integer = 0, Optional ByVal parCsmNo As Integer = 0,
                                       Optional ByVal parAcpProdVisaKind As String = Nothing, Optional ByVal parSendBgtDepFlag As String = "1",
                                       Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing,
                                       Optional ByVal parSqlTrans As SqlTransaction = Nothing, Optional ByRef parNewVisaNo As Integer = 0)
            Dim strTable As String = AccVisaTable(parAcmYear)
            ' When only a command is given, its connection and transaction are taken, so the MAX
            ' query joins the same transaction as the writes.
            If parSqlCn Is Nothing AndAlso parSqlCm IsNot Nothing Then parSqlCn = parSqlCm.Connection : parSqlTrans = parSqlCm.Transaction
            '新傳票號
            parNewVisaNo = CInt(DBSQLTool.GetDBTable("SELECT ISNULL(MAX(FK_VisaNo),0)+1 FROM " & strTable, Nothing, parSqlCn, parSqlTrans).Rows(0)(0))

            '本批次未退回之明細（可限定購案付款種類）
            Dim strWhere As String = " WHERE CD.csmYear=@parCsmYear AND CD.csmNo=@parCsmNo AND ISNULL(CD.csmPassFlag,'1')<>'0'"
            ' A NULL csmPassFlag counts as passed, so only lines marked '0' are excluded; a NULL
            ' acpProdVisaKind compares as '0'.
            If parAcpProdVisaKind & "" <> "" Then strWhere &= " AND ISNULL(P.acpProdVisaKind,'0')=@parVisaKind"
            ' actPay is reached through acmNoPrv when it is nonzero, else through acmNo: acmNoPrv
            ' 12 looks up 12, while acmNoPrv 0 or NULL looks up acmNo.
            Dim strFrom As String = " FROM cashDtl1 CD JOIN actPayVisa PV ON " & BaseFun.VisaKeyJoin("CD", "PV") &
                " JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(NULLIF(PV.acmNoPrv,0),PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo"

            ' Stamps the new number on each qualifying actPayVisa row, overwriting any earlier
            ' FK_VisaNo. DeleteAccVisaData finds the accounting lines through this link.
            DB.Cash.DAT.BaseCash.Cash1Exec("UPDATE actPayVisa SET FK_VisaNo=@parVisaNo WHERE EXISTS (SELECT 1" & strFrom & strWhere &
                             " AND " & BaseFun.VisaKeyJoin("PV", "actPayVisa") & ")",
                             CsmPara(parAcmYear, parCsmNo, parNewVisaNo, parAcpProdVisaKind), parSqlCm, parSqlCn, parSqlTrans)

            Dim sb As New Text.StringBuilder
            sb.AppendLine("INSERT INTO " & strTable & " (FK_VisaNo, FK_DetailNo, F_VouKind, F_TopSubject, F_DetailSubject, F_ApplyMoney, F_IsPass, F_PassMoney, F_PassDate, F_Memo, F_Payee, F_Worker, F_DepanNo)")
            ' FK_DetailNo falls back to acvSubNo*100+acpPayNo (sub 2, payment 5 gives 205).
            ' F_TopSubject is the department alias only when the flag is "1".
            sb.AppendLine(" SELECT @parVisaNo, ISNULL(PV.FK_DetailNo, PV.acvSubNo*100+PV.acpPayNo), 1, " & IIf(parSendBgtDepFlag = "1", "BD.dptAliasNo", "NULL") & ",")
            sb.AppendLine(" (CASE WHEN ISNULL(PV.acvPrePayFlag,'0')='1' THEN '0-1154.1-' ELSE '0-5.1.' END) + SUBSTRING(PV.acvPlanCode,5,2) + ISNULL('.3-'+NULLIF(PV.acvOutlayCode,''),''),")
            '審核欄位、受款人、批號同頁面 GetPayVisaDT2：未審核之付款為 0 元、空白日期；差旅費受款人取 acmPayName 最後一個 _ 之後；批號為種類碼(0→9)+動支批號
            sb.AppendLine(" PV.acvMoney, P.acpPassFlag, CASE WHEN ISNULL(P.acpPassFlag,'0')='0' THEN 0 ELSE PV.acvMoney END,")
            ' Style 111 gives yyyy/mm/dd, the same width as the placeholder. The memo falls back
            ' from the line to the payment and then to the main record.
            sb.AppendLine(" CASE WHEN ISNULL(P.acpPassFlag,'0')='0' THEN '    /  /  ' ELSE CONVERT(varchar(10), P.acpMarkDate, 111) END, LEFT(ISNULL(PV.acvMemo,ISNULL(P.acpMemo,M.acmMemo)),120),")
            ' For Trl1, A_B_C gives C, and a name with no underscore gives an empty payee. Other
            ' kinds take actMain2, then actMain1, then actMain.
            sb.AppendLine(" CASE WHEN M.acmKidNum='Trl1' THEN REVERSE(SUBSTRING(ISNULL(REVERSE(M.acmPayName),''),0,CHARINDEX('_',ISNULL(REVERSE(M.acmPayName),''),0))) ELSE ISNULL(M2.acmPayName,ISNULL(M1.acmPayName,M.acmPayName)) END,")
            ' The scalar subquery gives NULL when there is no phase-1 cashOrderNo row, and fails
            ' when there is more than one.
            sb.AppendLine(" M.acmWorkUserNo, (SELECT CASE O.cskKind WHEN '0' THEN '9' WHEN '1' THEN '1' WHEN '2' THEN '2' ELSE '3' END + O.cnOrderBatchNo FROM cashOrderNo O WHERE O.cnYear=CD.csmYear AND O.csmNo=CD.csmNo AND O.cnPhase='1')")
            sb.AppendLine(strFrom)
            sb.AppendLine(" JOIN actMain M ON M.acmYear=P.acmYear AND M.acmNo=P.acmNo")
            sb.AppendLine(" LEFT JOIN actMain1 M1 ON M1.acmYear=P.acmYear AND M1.acmNo=P.acmNo AND M1.acmNo1=PV.acmNo1")
            sb.AppendLine(" LEFT JOIN actMain2 M2 ON M2.acmYear=P.acmYear AND M2.acmNo=P.acmNo AND M2.acmNo1=PV.acmNo1 AND M2.acmNo2=PV.acmNo2")
            ' When no department matches, the left join leaves F_TopSubject NULL, but the line is
            ' still inserted.
            sb.AppendLine(" LEFT JOIN codDepartName BD ON BD.dptCode=ISNULL(PV.acvBgtDepCode,ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo))")
            ' The same filter and parameter values as the stamping UPDATE above.
            sb.AppendLine(strWhere)
            DB.Cash.DAT.BaseCash.Cash1Exec(sb.ToString, CsmPara(parAcmYear, parCsmNo, parNewVisaNo, parAcpProdVisaKind), parSqlCm, parSqlCn, parSqlTrans)
        End Sub
    End Class
End Namespace
