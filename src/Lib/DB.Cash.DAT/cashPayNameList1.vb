Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class cashPayNameList1
        ''' <summary>撥還批次之付款名單序號（csmMainNo）；無則傳回 0</summary>
        Public Shared Function SelectCsmMainNoVal(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                                                  Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As Integer
            ' One aggregate row always comes back, and its value is 0 when no header exists for
            ' the batch.
            Dim dt As DataTable = DBSQLTool.GetDBTable("SELECT ISNULL(MAX(csmMainNo),0) FROM cashPayName1 WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo",
                                                       KeyPara(parCsmYear, parCsmNo), parSqlCn, parSqlTrans)
            Return CInt(dt.Rows(0)(0))
        End Function

        ''' <summary>依撥還明細重建付款名單：表頭 cashPayName1（無則新增）及每位受款人一筆 cashPayNameList1（入帳帳戶取自 cashPayeeBank），並記下批次之付款名單種類</summary>
        Public Shared Sub AutoInsertCashPayNameList1DT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmMainNo As Integer,
                                                       ByVal parPayNameKind As String,
                                                       Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            ' A blank or Nothing kind becomes '0'. The same value goes both to the list rows'
            ' payCode and to cashMain1.
            Dim strKind As String = IIf(parPayNameKind & "" = "", "0", parPayNameKind)
            ' Old list rows are removed by csmNo, whatever csmMainNo they were under, so the
            ' rebuild starts from an empty list for the batch.
            DBSQLTool.GetDBExec("DELETE FROM cashPayNameList1 WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", KeyPara(parCsmYear, parCsmNo), parSqlCn, parSqlTrans)
            ' The header is added only when no row with this csmYear and csmMainNo exists, so a
            ' rebuild keeps the original header and its csmCreateTime. csmBatchNo is null when
            ' cashMain1 has no matching batch.
            DBSQLTool.GetDBExec("INSERT INTO cashPayName1 (csmYear, csmMainNo, csmNo, csmBatchNo, csmCreateTime) SELECT @parCsmYear, @parCsmMainNo, @parCsmNo," &
                                " (SELECT csmBatchNo FROM cashMain1 WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo), GETDATE() WHERE NOT EXISTS" &
                                " (SELECT 1 FROM cashPayName1 WHERE csmYear=@parCsmYear AND csmMainNo=@parCsmMainNo)", KeyPara(parCsmYear, parCsmNo, parCsmMainNo), parSqlCn, parSqlTrans)
            ' cplSeq comes from ROW_NUMBER in payee-name order. The payee name falls back to
            ' actMain's acmPayName when actPay has none, and the bank fields come from
            ' cashPayeeBank by name, or null when there is no match. actPay is found through
            ' acmNoPrv when it is nonzero and through acmNo otherwise, because NULLIF turns 0 into
            ' null: acmNoPrv 5 with acmNo 7 uses 5, and acmNoPrv 0 uses 7. Details without a
            ' matching actPayVisa row are dropped by the inner join.
            DBSQLTool.GetDBExec("INSERT INTO cashPayNameList1 (csmYear, csmMainNo, cplSeq, csmNo, payCode, payName, payIdNo, payBankNo, payAccount, payEmail, payMoney, cplCreateDate)" &
                                " SELECT @parCsmYear, @parCsmMainNo, ROW_NUMBER() OVER (ORDER BY X.payName), @parCsmNo, @parPayNameKind, X.payName," &
                                " B.payIdNo, B.payBankNo, B.payAccount, B.payEmail, X.payMoney, GETDATE()" &
                                " FROM (SELECT ISNULL(P.acpPayName, M.acmPayName) AS payName, SUM(PV.acvMoney) AS payMoney FROM cashDtl1 D" &
                                " JOIN actPayVisa PV ON " & DB.BaseSql.DAT.BaseFun.VisaKeyJoin("D", "PV") &
                                " JOIN actPay P ON P.acmYear=D.acmYear AND P.acmNo=ISNULL(NULLIF(D.acmNoPrv,0),D.acmNo) AND P.acpPayYear=D.acpPayYear AND P.acpPayNo=D.acpPayNo" &
                                " JOIN actMain M ON M.acmYear=P.acmYear AND M.acmNo=P.acmNo" &
                                " WHERE D.csmYear=@parCsmYear AND D.csmNo=@parCsmNo GROUP BY ISNULL(P.acpPayName, M.acmPayName)) X LEFT JOIN cashPayeeBank B ON B.payName=X.payName", KeyPara(parCsmYear, parCsmNo, parCsmMainNo, strKind), parSqlCn, parSqlTrans)
            ' Omitting the third argument leaves @parCsmMainNo out, since this statement does not
            ' use it.
            DBSQLTool.GetDBExec("UPDATE cashMain1 SET csmPayNameKind=@parPayNameKind WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", KeyPara(parCsmYear, parCsmNo, , strKind), parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>刪除撥還批次之付款名單（名單及其表頭）</summary>
        Public Shared Sub AutoDeleteCashPayNameList1DT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                                                       Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            ' List rows are deleted before their header.
            DBSQLTool.GetDBExec("DELETE FROM cashPayNameList1 WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", KeyPara(parCsmYear, parCsmNo), parSqlCn, parSqlTrans)
            DBSQLTool.GetDBExec("DELETE FROM cashPayName1 WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", KeyPara(parCsmYear, parCsmNo), parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>批次鍵參數；有給時加付款名單序號、付款名單種類（每個命令須用自己的參數集合）</summary>
        Private Shared Function KeyPara(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                                        Optional ByVal parCsmMainNo As Object = Nothing, Optional ByVal parPayNameKind As String = Nothing) As DBBaseTool.ParameterCollection
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            ' parCsmMainNo is an Object, so only an omitted value is skipped; an explicit 0 is
            ' still added as a parameter.
            If parCsmMainNo IsNot Nothing Then para.Add(DBSQLTool.GetSqlParameter("@parCsmMainNo", parCsmMainNo, SqlDbType.Int))
            If parPayNameKind IsNot Nothing Then para.Add(DBSQLTool.GetSqlParameter("@parPayNameKind", parPayNameKind, SqlDbType.VarChar))
            Return para
        End Function
    End Class
End Namespace
