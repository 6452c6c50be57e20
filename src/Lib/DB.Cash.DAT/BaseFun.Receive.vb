Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class BaseFun
        ''' <summary>新批號：該年度主檔（cashMain 或 cashMain1）最大批號+1，首號為 年*10000+1</summary>
        Public Shared Function GetNewCsmBatchNo(ByVal parYear As Integer, ByVal parChk As Boolean, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction,
                                                Optional ByVal parTable As String = "cashMain") As String
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parYear", parYear, SqlDbType.Int))
            Dim strTable As String = If(LCase(parTable) = "cashmain1", "cashMain1", "CashMain")
            Dim dt As DataTable = DBSQLTool.GetDBTable("SELECT ISNULL(MAX(CONVERT(int, csmBatchNo)),0) FROM " & strTable & " WHERE csmYear=@parYear AND csmBatchNo<>''", para, parSqlCn, parSqlTrans)
            Return CStr(Math.Max(CLng(dt.Rows(0)(0)), CLng(parYear) * 10000) + 1)
        End Function
    End Class
End Namespace
