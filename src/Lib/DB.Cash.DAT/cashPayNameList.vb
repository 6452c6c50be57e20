Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class cashPayNameList
        ''' <summary>批次之付款名單號（0 表示無）</summary>
        Public Shared Function SelectCsmMainNoVal(ByVal parCsmYear As Integer, ByVal parCsmNo As String, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction) As Integer
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.Int))
            ' csmNo arrives as text and goes through Val, so leading digits are kept and
            ' unreadable text becomes 0. For example, '12abc' gives 12 and 'x' gives 0.
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", CInt(Val(parCsmNo)), SqlDbType.Int))
            ' MAX over no rows is null and ISNULL turns it into 0, so exactly one row comes back
            ' and 0 means the batch has no list.
            Dim dt As DataTable = DBSQLTool.GetDBTable("SELECT ISNULL(MAX(csmMainNo),0) FROM cashPayName WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", para, parSqlCn, parSqlTrans)
            Return CInt(dt.Rows(0)(0))
        End Function

        ''' <summary>建立批次之付款名單：表頭一筆，明細依付款人彙總金額</summary>
        Public Shared Sub AutoInsertCashPayNameListDT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmMainNo As Integer, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction)
            ' The header copies its batch fields from the CashMain row. If that row is missing,
            ' nothing is inserted here, yet the detail rows below are still written.
            DBSQLTool.GetDBExec("INSERT INTO cashPayName (csmYear, csmMainNo, csmNo, csmBatchNo, csmCreateTime) SELECT csmYear, @parMainNo, csmNo, csmBatchNo, GETDATE()" &
                                " FROM CashMain WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", NewPara(parCsmYear, parCsmNo, parCsmMainNo), parSqlCn, parSqlTrans)
            ' The header is written before the detail rows, under the same csmMainNo.
            InsertList(parCsmYear, parCsmNo, parCsmMainNo, parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>修改批次後重建付款名單明細</summary>
        Public Shared Sub DeleteModifyCashPayNameListDT(ByVal parCsmYear As Integer, ByVal parCsmNo As String, ByVal parCsmMainNo As Integer, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction)
            ' 0 is what SelectCsmMainNoVal returns when no list exists, so a batch without a list
            ' is left alone rather than rebuilt.
            If parCsmMainNo = 0 Then Exit Sub
            ' Only detail rows are replaced; the header row and its csmCreateTime stay as they
            ' were.
            DBSQLTool.GetDBExec("DELETE FROM cashPayNameList WHERE csmYear=@parCsmYear AND csmMainNo=@parMainNo", NewPara(parCsmYear, Val(parCsmNo), parCsmMainNo), parSqlCn, parSqlTrans)
            InsertList(parCsmYear, CInt(Val(parCsmNo)), parCsmMainNo, parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>刪除批次之付款名單（表頭及明細）</summary>
        Public Shared Sub AutoDeleteCashPayNameListDT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction)
            ' Detail rows are deleted before the header. The csmMainNo passed as 0 is not used,
            ' because both deletes match on csmYear and csmNo.
            DBSQLTool.GetDBExec("DELETE FROM cashPayNameList WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", NewPara(parCsmYear, parCsmNo, 0), parSqlCn, parSqlTrans)
            DBSQLTool.GetDBExec("DELETE FROM cashPayName WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", NewPara(parCsmYear, parCsmNo, 0), parSqlCn, parSqlTrans)
        End Sub

        Private Shared Sub InsertList(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmMainNo As Integer, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction)
            ' Amounts are summed per payee name from cashDtl joined to actPay. VisaKeyJoin
            ' supplies the ON condition between aliases D and V, and the LEFT JOIN keeps payees
            ' with no matching V row, whose sum is then null.
            Dim dt As DataTable = DBSQLTool.GetDBTable("SELECT P.acpPayName, SUM(V.acvMoney) AS payMoney FROM cashDtl D" &
                " JOIN actPay P ON P.acmYear=D.acmYear AND P.acmNo=D.acmNo AND P.acpPayYear=D.acpPayYear AND P.acpPayNo=D.acpPayNo" &
                " LEFT JOIN actPayVisa V ON " & DB.BaseSql.DAT.BaseFun.VisaKeyJoin("D", "V") &
                " WHERE D.csmYear=@parCsmYear AND D.csmNo=@parCsmNo GROUP BY P.acpPayName ORDER BY P.acpPayName", NewPara(parCsmYear, parCsmNo, parCsmMainNo), parSqlCn, parSqlTrans)
            ' cplSeq runs from 1 to n in payee-name order, so three payees get 1, 2 and 3.
            For intX As Integer = 0 To dt.Rows.Count - 1
                ' Each row gets a fresh collection, because this one gains row-specific
                ' parameters.
                Dim para As DBBaseTool.ParameterCollection = NewPara(parCsmYear, parCsmNo, parCsmMainNo)
                para.Add(DBSQLTool.GetSqlParameter("@parSeq", intX + 1, SqlDbType.Int))
                ' Concatenating with "" turns a null payee name into an empty string.
                para.Add(DBSQLTool.GetSqlParameter("@parPayName", dt.Rows(intX)("acpPayName") & "", SqlDbType.NVarChar))
                para.Add(DBSQLTool.GetSqlParameter("@parMoney", dt.Rows(intX)("payMoney"), SqlDbType.Decimal))
                ' Every detail row gets the fixed payCode 'A'.
                DBSQLTool.GetDBExec("INSERT INTO cashPayNameList (csmYear, csmMainNo, cplSeq, csmNo, cplPayCode, cplPayName, cplMoney, cplCreateTime)" &
                                    " VALUES (@parCsmYear, @parMainNo, @parSeq, @parCsmNo, 'A', @parPayName, @parMoney, GETDATE())", para, parSqlCn, parSqlTrans)
            Next
        End Sub

        ''' <summary>
        ''' All three parameters are always added, even when a statement uses only two of them.
        ''' </summary>
        Private Shared Function NewPara(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmMainNo As Integer) As DBBaseTool.ParameterCollection
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parMainNo", parCsmMainNo, SqlDbType.Int))
            Return para
        End Function
    End Class
End Namespace
