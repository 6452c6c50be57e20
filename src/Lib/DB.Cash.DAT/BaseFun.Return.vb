Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class BaseFun
        ''' <summary>檢查撥還批號在該年度唯一（cashMain1）；與其他批次重複時丟出例外，由呼叫端還原交易</summary>
        Public Shared Sub ChkCsmBatchNo(ByVal parCsmBatchNo As String, ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                                        ByVal parReturnFlag As Boolean, ByVal parChk As Boolean,
                                        Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmBatchNo", parCsmBatchNo, SqlDbType.VarChar))
            Dim dt As DataTable = DBSQLTool.GetDBTable("SELECT COUNT(*) FROM cashMain1" &
                                                       " WHERE csmYear=@parCsmYear AND csmBatchNo=@parCsmBatchNo AND csmNo<>@parCsmNo", para, parSqlCn, parSqlTrans)
            If CInt(dt.Rows(0)(0)) > 0 Then Throw New Exception("批號 " & parCsmBatchNo & " 已被其他批次使用，請重新存檔。")
        End Sub
    End Class
End Namespace
