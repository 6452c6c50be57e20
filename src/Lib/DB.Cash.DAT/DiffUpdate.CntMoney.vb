Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class DiffUpdate
        ''' <summary>依明細重算主檔筆數及金額（parFlag "1"：cashMain1/cashDtl1，否則 CashMain/cashDtl），傳回 CNT、totalMoney</summary>
        Public Shared Function UpdateCashCntMoneyDT(ByVal parCsmYear As Integer, ByVal parCsmNo As String, Optional ByVal parFlag As String = "",
                                                    Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing,
                                                    Optional ByVal parSqlTrans As SqlTransaction = Nothing) As DataTable
            ' Only the exact string "1" selects the suffixed tables; the default "" and any other
            ' value use CashMain and cashDtl.
            Dim strMain As String = If(parFlag = "1", "cashMain1", "CashMain")
            Dim strDtl As String = If(parFlag = "1", "cashDtl1", "cashDtl")
            ' blnOwn decides who finishes the work. When it is True, this method commits the
            ' transaction and disposes the connection itself; when it is False, both stay with the
            ' caller.
            Dim blnOwn As Boolean = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn)
            Try
                Dim para As New DBBaseTool.ParameterCollection
                para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.Int))
                para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", CInt(Val(parCsmNo)), SqlDbType.Int))
                ' The LEFT JOIN keeps detail rows without a visa match: they are counted but add
                ' nothing. Three details, two of which match amounts 100 and 250, give CNT 3 and
                ' totalMoney 350.
                Dim dt As DataTable = DBSQLTool.GetDBTable("SELECT COUNT(*) AS CNT, ISNULL(SUM(V.acvMoney),0) AS totalMoney FROM " & strDtl & " D" &
                    " LEFT JOIN actPayVisa V ON " & DB.BaseSql.DAT.BaseFun.VisaKeyJoin("D", "V") &
                    " WHERE D.csmYear=@parCsmYear AND D.csmNo=@parCsmNo", para, parSqlCn, parSqlTrans)
                ' A fresh collection is built for the UPDATE instead of reusing the one already
                ' passed to the query.
                para = New DBBaseTool.ParameterCollection
                para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.Int))
                para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", CInt(Val(parCsmNo)), SqlDbType.Int))
                para.Add(DBSQLTool.GetSqlParameter("@parCnt", dt.Rows(0)("CNT"), SqlDbType.Int))
                para.Add(DBSQLTool.GetSqlParameter("@parMoney", dt.Rows(0)("totalMoney"), SqlDbType.Decimal))
                DBSQLTool.GetDBExec("UPDATE " & strMain & " SET csmCnt=@parCnt, csmMoney=@parMoney WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", para, parSqlCn, parSqlTrans)
                ' The commit is reached only when both statements succeed; on an exception the
                ' Finally block disposes an owned connection without committing.
                If blnOwn Then parSqlTrans.Commit()
                ' The returned table carries the same count and total that were just written to
                ' the main record.
                Return dt
            Finally
                If blnOwn Then parSqlCn.Dispose()
            End Try
        End Function
    End Class
End Namespace
