Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class CashKind
        ''' <summary>種類基本設定（使用者之類別、收款人、可視單位）</summary>
        Public Shared Function GetCashKindDT(ByVal parCsmKind As String, Optional ByVal par2 As Object = Nothing, Optional ByVal parUserName As String = Nothing,
                                             Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing, Optional ByVal par6 As Object = Nothing,
                                             Optional ByVal parModFlag As String = Nothing) As DataTable
            Dim para As New DBBaseTool.ParameterCollection
            ' cskUnit comes back under the alias 可視單位, so callers must read that column by the
            ' Chinese name.
            Dim strSql As String = "SELECT cskKind, cskUser, csCode, crCode, cskStatus, cskUnit AS [可視單位] FROM cashKind WHERE cskKind=@parKind"
            ' Appending "" turns Nothing into an empty string, so the kind parameter is never a
            ' null value.
            para.Add(DBSQLTool.GetSqlParameter("@parKind", parCsmKind & "", SqlDbType.VarChar))
            ' Without a user name the result holds every user's setting rows for the kind; with
            ' one, only that user's rows.
            If parUserName & "" <> "" Then
                strSql &= " AND cskUser=@parUser"
                para.Add(DBSQLTool.GetSqlParameter("@parUser", parUserName, SqlDbType.NVarChar))
            End If
            Return DBSQLTool.GetDBTable(strSql & " ORDER BY csCode, crCode", para, Nothing, Nothing)
        End Function
    End Class
End Namespace
