Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class ActCashDT
        ''' <summary>領用主檔清單（CashMain M，動支單號 O）；parCsCode 為以逗號分隔之帶引號類別清單，parWhereTxt 附加於條件後</summary>
        Public Shared Function GetCashMainDT(ByVal parCsmYear As Integer, Optional ByVal parCsmNo As Integer = 0, Optional ByVal parCsmDate As String = Nothing, Optional ByVal parCsmMemo As String = Nothing,
                                             Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing,
                                             Optional ByVal parCsmMonth As String = Nothing, Optional ByVal parCreateUser As String = Nothing, Optional ByVal parUnitNo As String = Nothing,
                                             Optional ByVal parCsCode As String = Nothing, Optional ByVal parCsmKind As String = Nothing) As DataTable
            ' Each optional filter below appends its SQL clause and adds its matching parameter in
            ' the same step, so strSql and para must stay in step. A clause added without its
            ' parameter fails when the query runs.
            Dim para As New DBBaseTool.ParameterCollection
            ' Only the phase '0' order row is joined. BatchNo therefore takes that order's batch
            ' number, and falls back to the main record's own batch number when no such row
            ' exists. MTH is the start date's month, or the creation date's month when the start
            ' date is NULL.
            Dim strSql As String = "SELECT M.csmYear, M.csmNo, M.csmKind, M.csCode, M.crCode, S.csName, R.crName, M.csmSDate, M.csmEDate, M.csmMemo, M.csmCnt, M.csmMoney," &
                " M.csmBatchNo, ISNULL(O.cnOrderBatchNo, M.csmBatchNo) AS BatchNo, M.csmPayDate, M.csmCreateUser, datepart(month, ISNULL(M.csmSDate, M.csmCreateDate)) AS MTH" &
                " FROM CashMain M LEFT JOIN cashOrderNo O ON O.cnYear=M.csmYear AND O.csmNo=M.csmNo AND O.cnPhase='0'" &
                " LEFT JOIN cashSort S ON S.csCode=M.csCode LEFT JOIN cashRoster R ON R.crCode=M.crCode" &
                " WHERE M.csmYear=@parCsmYear"
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.Int))
            ' Zero or a negative number leaves the query covering the whole year.
            If parCsmNo > 0 Then
                strSql &= " AND M.csmNo=@parCsmNo"
                para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            End If
            ' Appending "" turns Nothing into an empty string before Val. "03" gives 3 and filters
            ' month 3, while "" or text that Val reads as 0 adds no filter.
            If Val(parCsmMonth & "") > 0 Then
                ' This uses the same month expression as the MTH column, so the filter and the
                ' returned month always agree.
                strSql &= " AND datepart(month, ISNULL(M.csmSDate, M.csmCreateDate))=@parMonth"
                para.Add(DBSQLTool.GetSqlParameter("@parMonth", CInt(Val(parCsmMonth)), SqlDbType.Int))
            End If
            If Not String.IsNullOrEmpty(parCreateUser) Then
                strSql &= " AND M.csmCreateUser=@parCreateUser"
                para.Add(DBSQLTool.GetSqlParameter("@parCreateUser", parCreateUser, SqlDbType.NVarChar))
            End If
            If Not String.IsNullOrEmpty(parCsmKind) Then
                strSql &= " AND M.csmKind=@parCsmKind"
                para.Add(DBSQLTool.GetSqlParameter("@parCsmKind", parCsmKind, SqlDbType.VarChar))
            End If
            If parCsmMemo & "" <> "" Then
                strSql &= " AND M.csmMemo LIKE @parMemo"
                ' The memo is wrapped in % on both sides, so it matches anywhere in csmMemo. Any %
                ' or _ inside the caller's text also acts as a LIKE wildcard.
                para.Add(DBSQLTool.GetSqlParameter("@parMemo", "%" & parCsmMemo & "%", SqlDbType.NVarChar))
            End If
            '類別清單：'A','B' 逐一成參數
            If parCsCode & "" <> "" Then strSql &= " AND M.csCode" & InList(parCsCode, "parCs", para)
            ' parWhereTxt is placed straight after the last condition, so it must begin with "
            ' AND"; Nothing adds nothing. Without an order text the rows come back sorted by
            ' csmNo.
            strSql &= parWhereTxt & " ORDER BY " & If(String.IsNullOrEmpty(parOrderTxt), "M.csmNo", parOrderTxt)
            Return DBSQLTool.GetDBTable(strSql, para, Nothing, Nothing)
        End Function
    End Class
End Namespace
