Namespace Global.BL.Emp.BIZ.CRUD
    Partial Public Class basBankDFTop
        ''' <summary>使用中專戶（UseFlag='1'）之資料及其銀行入帳檔格式明細，依 RowPosition、欄位順序排列</summary>
        Public Shared Function SelectDataAndDetail() As DataTable
            ' The inner join on BankCode means an in-use account with no basBankDFDtl rows yields
            ' nothing, and each format row repeats the account's header columns.
            Dim strSql As String = "SELECT T.BankNo, T.BankName, T.BranchNo, T.PayBankAccount, T.CompanyNo," &
                " D.RowPosition, D.cbcCode, D.cbcField, D.FieldSize, D.Alignment, D.FillContent, D.DecimalNum, D.DefaultValue, D.YearLength" &
                " FROM basBankDFTop T JOIN basBankDFDtl D ON D.BankCode=T.BankCode" &
                " WHERE T.UseFlag='1' ORDER BY D.RowPosition, D.cbcSort"
            ' The query takes no parameters; an empty result means no in-use account has format
            ' rows.
            Return MyDBTools.DBSQLTool.GetDBTable(strSql, Nothing, Nothing, Nothing)
        End Function
    End Class
End Namespace
