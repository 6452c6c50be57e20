Namespace Global.DB.Cash.DAT
    Partial Public Class cashMediaFile
        ''' <summary>入帳磁片資料：批次每位受款人一列，另附匯款日期 csmDate 及全批筆數 TotalCnt、總金額 TotalMoney</summary>
        Public Shared Function GetPayNameList1ToMedia(ByVal parCsmYear As Integer, ByVal parCsmMainNo As Integer) As DataTable
            Dim para As New MyDBTools.DBBaseTool.ParameterCollection
            para.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            para.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmMainNo", parCsmMainNo, SqlDbType.Int))
            ' Each account field takes the value stored on the list row and falls back to the
            ' cashPayeeBank row with the same payName. The LEFT JOIN keeps payees that have no
            ' bank row, and their fields stay null.
            Dim dt As DataTable = MyDBTools.DBSQLTool.GetDBTable("SELECT P.csmDate, L.payCode, L.payName, ISNULL(L.payIdNo, B.payIdNo) AS payIdNo, ISNULL(L.payBankNo, B.payBankNo) AS payBankNo," &
                " ISNULL(L.payAccount, B.payAccount) AS payAccount, L.payMoney" &
                " FROM cashPayName1 P JOIN cashPayNameList1 L ON L.csmYear=P.csmYear AND L.csmMainNo=P.csmMainNo" &
                " LEFT JOIN cashPayeeBank B ON B.payName=L.payName WHERE P.csmYear=@parCsmYear AND P.csmMainNo=@parCsmMainNo ORDER BY L.cplSeq", para, Nothing, Nothing)
            ' Expression columns aggregate over the whole table, so every row repeats the
            ' batch-wide figures. For example, rows of 100 and 250 each show TotalCnt 2 and
            ' TotalMoney 350.
            dt.Columns.Add("TotalCnt", GetType(Integer), "Count(payMoney)")
            dt.Columns.Add("TotalMoney", GetType(Decimal), "Sum(payMoney)")
            Return dt
        End Function
    End Class
End Namespace
