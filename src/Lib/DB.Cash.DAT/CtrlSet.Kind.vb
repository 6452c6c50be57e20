Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class CtrlSet
        ''' <summary>使用者於該種類之設定（csCode、crCode、cskStatus）</summary>
        Public Shared Function GetCashKindUserDT(ByVal parCsmKind As String, ByVal parUserName As String, Optional ByVal par3 As Object = Nothing) As DataTable
            ' Unlike GetCashKindDT, the user filter always applies. An empty or Nothing user name
            ' matches only rows whose cskUser is an empty string.
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parKind", parCsmKind & "", SqlDbType.VarChar))
            para.Add(DBSQLTool.GetSqlParameter("@parUser", parUserName & "", SqlDbType.NVarChar))
            Return DBSQLTool.GetDBTable("SELECT cskKind, cskUser, csCode, crCode, cskStatus, cskUnit FROM cashKind WHERE cskKind=@parKind AND cskUser=@parUser ORDER BY csCode, crCode", para, Nothing, Nothing)
        End Function

        ''' <summary>種類之類別（csCode、csName）；給使用者時只取其設定之類別</summary>
        Public Shared Function GetCashCsDT(ByVal csmKind As String, Optional ByVal parUserName As String = "") As DataTable
            Dim para As New DBBaseTool.ParameterCollection
            ' Without a user name every category of the kind is listed.
            Dim strSql As String = "SELECT csCode, csName FROM cashSort WHERE cskKind=@parKind"
            para.Add(DBSQLTool.GetSqlParameter("@parKind", csmKind & "", SqlDbType.VarChar))
            If parUserName & "" <> "" Then
                ' The subquery reuses @parKind. A category appears only if the user has at least
                ' one cashKind row of this kind naming it.
                strSql &= " AND csCode IN (SELECT csCode FROM cashKind WHERE cskKind=@parKind AND cskUser=@parUser)"
                para.Add(DBSQLTool.GetSqlParameter("@parUser", parUserName, SqlDbType.NVarChar))
            End If
            Return DBSQLTool.GetDBTable(strSql & " ORDER BY csCode", para, Nothing, Nothing)
        End Function

        ''' <summary>種類（及類別）之收款人（crCode、crName）；給使用者時只取其設定之收款人</summary>
        Public Shared Function GetCashCrDT(ByVal parCsmKind As String, Optional ByVal parUserName As String = "", Optional ByVal par3 As Object = Nothing, Optional ByVal par4 As Object = Nothing,
                                           Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing, Optional ByVal par7 As Object = Nothing, Optional ByVal par8 As Object = Nothing,
                                           Optional ByVal parCsCode As String = "") As DataTable
            Dim para As New DBBaseTool.ParameterCollection
            ' The category and user filters below are independent and combine with AND, so either,
            ' both or neither may narrow the list.
            Dim strSql As String = "SELECT crCode, crName, csCode FROM cashRoster WHERE cskKind=@parKind"
            para.Add(DBSQLTool.GetSqlParameter("@parKind", parCsmKind & "", SqlDbType.VarChar))
            If parCsCode & "" <> "" Then
                strSql &= " AND csCode=@parCsCode"
                para.Add(DBSQLTool.GetSqlParameter("@parCsCode", parCsCode, SqlDbType.VarChar))
            End If
            If parUserName & "" <> "" Then
                ' Same pattern as GetCashCsDT, but the subquery picks payee codes from the user's
                ' cashKind rows instead of category codes.
                strSql &= " AND crCode IN (SELECT crCode FROM cashKind WHERE cskKind=@parKind AND cskUser=@parUser)"
                para.Add(DBSQLTool.GetSqlParameter("@parUser", parUserName, SqlDbType.NVarChar))
            End If
            Return DBSQLTool.GetDBTable(strSql & " ORDER BY crCode", para, Nothing, Nothing)
        End Function

        ''' <summary>下一個動支序號：該年度、階段（0 領用、1 撥還）、種類、類別之最大號+1</summary>
        Public Shared Function GetMaxCnOrderNoData(ByVal parPhase As String, ByVal parCsmKind As String, ByVal parUserName As String, ByVal parYear As Integer,
                                                   ByVal parCsCode As String, Optional ByVal parCrCode As String = Nothing) As Integer
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parYear", parYear, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parPhase", parPhase & "", SqlDbType.VarChar))
            para.Add(DBSQLTool.GetSqlParameter("@parKind", parCsmKind & "", SqlDbType.VarChar))
            para.Add(DBSQLTool.GetSqlParameter("@parCsCode", parCsCode & "", SqlDbType.VarChar))
            ' ISNULL(csCode,'') lets an empty or Nothing category match rows whose csCode is NULL
            ' or empty. MAX+1 never refills gaps: stored numbers 1, 2 and 5 give 6, and no rows
            ' give 1. The number is only read here; InsertCashOrderNoData is what records it.
            Dim dt As DataTable = DBSQLTool.GetDBTable("SELECT ISNULL(MAX(cnOrderNo),0)+1 FROM cashOrderNo WHERE cnYear=@parYear AND cnPhase=@parPhase AND cskKind=@parKind AND ISNULL(csCode,'')=@parCsCode", para, Nothing, Nothing)
            Return CInt(dt.Rows(0)(0))
        End Function

        ''' <summary>寫入動支單號；成功傳回 "Y"</summary>
        Public Shared Function InsertCashOrderNoData(ByVal parCsCode As String, ByVal parPhase As String, ByVal parCsmKind As String, ByVal parCsmNo As String, ByVal parYear As Integer,
                                                     ByVal parOrderNo As Integer, ByVal parOrderBatchNo As String, Optional ByVal parSqlCm As SqlCommand = Nothing,
                                                     Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parYear", parYear, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parPhase", parPhase & "", SqlDbType.VarChar))
            ' CInt throws on text that is not numeric, whereas DeleteCashOrderNoData goes through
            ' Val and reads such text as 0.
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", CInt(parCsmNo), SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parKind", parCsmKind & "", SqlDbType.VarChar))
            para.Add(DBSQLTool.GetSqlParameter("@parCsCode", parCsCode & "", SqlDbType.VarChar))
            para.Add(DBSQLTool.GetSqlParameter("@parOrderNo", parOrderNo, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parBatchNo", parOrderBatchNo, SqlDbType.VarChar))
            ' "Y" comes back only when GetDBExec returns exactly 1; any other result gives "N".
            Return If(DBSQLTool.GetDBExec("INSERT INTO cashOrderNo (cnYear, cnPhase, csmNo, cskKind, csCode, cnOrderNo, cnOrderBatchNo) VALUES (@parYear, @parPhase, @parCsmNo, @parKind, @parCsCode, @parOrderNo, @parBatchNo)",
                                          para, parSqlCn, parSqlTrans) = 1, "Y", "N")
        End Function

        ''' <summary>刪除動支單號；類別、種類空白時不限</summary>
        Public Shared Sub DeleteCashOrderNoData(ByVal parCsCode As String, Optional ByVal parPhase As String = "0", Optional ByVal parCsmKind As String = "",
                                                Optional ByVal parYear As Integer = 0, Optional ByVal parCsmNo As String = "0", Optional ByVal parSqlCm As SqlCommand = Nothing,
                                                Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            Dim para As New DBBaseTool.ParameterCollection
            ' Year, phase and batch number always restrict the delete; the defaults are year 0,
            ' phase "0" and batch "0".
            Dim strSql As String = "DELETE FROM cashOrderNo WHERE cnYear=@parYear AND cnPhase=@parPhase AND csmNo=@parCsmNo"
            para.Add(DBSQLTool.GetSqlParameter("@parYear", parYear, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parPhase", parPhase & "", SqlDbType.VarChar))
            ' Val reads only the leading numeric part: "12a" becomes 12, and "" or "abc" become 0.
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", CInt(Val(parCsmNo)), SqlDbType.Int))
            ' An empty category or kind drops that condition, so all matching rows of that batch
            ' and phase go, whatever their category or kind.
            If parCsCode & "" <> "" Then
                strSql &= " AND csCode=@parCsCode"
                para.Add(DBSQLTool.GetSqlParameter("@parCsCode", parCsCode, SqlDbType.VarChar))
            End If
            If parCsmKind & "" <> "" Then
                strSql &= " AND cskKind=@parKind"
                para.Add(DBSQLTool.GetSqlParameter("@parKind", parCsmKind, SqlDbType.VarChar))
            End If
            ' The affected-row count is discarded, so deleting nothing is not reported.
            DBSQLTool.GetDBExec(strSql, para, parSqlCn, parSqlTrans)
        End Sub
    End Class
End Namespace
