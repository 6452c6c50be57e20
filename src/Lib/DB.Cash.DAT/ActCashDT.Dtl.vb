Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class ActCashDT
        ''' <summary>
        ''' 付款憑證明細（actPayVisa + actPay P + actMain M）與批次明細檔（cashDtl／cashDtl1）之對照。
        ''' parStatus：1＝本批（parCsmNo=0 為該年度所有批）之明細；2＝尚未入批之明細（該年度傳票，未在明細檔，acpGroupNo 空白）；3＝本批明細＋尚未入批之明細。
        ''' 已在本批者 OrderFlag='1'，其餘 '0'；IsReturn='1' 表示已做撥還（已在 cashDtl1）。
        ''' parPassFlag="1"：未入批者僅列會計審核通過（acpPassFlag='1'）者。
        ''' parPhase="1"（撥還）：以 cashDtl1 判斷入批。parWhereTxt 可用別名 P（actPay）、M（actMain）、PV（actPayVisa）。
        ''' parUnitFilter、parDepList：逗號分隔之單位／部門代碼；parAcmNo≠0 限該傳票；
        ''' parKindList：未入批者限以引號括住之傳票種類清單（'Taxi','Trl1'）之 acmKidNum，未加引號者為付款種類（acpProdVisaKind）；
        ''' parCrCode：未入批者限受款人（actPay.acpPayName = cashRoster.crName）。
        ''' </summary>
        Public Shared Function GetCashDtlDT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parStatus As String,
                                            ByVal parPassFlag As String, ByVal parDtlTable As String,
                                            Optional ByVal parShowMode As String = Nothing, Optional ByVal parWhereTxt As String = Nothing,
                                            Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parUnitFilter As String = Nothing,
                                            Optional ByVal parDepList As String = Nothing, Optional ByVal parCsmKind As String = Nothing,
                                            Optional ByVal parAcmNo As Integer = 0, Optional ByVal parPhase As String = "0",
                                            Optional ByVal parCrCode As String = Nothing, Optional ByVal parCsCode As String = Nothing,
                                            Optional ByVal parSortFlag As Boolean = False, Optional ByVal parKindList As String = Nothing) As DataTable
            ' Phase "1" forces cashDtl1 whatever parDtlTable says. Otherwise the name is compared
            ' case-insensitively, so "CashDtl1" also picks cashDtl1, and anything else, including
            ' Nothing, picks cashDtl.
            Dim strTable As String = IIf(parPhase & "" = "1" OrElse LCase(parDtlTable & "") = "cashdtl1", "cashDtl1", "cashDtl")
            Return GetDtlTable(strTable, parCsmYear, parCsmNo, parStatus & "", parPassFlag & "" = "1", parWhereTxt, parOrderTxt,
                               parUnitFilter, parDepList, parAcmNo, parKindList, parCrCode)
        End Function

        ''' <summary>
        ''' 撥還明細（cashDtl1）：同 GetCashDtlDT，另帶各明細之審核欄位（csmPassFlag、csmReturnFlag、csmRejectCause…）。
        ''' parPassFlag="1"：未入批者僅列會計審核通過者；未入批者另限 parUser 經辦（acmWorkUserNo，「只列本人」）、
        ''' 受款人在 parCsmKind 種類、parCsCode 類別之收款人名冊；parDetailPass（明細審核）只列本批明細。
        ''' </summary>
        Public Shared Function GetCashDtl1DT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parStatus As String,
                                             ByVal parPassFlag As String, Optional ByVal par5 As String = Nothing,
                                             Optional ByVal par6 As String = Nothing, Optional ByVal par7 As String = Nothing,
                                             Optional ByVal parModFlag As String = Nothing, Optional ByVal parUser As String = Nothing,
                                             Optional ByVal parCskStatus As String = Nothing, Optional ByVal par11 As String = Nothing,
                                             Optional ByVal parCrCode As String = Nothing, Optional ByVal parDetailPass As Boolean = False,
                                             Optional ByVal par14 As String = Nothing, Optional ByVal parSortFlag As Boolean = False,
                                             Optional ByVal par16 As String = Nothing, Optional ByVal parCsmKind As String = Nothing,
                                             Optional ByVal parCsCode As String = Nothing, Optional ByVal par19 As String = Nothing) As DataTable
            ' parDetailPass overrides parStatus with "1", so only rows already in the batch come
            ' back. The where, order, unit and voucher filters are all off on this path.
            Return GetDtlTable("cashDtl1", parCsmYear, parCsmNo, IIf(parDetailPass, "1", parStatus & ""), parPassFlag & "" = "1", Nothing, Nothing,
                               Nothing, Nothing, 0, Nothing, parCrCode, parUser, parCsmKind, parCsCode)
        End Function

        ''' <summary>
        ''' Builds one SELECT over actPayVisa joined to actPay and actMain, left-joins parTable for
        ''' this year's batch, and lets parStatus choose batch rows, free rows or both. Free-only
        ''' filters sit inside one parenthesised predicate, while the voucher, unit, department and
        ''' caller filters apply to every row. A ROC-date column is added after the query.
        ''' </summary>
        Private Shared Function GetDtlTable(ByVal parTable As String, ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                                            ByVal parStatus As String, ByVal parPassOnly As Boolean, ByVal parWhereTxt As String,
                                            ByVal parOrderTxt As String, ByVal parUnitFilter As String, ByVal parDepList As String,
                                            ByVal parAcmNo As Integer, ByVal parKindList As String, ByVal parCrCode As String,
                                            Optional ByVal parUser As String = Nothing, Optional ByVal parCsmKind As String = Nothing,
                                            Optional ByVal parCsCode As String = Nothing) As DataTable
            ' Parameters are added as their clauses are appended. The free predicate's NOT EXISTS
            ' scans parTable across every year and batch, so a line in any other batch is never
            ' free; the detail join further down only sees this year's batch.
            Dim objPar As New DBBaseTool.ParameterCollection
            '未入批：不在明細檔、未開傳票（acpGroupNo 空白）之該年度傳票；種類清單、經辦、名冊只限未入批者
            Dim strFree As String = "(P.acmYear=@parCsmYear AND ISNULL(P.acpGroupNo,'')='' AND NOT EXISTS (SELECT 1 FROM " & parTable & " F WHERE " & DB.BaseSql.DAT.BaseFun.VisaKeyJoin("F", "PV") & ")" &
                                    IIf(parPassOnly, " AND ISNULL(P.acpPassFlag,'0')='1'", "") &
                                    IIf(parCrCode & "" <> "", " AND P.acpPayName IN (SELECT crName FROM cashRoster WHERE crCode=@parCrCode)", "")
            ' A list beginning with a quote becomes acmKidNum values, e.g. 'Taxi','Trl1' gives IN
            ' (@parKind0,@parKind1). Any other non-empty text is a single acpProdVisaKind code,
            ' with NULL read as '0'.
            If (parKindList & "").Trim.StartsWith("'") Then
                strFree &= " AND M.acmKidNum" & InList(parKindList, "parKind", objPar)
            ElseIf parKindList & "" <> "" Then
                strFree &= " AND ISNULL(P.acpProdVisaKind,'0')=@parVisaKind"
                objPar.Add(DBSQLTool.GetSqlParameter("@parVisaKind", parKindList, SqlDbType.VarChar))
            End If
            If parUser & "" <> "" Then
                strFree &= " AND M.acmWorkUserNo=@parUser"
                objPar.Add(DBSQLTool.GetSqlParameter("@parUser", parUser, SqlDbType.NVarChar))
            End If
            ' Either roster field alone, or both together, restricts the payee to cashRoster
            ' names. The 1=1 lets each optional condition start with AND, and both parameters are
            ' added in every case.
            If parCsmKind & "" <> "" OrElse parCsCode & "" <> "" Then
                strFree &= " AND P.acpPayName IN (SELECT crName FROM cashRoster WHERE 1=1" & IIf(parCsmKind & "" <> "", " AND cskKind=@parRosterKind", "") & IIf(parCsCode & "" <> "", " AND csCode=@parRosterCs", "") & ")"
                objPar.Add(DBSQLTool.GetSqlParameter("@parRosterKind", parCsmKind & "", SqlDbType.VarChar))
                objPar.Add(DBSQLTool.GetSqlParameter("@parRosterCs", parCsCode & "", SqlDbType.VarChar))
            End If
            ' Closes the free group, so when status "3" ORs it with batch rows, none of the
            ' free-only filters touch rows already in the batch.
            strFree &= ")"
            Dim sb As New Text.StringBuilder
            sb.AppendLine("SELECT PV.acmYear, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo,")
            ' For cashDtl1 the review columns come from the detail row. For cashDtl, constants
            ' stand in for acpPayNo1, acvSubNo1 and csmReturnFlag; the pass flags and reject
            ' causes exist only for cashDtl1.
            sb.AppendLine(" ISNULL(PV.acmNoPrv,0) AS acmNoPrv, " & IIf(parTable = "cashDtl1", "ISNULL(D.acpPayNo1,0) AS acpPayNo1, ISNULL(D.acvSubNo1,0) AS acvSubNo1, ISNULL(D.csmReturnFlag,'0') AS csmReturnFlag," &
                " D.csmPassFlag, D.csmUnitPassFlag, D.csmRejectCause, D.csmUnitRejectCause, ISNULL(D.csmUnitReturnFlag,'0') AS csmUnitReturnFlag,", "0 AS acpPayNo1, 0 AS acvSubNo1, '0' AS csmReturnFlag,"))
            sb.AppendLine(" M.acmWordNum, M.acmKidNum, CASE M.acmKidNum WHEN 'Taxi' THEN N'計程車費' WHEN 'Trl1' THEN N'差旅費' WHEN 'Study' THEN N'進修費' WHEN 'Fee1' THEN N'一般費用' WHEN 'Fee2' THEN N'一般費用' ELSE M.acmKidNum END AS KidName,")
            sb.AppendLine(" M.acmMemo, P.acpMarkDate, WD.dptName AS empDepName, M.acmWorkUserNo AS empNum, ISNULL(P.acpPayName, M.acmPayName) AS payName,")
            ' acvPassMoney repeats acvMoney, and plnPlanName and oulOutlayName carry the raw plan
            ' and outlay codes, with NULL turned into ''.
            sb.AppendLine(" PV.acvMoney, PV.acvMoney AS acvPassMoney, PV.acvPlanCode AS plnPlanCode, ISNULL(PV.acvPlanCode,'') AS plnPlanName, ISNULL(PV.acvOutlayCode,'') AS oulOutlayName,")
            sb.AppendLine(" ISNULL(PV.acvBgtDepCode, M.acmBgtUnitNo) AS UnitNo, ISNULL(P.acpGroupNo,'') AS acpGroupNo, PV.FK_DetailNo, PV.FK_VisaNo, D.csmYear, D.csmNo,")
            ' OrderFlag and tmp both record whether the detail join found a batch row: '1'/1 for
            ' batch rows and '0'/0 for free ones.
            sb.AppendLine(" CASE WHEN D.csmNo IS NULL THEN '0' ELSE '1' END AS OrderFlag, CASE WHEN D.csmNo IS NULL THEN 0 ELSE 1 END AS tmp,")
            ' IsReturn always checks cashDtl1 across all batches, whatever parTable is, so a
            ' cashDtl listing also shows which lines are in a return batch.
            sb.AppendLine(" CASE WHEN EXISTS (SELECT 1 FROM cashDtl1 R WHERE " & DB.BaseSql.DAT.BaseFun.VisaKeyJoin("R", "PV") & ") THEN '1' ELSE '0' END AS IsReturn")
            sb.AppendLine(" FROM actPayVisa PV")
            sb.AppendLine(" JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(NULLIF(PV.acmNoPrv,0),PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo")
            sb.AppendLine(" JOIN actMain M ON M.acmYear=P.acmYear AND M.acmNo=P.acmNo")
            sb.AppendLine(" LEFT JOIN codDepartName WD ON WD.dptCode=M.acmWorkUnitNo")
            ' Year and batch sit in the ON clause, so unmatched lines survive with D NULL for the
            ' free test. With parCsmNo 0 the batch condition is dropped, and a line in any batch
            ' of the year counts as a batch row.
            sb.AppendLine(" LEFT JOIN " & parTable & " D ON " & DB.BaseSql.DAT.BaseFun.VisaKeyJoin("D", "PV") & " AND D.csmYear=@parCsmYear" & IIf(parCsmNo <> 0, " AND D.csmNo=@parCsmNo", ""))
            ' Status "2" returns free rows only and "3" returns batch plus free rows; any other
            ' value, including "1" and "", returns batch rows only.
            Select Case parStatus
                Case "2" : sb.AppendLine(" WHERE " & strFree)
                Case "3" : sb.AppendLine(" WHERE (D.csmNo IS NOT NULL OR " & strFree & ")")
                Case Else : sb.AppendLine(" WHERE D.csmNo IS NOT NULL")
            End Select
            objPar.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.Int))
            objPar.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            ' @parCrCode is needed only where the free predicate is in the SQL, and status "1"
            ' leaves it out.
            If parCrCode & "" <> "" AndAlso parStatus <> "1" Then objPar.Add(DBSQLTool.GetSqlParameter("@parCrCode", parCrCode, SqlDbType.VarChar))
            ' Filters on the resolved actPay voucher number, for batch and free rows alike.
            If parAcmNo <> 0 Then
                sb.AppendLine(" AND P.acmNo=@parAcmNo")
                objPar.Add(DBSQLTool.GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
            End If
            If parUnitFilter & "" <> "" Then
                ' Matches either the budget unit (the line's override, else the main record's) or
                ' the work unit. Distinct prefixes keep the two parameter sets apart, e.g. A01,B02
                ' gives @parUnit0,@parUnit1 and @parUnitW0,@parUnitW1.
                sb.AppendLine(" AND (ISNULL(PV.acvBgtDepCode, M.acmBgtUnitNo)" & InList(parUnitFilter, "parUnit", objPar) & " OR M.acmWorkUnitNo" & InList(parUnitFilter, "parUnitW", objPar) & ")")
            End If
            If parDepList & "" <> "" Then sb.AppendLine(" AND M.acmWorkUnitNo" & InList(parDepList, "parDep", objPar))
            ' Caller text is appended verbatim after the WHERE chain, so it must begin with a
            ' connective such as AND; Nothing adds an empty line.
            sb.AppendLine(parWhereTxt & "")
            ' A non-empty parOrderTxt replaces the default ordering entirely, so it has to carry
            ' its own ORDER BY.
            sb.AppendLine(IIf(parOrderTxt & "" = "", " ORDER BY PV.acmYear, M.acmWordNum, PV.acmNo, PV.acvNo, PV.acpPayNo, PV.acvSubNo", parOrderTxt))

            Dim dt As DataTable = DBSQLTool.GetDBTable(sb.ToString, objPar, Nothing, Nothing)
            '報銷日期（民國）
            dt.Columns.Add("acpMarkDateTW")
            ' A NULL mark date concatenates to "" and so yields ""; otherwise 2024-03-05 becomes
            ' 113/03/05, with the text parsed back in the current culture.
            For Each dr As DataRow In dt.Rows
                dr("acpMarkDateTW") = DB.Base.BIZ.BaseBiz.WDateToCDate(dr("acpMarkDate") & "")
            Next
            Return dt
        End Function

        ''' <summary>逗號分隔清單（可含引號）轉為參數化之 " IN (@p0,@p1…)"；空清單為 " IN ('')"</summary>
        Private Shared Function InList(ByVal parList As String, ByVal parName As String, ByVal objPar As DBBaseTool.ParameterCollection) As String
            Dim strIn As String = ""
            Dim intX As Integer = 0
            ' Items are split on commas only. Surrounding spaces and single quotes are stripped,
            ' so 'Taxi', 'Trl1' yields Taxi and Trl1.
            For Each strItem As String In Split(parList, ",")
                strItem = Trim(strItem).Trim("'"c)
                ' Blank items are skipped and intX counts only the kept ones, so A, ,B gives
                ' @parDep0,@parDep1 with no gap. Using the same parName twice in one query would
                ' produce clashing names.
                If strItem <> "" Then
                    strIn &= IIf(strIn = "", "", ",") & "@" & parName & intX
                    objPar.Add(DBSQLTool.GetSqlParameter("@" & parName & intX, strItem, SqlDbType.VarChar))
                    intX += 1
                End If
            Next
            ' A list with no usable item, such as ",", gives IN (''), which matches only empty
            ' strings rather than dropping the filter.
            Return " IN (" & IIf(strIn = "", "''", strIn) & ")"
        End Function
    End Class
End Namespace
