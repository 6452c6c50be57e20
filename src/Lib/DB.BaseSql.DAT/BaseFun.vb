Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.BaseSql.DAT
    Partial Public Class BaseFun
        ''' <summary>未給連線時：建立並開啟連線、開始交易、建立命令，傳回 True（呼叫端負責 Commit/Rollback/Dispose）；已給時傳回 False</summary>
        Public Shared Function ChecMSDbCon(ByRef parSqlCm As SqlCommand, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCn As SqlConnection) As Boolean
            Return DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn)
        End Function

        ''' <summary>審核用：執行參數化 SQL；未給連線時取命令的連線與交易，都沒有時自行開關連線</summary>
        Friend Shared Function PassExec(ByVal parSql As String, ByVal parParams As DBBaseTool.ParameterCollection,
                                        ByVal parSqlCm As SqlCommand, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction) As Integer
            If parSqlCn Is Nothing AndAlso parSqlCm IsNot Nothing Then parSqlCn = parSqlCm.Connection : parSqlTrans = parSqlCm.Transaction
            Return DBSQLTool.GetDBExec(parSql, parParams, parSqlCn, parSqlTrans)
        End Function

        ''' <summary>撥還明細(別名 CD)與付款憑證媒體檔(別名 PV)之十個鍵相等條件</summary>
        Friend Shared Function VisaKeyJoin(ByVal parD As String, ByVal parV As String) As String
            Dim strOn As String = ""
            For Each strKey As String In Split("acmYear,acmNo,acvNo,acmNo1,acvNo1,acmNo2,acvNo2,acpPayYear,acpPayNo,acvSubNo", ",")
                strOn &= IIf(strOn = "", "", " AND ") & parD & "." & strKey & "=" & parV & "." & strKey
            Next
            Return strOn
        End Function
    End Class
End Namespace
