Imports System.Data.SqlClient

Namespace Global.ToolsFun
    ''' <summary>
    ''' Builds unopened connections from the CashDB connection string in the application
    ''' configuration, which callers open themselves. Its other methods run statements either on a
    ''' caller's connection and transaction or on a connection of their own.
    ''' </summary>
    Public Class MsDbFun
        ''' <summary>新的（未開啟）連線，連線字串取自 web.config 的 CashDB</summary>
        Public Shared Function NewConn() As SqlConnection
            Return New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("CashDB").ConnectionString)
        End Function

        ''' <summary>取該年度下一個序號：MAX(parNoField)+parStep；parSqlCn/parSqlTrans 未給時用自己的連線</summary>
        Public Shared Function GetDbTableYearInc(ByVal parTable As String, ByVal parYearField As String, ByVal parYear As Integer, ByVal parNoField As String,
                                                 Optional ByVal parStep As Integer = 1, Optional ByVal parFlag As Boolean = False,
                                                 Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As Integer
            ' Table and column names go into the text as given; only the step and the year are
            ' parameters. A year with no rows gives 0 plus the step, so by default its first
            ' number is 1.
            Dim strSql As String = "SELECT ISNULL(MAX(" & parNoField & "),0)+@parStep FROM " & parTable & " WHERE " & parYearField & "=@parYear"
            Dim blnOwn As Boolean = parSqlCn Is Nothing
            If blnOwn Then parSqlCn = NewConn() : parSqlCn.Open()
            Try
                Using cmd As New SqlCommand(strSql, parSqlCn, parSqlTrans)
                    cmd.Parameters.AddWithValue("@parStep", parStep)
                    cmd.Parameters.AddWithValue("@parYear", parYear)
                    ' Inside the caller's transaction, MAX also sees that transaction's
                    ' uncommitted inserts, so numbers taken one after another in it keep rising.
                    Return CInt(cmd.ExecuteScalar())
                End Using
            Finally
                If blnOwn Then parSqlCn.Dispose()
            End Try
        End Function

        ''' <summary>在交易中執行 parSqlCm.CommandText（不 Commit）</summary>
        Public Shared Function GetDbExec(ByVal parSqlCm As SqlCommand, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction, ByVal parN As Integer) As Integer
            ' The connection and transaction are replaced only when given, so a command made by
            ' CheckConnection keeps its own.
            If parSqlCn IsNot Nothing Then parSqlCm.Connection = parSqlCn
            If parSqlTrans IsNot Nothing Then parSqlCm.Transaction = parSqlTrans
            Return parSqlCm.ExecuteNonQuery()
        End Function
    End Class
End Namespace
