Imports System.Data.SqlClient

Namespace Global.MyDBTools
    ''' <summary>
    ''' Runs parameterized SQL either on a connection and transaction the caller holds, or on a
    ''' private connection from MsDbFun.NewConn that is disposed when the call ends. A caller starts
    ''' a shared transaction with CheckConnection, passes its connection and transaction to
    ''' GetDBExec and GetDBTable, and then commits or rolls back itself.
    ''' </summary>
    Public Class DBSQLTool
        ''' <summary>未給連線時：建立並開啟連線、開始交易、建立命令，傳回 True（呼叫端負責 Commit/Rollback/Dispose）；已給時不動，傳回 False</summary>
        Public Shared Function CheckConnection(ByRef parSqlCm As SqlCommand, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCn As SqlConnection) As Boolean
            ' When a connection already exists, all three references stay as they are, and False
            ' tells this caller it does not own the transaction.
            If parSqlCn IsNot Nothing Then Return False
            parSqlCn = ToolsFun.MsDbFun.NewConn()
            parSqlCn.Open()
            parSqlTrans = parSqlCn.BeginTransaction()
            parSqlCm = parSqlCn.CreateCommand()
            ' SqlClient refuses to run a command on a connection with an open local transaction
            ' unless the command carries that transaction.
            parSqlCm.Transaction = parSqlTrans
            Return True
        End Function

        ''' <summary>建立參數（Nothing 轉 DBNull）</summary>
        Public Shared Function GetSqlParameter(ByVal parName As String, ByVal parValue As Object, ByVal parDbType As SqlDbType) As SqlParameter
            Dim p As New SqlParameter(parName, parDbType)
            ' SqlClient sends no value for a parameter set to Nothing, so Nothing is turned into
            ' DBNull to store NULL.
            p.Value = If(parValue Is Nothing, DBNull.Value, parValue)
            Return p
        End Function

        ''' <summary>執行參數化 SQL（不 Commit）；parSqlCn 未給時自行開關連線</summary>
        Public Shared Function GetDBExec(ByVal parSql As String, ByVal parParams As DBBaseTool.ParameterCollection,
                                         ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction) As Integer
            Dim blnOwn As Boolean = parSqlCn Is Nothing
            ' A private connection runs the statement in auto-commit, and Finally disposes it even
            ' when the statement throws.
            If blnOwn Then parSqlCn = ToolsFun.MsDbFun.NewConn() : parSqlCn.Open()
            Try
                Return NewCommand(parSql, parParams, parSqlCn, parSqlTrans).ExecuteNonQuery()
            Finally
                If blnOwn Then parSqlCn.Dispose()
            End Try
        End Function

        ''' <summary>查詢參數化 SQL 傳回 DataTable；parSqlCn 未給時自行開關連線</summary>
        Public Shared Function GetDBTable(ByVal parSql As String, ByVal parParams As DBBaseTool.ParameterCollection,
                                          ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction) As DataTable
            Dim blnOwn As Boolean = parSqlCn Is Nothing
            If blnOwn Then parSqlCn = ToolsFun.MsDbFun.NewConn() : parSqlCn.Open()
            Try
                Dim dt As New DataTable
                ' The connection is already open here, so Fill leaves it open and disposing it
                ' stays with this method.
                Using da As New SqlDataAdapter(NewCommand(parSql, parParams, parSqlCn, parSqlTrans))
                    da.Fill(dt)
                End Using
                Return dt
            Finally
                If blnOwn Then parSqlCn.Dispose()
            End Try
        End Function

        Private Shared Function NewCommand(ByVal parSql As String, ByVal parParams As DBBaseTool.ParameterCollection,
                                           ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction) As SqlCommand
            Dim cmd As New SqlCommand(parSql, parSqlCn, parSqlTrans)
            If parParams IsNot Nothing Then cmd.Parameters.AddRange(parParams.ToArray())
            Return cmd
        End Function
    End Class
End Namespace
