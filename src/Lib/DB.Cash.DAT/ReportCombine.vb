Namespace Global.DB.Cash.DAT
    Partial Public Class ReportCombine
        ''' <summary>機關名稱（sysOrgName）</summary>
        Public Shared Function GetOrgName() As DataTable
            ' Every row of sysOrg is returned, ordered by sysOrgNo.
            Return MyDBTools.DBSQLTool.GetDBTable("SELECT sysOrgName FROM sysOrg ORDER BY sysOrgNo", Nothing, Nothing, Nothing)
        End Function

        ''' <summary>總清單：批次之受款人明細（Tables(0)）</summary>
        Public Shared Function GetRptCombine01DT(ByVal parCsmYear As Integer, ByVal parCsmMainNo As Integer) As DataSet
            ' The list row's own email wins; cashPayeeBank supplies one only when the list value
            ' is NULL.
            Return GetRptDS("SELECT L.payCode AS [付款名單種類], L.payName AS [受款人], L.payMoney AS [金額], ISNULL(L.payEmail, B.payEmail) AS [電子郵件]", parCsmYear, parCsmMainNo)
        End Function

        ''' <summary>銀行入帳清冊：批次之受款人入帳帳號及金額（Tables(0)）</summary>
        Public Shared Function GetRptCombine02DT(ByVal parCsmYear As Integer, ByVal parCsmMainNo As Integer) As DataSet
            ' CONVERT style 111 formats the remittance date as yyyy/mm/dd. The ID, bank and
            ' account columns each fall back to cashPayeeBank separately when the list row leaves
            ' them NULL.
            Return GetRptDS("SELECT P.csmAccNo AS [匯出專戶], CONVERT(varchar(10), P.csmDate, 111) AS [匯款日期], L.payName AS [受款人], ISNULL(L.payIdNo, B.payIdNo) AS [身分證號]," &
                            " ISNULL(L.payBankNo, B.payBankNo) AS [入帳行庫], ISNULL(L.payAccount, B.payAccount) AS [入帳帳號], L.payMoney AS [金額]", parCsmYear, parCsmMainNo)
        End Function

        ''' <summary>依批次（csmYear、csmMainNo）查受款人名冊</summary>
        Private Shared Function GetRptDS(ByVal parSelect As String, ByVal parCsmYear As Integer, ByVal parCsmMainNo As Integer) As DataSet
            ' parSelect must refer only to the aliases P, L and B, because the FROM clause
            ' appended below is what defines them.
            Dim para As New MyDBTools.DBBaseTool.ParameterCollection
            para.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            para.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmMainNo", parCsmMainNo, SqlDbType.Int))
            Dim ds As New DataSet
            ' Payee rows are matched to cashPayeeBank by name alone, so a name with several bank
            ' rows appears once per match. Rows come out in cplSeq order.
            ds.Tables.Add(MyDBTools.DBSQLTool.GetDBTable(parSelect & " FROM cashPayName1 P JOIN cashPayNameList1 L ON L.csmYear=P.csmYear AND L.csmMainNo=P.csmMainNo" &
                " LEFT JOIN cashPayeeBank B ON B.payName=L.payName WHERE P.csmYear=@parCsmYear AND P.csmMainNo=@parCsmMainNo ORDER BY L.cplSeq", para, Nothing, Nothing))
            Return ds
        End Function
    End Class
End Namespace
