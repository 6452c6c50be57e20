Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class BaseFun
        ''' <summary>新批號：該年度主檔（cashMain 或 cashMain1）最大批號+1，首號為 年*10000+1</summary>
        Public Shared Function GetNewCsmBatchNo(ByVal parYear As Integer, ByVal parChk As Boolean, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction,
                                                Optional ByVal parTable As String = "cashMain") As String
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parYear", parYear, SqlDbType.Int))
            ' Only two fixed names can reach the concatenated SQL: a case-insensitive match on
            ' "cashmain1" picks cashMain1, and anything else, including an empty string, picks
            ' CashMain.
            Dim strTable As String = If(LCase(parTable) = "cashmain1", "cashMain1", "CashMain")
            ' ISNULL turns the "no numbered batch this year" case into 0, so the floor on the next
            ' line supplies the first number.
            Dim dt As DataTable = DBSQLTool.GetDBTable("SELECT ISNULL(MAX(CONVERT(int, csmBatchNo)),0) FROM " & strTable & " WHERE csmYear=@parYear AND csmBatchNo<>''", para, parSqlCn, parSqlTrans)
            ' The year times 10000 acts as a floor, computed as Long. For year 113 with no batches
            ' this gives max(0, 1130000)+1 = 1130001, and with an existing 1130007 it gives
            ' 1130008. The number is only read here and not reserved.
            Return CStr(Math.Max(CLng(dt.Rows(0)(0)), CLng(parYear) * 10000) + 1)
        End Function

        ''' <summary>檢查撥還批號在該年度唯一（cashMain1）；與其他批次重複時丟出例外，由呼叫端還原交易</summary>
        Public Shared Sub ChkCsmBatchNo(ByVal parCsmBatchNo As String, ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                                        ByVal parReturnFlag As Boolean, ByVal parChk As Boolean,
                                        Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmBatchNo", parCsmBatchNo, SqlDbType.VarChar))
            ' The row with the caller's own csmNo is excluded, so re-saving a batch under its
            ' existing number does not count as a clash. The year goes in as SmallInt and must fit
            ' that range.
            Dim dt As DataTable = DBSQLTool.GetDBTable("SELECT COUNT(*) FROM cashMain1" &
                                                       " WHERE csmYear=@parCsmYear AND csmBatchNo=@parCsmBatchNo AND csmNo<>@parCsmNo", para, parSqlCn, parSqlTrans)
            ' Only another batch of the same year holding this exact number raises the error; the
            ' count is never negative, so zero means the number is free.
            If CInt(dt.Rows(0)(0)) > 0 Then Throw New Exception("批號 " & parCsmBatchNo & " 已被其他批次使用，請重新存檔。")
        End Sub
    End Class
End Namespace
