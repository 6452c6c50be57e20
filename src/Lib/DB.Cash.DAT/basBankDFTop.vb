Namespace Global.DB.Cash.DAT
    Partial Public Class basBankDFTop
        ''' <summary>匯出銀行專戶清單（BankNo、BankName）</summary>
        Public Shared Function SelectBasBankDFTopDT() As DataTable
            ' Rows come back ordered by BankNo, so any list bound to this table shows the accounts
            ' in code order.
            Return MyDBTools.DBSQLTool.GetDBTable("SELECT BankNo, BankName FROM basBankDFTop ORDER BY BankNo", Nothing, Nothing, Nothing)
        End Function

        ''' <summary>將指定專戶標為使用中（UseFlag='1'），其餘專戶改為 '0'；入帳磁片依使用中專戶之格式產生</summary>
        Public Shared Sub UpdateUseFlagValDT(ByVal parBankNo As String)
            Dim para As New MyDBTools.DBBaseTool.ParameterCollection
            para.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parBankNo", parBankNo, SqlDbType.VarChar))
            ' One statement updates every row. The matching BankNo gets '1' and all others get
            ' '0', so at most one account is in use; a BankNo that matches no row leaves none in
            ' use.
            MyDBTools.DBSQLTool.GetDBExec("UPDATE basBankDFTop SET UseFlag = CASE WHEN BankNo=@parBankNo THEN '1' ELSE '0' END", para, Nothing, Nothing)
        End Sub
    End Class
End Namespace
