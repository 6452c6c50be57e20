Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.BaseSql.DAT
    Partial Public Class BaseFun
        ''' <summary>未給連線時：建立並開啟連線、開始交易、建立命令，傳回 True（呼叫端負責 Commit/Rollback/Dispose）；已給時傳回 False</summary>
        Public Shared Function ChecMSDbCon(ByRef parSqlCm As SqlCommand, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCn As SqlConnection) As Boolean
            ' The three arguments are ByRef, so the connection, transaction and command created
            ' inside CheckConnection come back in the caller's variables.
            Return DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn)
        End Function

        ''' <summary>明細(cashDtl/cashDtl1)與付款憑證媒體檔(actPayVisa)之十個鍵相等條件</summary>
        Friend Shared Function VisaKeyJoin(ByVal parD As String, ByVal parV As String) As String
            ' For each name k in VisaKeys it emits parD.k=parV.k, joined by AND; parV may be a
            ' full table name such as actPayVisa. Plain equality means a NULL key column never
            ' matches.
            Return String.Join(" AND ", DB.Cash.DAT.BaseCash.VisaKeys.Select(Function(strKey) parD & "." & strKey & "=" & parV & "." & strKey))
        End Function
    End Class
End Namespace
