Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class cashPayNameList
        ''' <summary>
        ''' 領用批次之受款人清單（供 Email 連結檢視）：年度、批號（csmBatchNo，或不含年度之序號）、
        ''' 建立時間起迄（含；空白或非時間不限）與付款代碼（空白不限）。
        ''' </summary>
        Public Shared Function GetCashPayNameListDT(ByVal parCsmYear As Integer, ByVal parCsmBatchNo As String, ByVal parCreatSDTime As String,
                                                    ByVal parCreatEDTime As String, ByVal parPayCode As String,
                                                    Optional ByVal par6 As String = Nothing, Optional ByVal par7 As String = Nothing,
                                                    Optional ByVal par8 As String = Nothing) As DataTable
            Dim objPar As New DBBaseTool.ParameterCollection
            ' Create time falls back to the header's csmCreateTime when the list row has none. The
            ' time filters below use the same fallback expression.
            Dim strSql As String = "SELECT L.csmYear, H.csmBatchNo, L.csmNo, L.cplSeq, L.cplPayCode, L.cplPayName, L.cplMoney, ISNULL(L.cplCreateTime, H.csmCreateTime) AS cplCreateTime" &
                " FROM cashPayNameList L JOIN cashPayName H ON H.csmYear=L.csmYear AND H.csmMainNo=L.csmMainNo" &
                " WHERE L.csmYear=@parCsmYear AND (H.csmBatchNo=@parCsmBatchNo OR H.csmBatchNo=@parYearBatchNo)"
            objPar.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.Int))
            objPar.Add(DBSQLTool.GetSqlParameter("@parCsmBatchNo", parCsmBatchNo & "", SqlDbType.VarChar))
            ' The batch can be given with or without the year prefix. The year is padded to three
            ' digits and prepended, so year 113 with batch '12' also matches csmBatchNo '11312'; a
            ' year below 100 is zero-padded, so 5 becomes '005'.
            objPar.Add(DBSQLTool.GetSqlParameter("@parYearBatchNo", parCsmYear.ToString("000") & parCsmBatchNo, SqlDbType.VarChar))
            Dim dteTime As Date
            ' Both bounds are parsed with the invariant culture and are inclusive, and text that
            ' does not parse adds no bound. A date without a time means midnight, so such an end
            ' value excludes later times on that day.
            If Date.TryParse(parCreatSDTime & "", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dteTime) Then
                strSql &= " AND ISNULL(L.cplCreateTime, H.csmCreateTime)>=@parSDTime"
                objPar.Add(DBSQLTool.GetSqlParameter("@parSDTime", dteTime, SqlDbType.DateTime))
            End If
            If Date.TryParse(parCreatEDTime & "", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dteTime) Then
                strSql &= " AND ISNULL(L.cplCreateTime, H.csmCreateTime)<=@parEDTime"
                objPar.Add(DBSQLTool.GetSqlParameter("@parEDTime", dteTime, SqlDbType.DateTime))
            End If
            ' Appending "" lets a Nothing code act like an empty one, so neither adds a filter.
            If parPayCode & "" <> "" Then
                strSql &= " AND L.cplPayCode=@parPayCode"
                objPar.Add(DBSQLTool.GetSqlParameter("@parPayCode", parPayCode, SqlDbType.VarChar))
            End If
            Return DBSQLTool.GetDBTable(strSql & " ORDER BY L.csmMainNo, L.cplSeq", objPar, Nothing, Nothing)
        End Function
    End Class
End Namespace
