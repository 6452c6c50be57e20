Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class DiffUpdate
        ''' <summary>
        ''' Year and batch number, shared by both main-record updates below; the year goes in as
        ''' SmallInt.
        ''' </summary>
        Private Shared Function MainPara(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer) As DBBaseTool.ParameterCollection
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            Return para
        End Function

        ''' <summary>明細帳審核後：撥還主檔(parTableFlag "1" = cashMain1/cashDtl1)金額改為審核通過明細之金額合計</summary>
        Public Shared Sub UpdateCashMainPassDT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal parTableFlag As String = "1",
                                               Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing,
                                               Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            ' parTableFlag is pasted into both table names: "1" gives cashMain1/cashDtl1 and ""
            ' gives cashMain/cashDtl. Only details with a matching visa row and csmPassFlag
            ' exactly '1' are summed, so NULL flags are left out. With no such detail, ISNULL
            ' writes 0. Passed details of 100 and 40 next to a returned 60 give 140.
            BaseCash.Cash1Exec("UPDATE cashMain" & parTableFlag & " SET csmMoney=(SELECT ISNULL(SUM(PV.acvMoney),0) FROM cashDtl" & parTableFlag &
                                            " CD JOIN actPayVisa PV ON " & DB.BaseSql.DAT.BaseFun.VisaKeyJoin("CD", "PV") &
                                            " WHERE CD.csmYear=@parCsmYear AND CD.csmNo=@parCsmNo AND CD.csmPassFlag='1')" &
                                            " WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", MainPara(parCsmYear, parCsmNo), parSqlCm, parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>審核後寫入撥還主檔之實占金額(csmRealMoney)</summary>
        Public Shared Sub UpdateCashMainDT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parTableFlag As String,
                                           ByVal parSqlCm As SqlCommand, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction,
                                           ByVal parRealMoney As Double)
            ' Nothing is recomputed here; csmRealMoney takes the caller's figure as given,
            ' converted from Double to a Decimal parameter.
            Dim para As DBBaseTool.ParameterCollection = MainPara(parCsmYear, parCsmNo)
            para.Add(DBSQLTool.GetSqlParameter("@parRealMoney", parRealMoney, SqlDbType.Decimal))
            BaseCash.Cash1Exec("UPDATE cashMain" & parTableFlag & " SET csmRealMoney=@parRealMoney WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo",
                                            para, parSqlCm, parSqlCn, parSqlTrans)
        End Sub
    End Class
End Namespace
