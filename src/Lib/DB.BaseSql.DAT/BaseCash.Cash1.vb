Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.BaseSql.DAT
    Partial Public Class BaseCash
        ''' <summary>刪除撥還主檔(cashMain1)；3–15 為不使用的條件欄位。未給連線時用命令的連線與交易</summary>
        Public Shared Sub DeleteCashMain1Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                                              Optional ByVal par3 As Object = Nothing, Optional ByVal par4 As Object = Nothing, Optional ByVal par5 As Object = Nothing,
                                              Optional ByVal par6 As Integer = 0, Optional ByVal par7 As Integer = 0, Optional ByVal par8 As Object = Nothing,
                                              Optional ByVal par9 As Object = Nothing, Optional ByVal par10 As Integer = 0, Optional ByVal par11 As Boolean = False,
                                              Optional ByVal par12 As Object = Nothing, Optional ByVal par13 As Boolean = False,
                                              Optional ByVal par14 As Object = Nothing, Optional ByVal par15 As Object = Nothing,
                                              Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing,
                                              Optional ByVal parSqlCn As SqlConnection = Nothing)
            Dim para As New DBBaseTool.ParameterCollection
            ' csmYear is typed SmallInt here, as in PayVisaToAccData.CsmPara, while the statements
            ' on CashMain and cashDtl in this document send it as Int.
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            ' Cash1Exec takes command, connection, transaction in that order, whereas this
            ' method's signature lists command, transaction, connection, so the last two change
            ' places on the way through. Only the cashMain1 row is removed here; its cashDtl1 rows
            ' are handled separately by DeleteCashDtl1Data.
            DB.Cash.DAT.BaseCash.Cash1Exec("DELETE FROM cashMain1 WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", para, parSqlCm, parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>刪除撥還明細(cashDtl1)；鍵值參數大於 0 時才當條件（-1、0 表示全部）</summary>
        Public Shared Sub DeleteCashDtl1Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                                             ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer,
                                             ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer,
                                             ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvSubNo As Integer,
                                             Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing,
                                             Optional ByVal parSqlCn As SqlConnection = Nothing)
            ' Every key and the command, transaction and connection are forwarded unchanged and in
            ' the same order to DB.Cash.DAT.BaseCash.DeleteCashDtl1Data, so how each key narrows
            ' the delete is decided there and nowhere in this method.
            DB.Cash.DAT.BaseCash.DeleteCashDtl1Data(parCsmYear, parCsmNo, parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2,
                                                     parAcpPayYear, parAcpPayNo, parAcvSubNo, parSqlCm, parSqlTrans, parSqlCn)
        End Sub
    End Class
End Namespace
