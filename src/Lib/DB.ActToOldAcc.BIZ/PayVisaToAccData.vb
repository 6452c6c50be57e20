Imports System.Data.SqlClient

Namespace Global.DB.ActToOldAcc.BIZ
    Partial Public Class PayVisaToAccData
        ''' <summary>刪除本撥還批次已寫入會計系統之傳票資料（審核/取消審核前），同 DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData</summary>
        Public Shared Sub DeleteAccVisaData(ByVal parAcmYear As Integer, ByVal par2 As Integer, ByVal par3 As Integer, ByVal par4 As Integer,
                                            ByVal par5 As Integer, ByVal par6 As Integer, ByVal parCsmNo As Integer,
                                            Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing,
                                            Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            ' All seven keys and the optional command, connection and transaction are forwarded
            ' unchanged and in the same order to the DB.BaseSql.DAT version, so the deletion of
            ' accounting lines, the clearing of FK_VisaNo and any exception all come from that
            ' method.
            DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData(parAcmYear, par2, par3, par4, par5, par6, parCsmNo, parSqlCm, parSqlCn, parSqlTrans)
        End Sub
    End Class
End Namespace
