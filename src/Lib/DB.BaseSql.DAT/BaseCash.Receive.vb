Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.BaseSql.DAT
    Partial Public Class BaseCash
        ''' <summary>修改領用主檔（日期為民國或西元文字；批號、類別、收款人不變）</summary>
        Public Shared Sub EditCashMainData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmSDate As String, ByVal parCsmEDate As String,
                                           ByVal parCsmMemo As String, ByVal parCsmCnt As Double, ByVal parCsmMoney As Double,
                                           Optional ByVal par8 As Object = Nothing, Optional ByVal par9 As Object = Nothing, Optional ByVal par10 As Object = Nothing, Optional ByVal par11 As Boolean = False,
                                           Optional ByVal parUser As String = Nothing, Optional ByVal par13 As Object = Nothing, Optional ByVal par14 As Object = Nothing, Optional ByVal par15 As Object = Nothing,
                                           Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing,
                                           Optional ByVal parPayDate As String = Nothing)
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parSDate", ToolsFun.WebDateFun.StrToDate(parCsmSDate), SqlDbType.DateTime))
            para.Add(DBSQLTool.GetSqlParameter("@parEDate", ToolsFun.WebDateFun.StrToDate(parCsmEDate), SqlDbType.DateTime))
            ' Appending "" turns a Nothing memo into an empty string, so csmMemo is written as ''
            ' instead of depending on how GetSqlParameter treats Nothing.
            para.Add(DBSQLTool.GetSqlParameter("@parMemo", parCsmMemo & "", SqlDbType.NVarChar))
            ' CInt rounds a fractional count to the nearest even integer (2.5 becomes 2, 3.5
            ' becomes 4) and throws OverflowException outside the Int32 range.
            para.Add(DBSQLTool.GetSqlParameter("@parCnt", CInt(parCsmCnt), SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parMoney", CDec(parCsmMoney), SqlDbType.Decimal))
            ' csmPayDate is always assigned by the UPDATE, so leaving parPayDate out replaces the
            ' stored pay date with whatever StrToDate returns for Nothing.
            para.Add(DBSQLTool.GetSqlParameter("@parPayDate", ToolsFun.WebDateFun.StrToDate(parPayDate), SqlDbType.DateTime))
            ' csmModifyUser is likewise always assigned, from parUser, which gets no "" fallback.
            para.Add(DBSQLTool.GetSqlParameter("@parUser", parUser, SqlDbType.NVarChar))
            ' The connection is parSqlCn when given, else the command's connection, else Nothing.
            ' The transaction is only parSqlTrans, because the command's own Transaction is not
            ' read here as it is in PayVisaToAccData.ChkAccExchNo. csmModifyDate comes from the
            ' server clock.
            DBSQLTool.GetDBExec("UPDATE CashMain SET csmSDate=@parSDate, csmEDate=@parEDate, csmMemo=@parMemo, csmCnt=@parCnt, csmMoney=@parMoney, csmPayDate=@parPayDate," &
                                " csmModifyUser=@parUser, csmModifyDate=GETDATE() WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo",
                                para, If(parSqlCn, If(parSqlCm Is Nothing, Nothing, parSqlCm.Connection)), parSqlTrans)
        End Sub
    End Class
End Namespace
