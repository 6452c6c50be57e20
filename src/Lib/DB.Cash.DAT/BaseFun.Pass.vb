Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class BaseFun
        ''' <summary>審核參數：年度、編號、旗標；旗標 "1" 時加日期（文字轉日期）、人員與時間，否則清除（NULL）</summary>
        Private Shared Function PassPara(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parFlag As String,
                                         ByVal parDate As String, ByVal parUser As String) As DBBaseTool.ParameterCollection
            ' Only the exact string "1" counts as passing; "0", an empty string and Nothing all
            ' clear the audit columns.
            Dim blnPass As Boolean = (parFlag = "1")
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parFlag", IIf(blnPass, "1", "0"), SqlDbType.Char))
            ' CObj makes the If result Object, so Nothing stays a null value instead of becoming
            ' Date's default. Text that IsDate rejects also yields NULL, even when passing.
            para.Add(DBSQLTool.GetSqlParameter("@parDate", If(blnPass AndAlso IsDate(parDate), CObj(CDate(parDate)), Nothing), SqlDbType.DateTime))
            ' The recorded time is the application clock at the moment of the call, independent of
            ' the date text the caller supplies.
            para.Add(DBSQLTool.GetSqlParameter("@parTime", IIf(blnPass, Now, Nothing), SqlDbType.DateTime))
            para.Add(DBSQLTool.GetSqlParameter("@parUser", IIf(blnPass, parUser, Nothing), SqlDbType.NVarChar))
            Return para
        End Function

        ''' <summary>總務審核撥還批次(cashMain1)：parPassFlag "1" 記審核日期、人員、時間，"0" 取消審核並清除</summary>
        ''' <param name="parAutoPass">1：免單位主管確認（由頁面決定可否勾選，此處不再檢查）</param>
        ''' <param name="parUnitPassFlag">單位主管確認狀態（同上）</param>
        Public Shared Sub UpdateAccPassFlag(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parPassFlag As String,
                                            ByVal parPassDate As String, ByVal parPassUser As String, ByVal parProceso As String,
                                            ByVal parSqlCn As SqlConnection, ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction,
                                            Optional ByVal parAutoPass As String = "0", Optional ByVal parUnitPassFlag As String = "0")
            ' Both audit updates build their parameters with PassPara, so the names @parFlag,
            ' @parDate, @parTime and @parUser must stay in step with each SET list. The caller's
            ' command, connection and transaction are handed on to BaseCash.Cash1Exec. Only the
            ' csmPass columns are written here, so the unit-manager confirmation columns keep
            ' their values.
            BaseCash.Cash1Exec("UPDATE cashMain1 SET csmPassFlag=@parFlag, csmPassDate=@parDate, csmPassTime=@parTime, csmPassUser=@parUser" &
                                            " WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo",
                                            PassPara(parCsmYear, parCsmNo, parPassFlag, parPassDate, parPassUser), parSqlCm, parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>單位主管確認撥還批次(cashMain1)：parUnitPassFlag "1" 記確認日期、人員、時間，"0" 取消並清除</summary>
        Public Shared Sub UpdateAccUnitPassFlag(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parUnitPassFlag As String,
                                                ByVal parPassDate As String, ByVal parPassUser As String, ByVal parProceso As String,
                                                ByVal parSqlCn As SqlConnection, ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction)
            ' Same parameter set as the general-affairs audit, aimed at the csmUnitPass columns
            ' instead, so confirming or cancelling here leaves csmPassFlag and its date, time and
            ' user untouched.
            BaseCash.Cash1Exec("UPDATE cashMain1 SET csmUnitPassFlag=@parFlag, csmUnitPassDate=@parDate, csmUnitPassTime=@parTime, csmUnitPassUser=@parUser" &
                                            " WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo",
                                            PassPara(parCsmYear, parCsmNo, parUnitPassFlag, parPassDate, parPassUser), parSqlCm, parSqlCn, parSqlTrans)
        End Sub
    End Class
End Namespace
