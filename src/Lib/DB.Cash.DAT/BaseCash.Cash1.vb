Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class BaseCash
        ''' <summary>撥還、審核共用：執行參數化 SQL；未給連線時取命令的連線與交易，都沒有時自行開關連線</summary>
        Friend Shared Function Cash1Exec(ByVal parSql As String, ByVal parParams As DBBaseTool.ParameterCollection,
                                         ByVal parSqlCm As SqlCommand, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction) As Integer
            ' An explicit connection wins. Only when it is absent are both the connection and the
            ' transaction taken from the command, which replaces any parSqlTrans passed in. Every
            ' write in this file goes through here, so this line decides which connection a series
            ' of calls shares.
            If parSqlCn Is Nothing AndAlso parSqlCm IsNot Nothing Then parSqlCn = parSqlCm.Connection : parSqlTrans = parSqlCm.Transaction
            ' This passes back GetDBExec's integer result; every caller in this file discards it.
            Return DBSQLTool.GetDBExec(parSql, parParams, parSqlCn, parSqlTrans)
        End Function

        ''' <summary>日期文字（民國或西元）轉日期參數值；空白或錯誤傳回 Nothing（存 NULL）</summary>
        Friend Shared Function Cash1Date(ByVal parDate As Object) As Object
            ' A value that is already a Date is returned as is, so callers may pass either a Date
            ' or text.
            If TypeOf parDate Is Date Then Return parDate
            ' Appending "" turns Nothing into an empty string before conversion.
            Dim strDate As String = ToolsFun.WebDateFun.StrToDate(parDate & "", 0)
            ' CDate reads the returned text by the current culture's date rules.
            If strDate IsNot Nothing Then Return CDate(strDate)
            Dim dte As Date
            ' This is the fallback for text that StrToDate did not accept; Date.TryParse also
            ' reads it by the current culture.
            If Date.TryParse(parDate & "", dte) Then Return dte
            ' Blank input ends here. An edit with an empty date therefore clears the column rather
            ' than keeping its old value.
            Return Nothing
        End Function

        ''' <summary>付款憑證媒體檔(actPayVisa)之十個鍵，領用(cashDtl)與撥還(cashDtl1)明細共用</summary>
        Friend Shared ReadOnly VisaKeys() As String = {"acmYear", "acmNo", "acvNo", "acmNo1", "acvNo1", "acmNo2", "acvNo2", "acpPayYear", "acpPayNo", "acvSubNo"}

        ''' <summary>刪除撥還批次(cashDtl1)的明細；鍵值參數大於 0 時才當條件</summary>
        Public Shared Sub DeleteCashDtl1Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                                             Optional ByVal parAcmYear As Integer = 0, Optional ByVal parAcmNo As Integer = 0, Optional ByVal parAcvNo As Integer = 0,
                                             Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcvNo1 As Integer = 0, Optional ByVal parAcmNo2 As Integer = 0,
                                             Optional ByVal parAcvNo2 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0,
                                             Optional ByVal parAcvSubNo As Integer = 0,
                                             Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing,
                                             Optional ByVal parSqlCn As SqlConnection = Nothing)
            ' csmYear and csmNo are always in the condition, so a call cannot reach detail rows of
            ' another batch. With every key left at 0, all of that batch's details are deleted.
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            Dim strSql As String = "DELETE FROM cashDtl1 WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo"
            ' arrVal must list the values in exactly the VisaKeys order, because index i pairs
            ' each value with its column name.
            Dim arrVal() As Integer = {parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, parAcvSubNo}
            For i As Integer = 0 To arrVal.Length - 1
                ' Only positive values filter, so a key whose stored value is 0 cannot be singled
                ' out. For example, parAcmNo=12 with all other keys at 0 appends only " AND
                ' acmNo=@paracmNo".
                If arrVal(i) > 0 Then
                    strSql &= " AND " & VisaKeys(i) & "=@par" & VisaKeys(i)
                    para.Add(DBSQLTool.GetSqlParameter("@par" & VisaKeys(i), arrVal(i), SqlDbType.Int))
                End If
            Next
            ' The affected-row count is not checked, so deleting nothing is not an error.
            Cash1Exec(strSql, para, parSqlCm, parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>新增一筆撥還明細(cashDtl1)；parCsmOrderFlag 為明細序號（回寫 actPayVisa.FK_DetailNo）</summary>
        Public Shared Sub InsertCashDtl1Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                                             ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer,
                                             ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer,
                                             ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvSubNo As Integer,
                                             ByVal parAcmNoPrv As Integer, ByVal parCsmOrderFlag As Integer,
                                             Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing,
                                             Optional ByVal parSqlCn As SqlConnection = Nothing,
                                             Optional ByVal parCsmPassFlag As String = Nothing, Optional ByVal parCsmUnitPassFlag As String = Nothing,
                                             Optional ByVal parCsmRejectCause As String = Nothing, Optional ByVal parCsmUnitRejectCause As String = Nothing,
                                             Optional ByVal parCsmReturnFlag As String = Nothing, Optional ByVal parCsmUnitReturnFlag As String = Nothing,
                                             Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcvSubNo1 As Integer = 0)
            ' Unlike the delete, every key is written even when it is 0, so each new row has all
            ' ten key columns filled.
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            Dim arrVal() As Integer = {parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, parAcvSubNo}
            For i As Integer = 0 To arrVal.Length - 1
                ' Parameter names are "@par" plus the key name, which matches the VALUES list
                ' built below from the same array.
                para.Add(DBSQLTool.GetSqlParameter("@par" & VisaKeys(i), arrVal(i), SqlDbType.Int))
            Next
            ' acmNoPrv is stored as given. GetCashMain1DT uses it instead of acmNo, when it is
            ' non-zero, to find the payment row and payee.
            para.Add(DBSQLTool.GetSqlParameter("@parAcmNoPrv", parAcmNoPrv, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmOrderFlag", parCsmOrderFlag, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmPassFlag", parCsmPassFlag, SqlDbType.Char))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmUnitPassFlag", parCsmUnitPassFlag, SqlDbType.Char))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmRejectCause", parCsmRejectCause, SqlDbType.NVarChar))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmUnitRejectCause", parCsmUnitRejectCause, SqlDbType.NVarChar))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmReturnFlag", parCsmReturnFlag, SqlDbType.Char))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmUnitReturnFlag", parCsmUnitReturnFlag, SqlDbType.Char))
            para.Add(DBSQLTool.GetSqlParameter("@parAcpPayNo1", parAcpPayNo1, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parAcvSubNo1", parAcvSubNo1, SqlDbType.Int))
            ' The column list and the placeholders both come from VisaKeys, so adding or
            ' reordering a key changes both together. "@par" followed by String.Join(", @par",
            ' VisaKeys) gives "@paracmYear, @paracmNo, …, @paracvSubNo".
            Cash1Exec("INSERT INTO cashDtl1 (csmYear, csmNo, " & String.Join(", ", VisaKeys) & ", acmNoPrv, csmOrderFlag, csmPassFlag, csmUnitPassFlag," &
                      " csmRejectCause, csmUnitRejectCause, csmReturnFlag, csmUnitReturnFlag, acpPayNo1, acvSubNo1) VALUES (@parCsmYear, @parCsmNo, @par" &
                      String.Join(", @par", VisaKeys) & ", @parAcmNoPrv, @parCsmOrderFlag, @parCsmPassFlag, @parCsmUnitPassFlag, @parCsmRejectCause," &
                      " @parCsmUnitRejectCause, @parCsmReturnFlag, @parCsmUnitReturnFlag, @parAcpPayNo1, @parAcvSubNo1)", para, parSqlCm, parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>撥還主檔(cashMain1)新增、修改共用的參數</summary>
        Private Shared Function Cash1MainParams(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmKind As String,
                                                ByVal parCsmSDate As String, ByVal parCsmEDate As String, ByVal parCsmBatchNo As String,
                                                ByVal parCsmMemo As String, ByVal parCsmCnt As Integer, ByVal parCsmMoney As Double) As DBBaseTool.ParameterCollection
            ' Insert and update both start from this collection, so both write the nine base
            ' fields with the same parameter names and SQL types. The csmYear and csmNo parameters
            ' here also serve as the update's WHERE key.
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmKind", parCsmKind, SqlDbType.Char))
            ' Both dates go through Cash1Date, so blank or unreadable text becomes NULL instead of
            ' raising an error.
            para.Add(DBSQLTool.GetSqlParameter("@parCsmSDate", Cash1Date(parCsmSDate), SqlDbType.DateTime))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmEDate", Cash1Date(parCsmEDate), SqlDbType.DateTime))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmBatchNo", parCsmBatchNo, SqlDbType.VarChar))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmMemo", parCsmMemo, SqlDbType.NVarChar))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmCnt", parCsmCnt, SqlDbType.Int))
            ' The Double amount is sent as a Decimal parameter.
            para.Add(DBSQLTool.GetSqlParameter("@parCsmMoney", parCsmMoney, SqlDbType.Decimal))
            Return para
        End Function

        ''' <summary>新增撥還主檔(cashMain1)；成功傳回 "Y"（錯誤丟出例外）</summary>
        Public Shared Function InsertCashMain1Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmKind As String,
                                                   ByVal parCsmSDate As String, ByVal parCsmEDate As String, ByVal parCsmBatchNo As String,
                                                   ByVal parCsmMemo As String, ByVal parCsmCnt As Integer, ByVal parCsmMoney As Double,
                                                   Optional ByVal par10 As Object = Nothing, Optional ByVal par11 As Object = Nothing,
                                                   Optional ByVal par12 As Integer = 0, Optional ByVal par13 As Boolean = False,
                                                   Optional ByVal parCreateUser As String = Nothing, Optional ByVal par15 As Boolean = False,
                                                   Optional ByVal par16 As Object = Nothing, Optional ByVal par17 As Object = Nothing,
                                                   Optional ByVal par18 As Object = Nothing, Optional ByVal par19 As Object = Nothing,
                                                   Optional ByVal par20 As Object = Nothing, Optional ByVal par21 As Object = Nothing,
                                                   Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing,
                                                   Optional ByVal parSqlCn As SqlConnection = Nothing) As String
            ' Only the nine base fields, the creator and the time are written. The review and
            ' unit-confirmation columns are left out, and GetCashMain1DT's ISNULL reads their
            ' flags back as '0'.
            Dim para As DBBaseTool.ParameterCollection = Cash1MainParams(parCsmYear, parCsmNo, parCsmKind, parCsmSDate, parCsmEDate, parCsmBatchNo, parCsmMemo, parCsmCnt, parCsmMoney)
            para.Add(DBSQLTool.GetSqlParameter("@parCreateUser", parCreateUser, SqlDbType.NVarChar))
            ' Creation time comes from the application's clock via Now, while the CashMain insert
            ' uses the database's GETDATE().
            para.Add(DBSQLTool.GetSqlParameter("@parNow", Now, SqlDbType.DateTime))
            Cash1Exec("INSERT INTO cashMain1 (csmYear, csmNo, csmKind, csmSDate, csmEDate, csmBatchNo, csmMemo, csmCnt, csmMoney, csmCreateUser, csmCreateDate)" &
                      " VALUES (@parCsmYear, @parCsmNo, @parCsmKind, @parCsmSDate, @parCsmEDate, @parCsmBatchNo, @parCsmMemo, @parCsmCnt, @parCsmMoney, @parCreateUser, @parNow)",
                      para, parSqlCm, parSqlCn, parSqlTrans)
            ' "Y" is returned without checking how many rows were inserted.
            Return "Y"
        End Function

        ''' <summary>修改撥還主檔(cashMain1)；有給審核(18–21)或單位確認(25–28)旗標時一併寫入其人員、日期、時間</summary>
        Public Shared Sub EditCashMain1Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmKind As String,
                                            ByVal parCsmSDate As String, ByVal parCsmEDate As String, ByVal parCsmBatchNo As String,
                                            ByVal parCsmMemo As String, ByVal parCsmCnt As Integer, ByVal parCsmMoney As Double,
                                            Optional ByVal par10 As Object = Nothing, Optional ByVal par11 As Object = Nothing,
                                            Optional ByVal par12 As Integer = 0, Optional ByVal par13 As Boolean = False,
                                            Optional ByVal parCreateUser As String = Nothing, Optional ByVal par15 As Boolean = False,
                                            Optional ByVal parModifyUser As String = Nothing, Optional ByVal par17 As Object = Nothing,
                                            Optional ByVal parCsmPassFlag As String = Nothing, Optional ByVal parCsmPassDate As Object = Nothing,
                                            Optional ByVal parCsmPassTime As Object = Nothing, Optional ByVal parCsmPassUser As String = Nothing,
                                            Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing,
                                            Optional ByVal parSqlCn As SqlConnection = Nothing,
                                            Optional ByVal parCsmUnitPassFlag As String = Nothing, Optional ByVal parCsmUnitPassDate As Object = Nothing,
                                            Optional ByVal parCsmUnitPassTime As Object = Nothing, Optional ByVal parCsmUnitPassUser As String = Nothing,
                                            Optional ByVal parStatus As String = Nothing)
            ' csmYear and csmNo appear only in the WHERE clause, so this method cannot move a
            ' record to another key. csmCreateUser is not touched.
            Dim para As DBBaseTool.ParameterCollection = Cash1MainParams(parCsmYear, parCsmNo, parCsmKind, parCsmSDate, parCsmEDate, parCsmBatchNo, parCsmMemo, parCsmCnt, parCsmMoney)
            para.Add(DBSQLTool.GetSqlParameter("@parModifyUser", parModifyUser, SqlDbType.NVarChar))
            ' The modify time is taken once from the application clock and shared by every column
            ' set in this call.
            para.Add(DBSQLTool.GetSqlParameter("@parNow", Now, SqlDbType.DateTime))
            Dim strSql As String = "UPDATE cashMain1 SET csmKind=@parCsmKind, csmSDate=@parCsmSDate, csmEDate=@parCsmEDate, csmBatchNo=@parCsmBatchNo," &
                " csmMemo=@parCsmMemo, csmCnt=@parCsmCnt, csmMoney=@parCsmMoney, csmModifyUser=@parModifyUser, csmModifyDate=@parNow"
            '總務審核（旗標 "" 表未審核，存 '0'）
            If parCsmPassFlag IsNot Nothing Then
                ' Nothing leaves these four columns untouched. Any other value, even "", rewrites
                ' all four together, so a blank date or time is stored as NULL.
                strSql &= ", csmPassFlag=@parCsmPassFlag, csmPassDate=@parCsmPassDate, csmPassTime=@parCsmPassTime, csmPassUser=@parCsmPassUser"
                ' Only exactly "1" stores '1'; "", "0" and "Y" all store '0'.
                para.Add(DBSQLTool.GetSqlParameter("@parCsmPassFlag", IIf(parCsmPassFlag = "1", "1", "0"), SqlDbType.Char))
                para.Add(DBSQLTool.GetSqlParameter("@parCsmPassDate", Cash1Date(parCsmPassDate), SqlDbType.DateTime))
                ' The time also goes through Cash1Date into a DateTime parameter, so it is read by
                ' the same rules as a date.
                para.Add(DBSQLTool.GetSqlParameter("@parCsmPassTime", Cash1Date(parCsmPassTime), SqlDbType.DateTime))
                para.Add(DBSQLTool.GetSqlParameter("@parCsmPassUser", parCsmPassUser, SqlDbType.NVarChar))
            End If
            '單位主管確認
            If parCsmUnitPassFlag IsNot Nothing Then
                ' This works like the review block but on the unit-confirmation columns. The two
                ' blocks are independent, so either one can be set alone.
                strSql &= ", csmUnitPassFlag=@parCsmUnitPassFlag, csmUnitPassDate=@parCsmUnitPassDate, csmUnitPassTime=@parCsmUnitPassTime, csmUnitPassUser=@parCsmUnitPassUser"
                para.Add(DBSQLTool.GetSqlParameter("@parCsmUnitPassFlag", IIf(parCsmUnitPassFlag = "1", "1", "0"), SqlDbType.Char))
                para.Add(DBSQLTool.GetSqlParameter("@parCsmUnitPassDate", Cash1Date(parCsmUnitPassDate), SqlDbType.DateTime))
                para.Add(DBSQLTool.GetSqlParameter("@parCsmUnitPassTime", Cash1Date(parCsmUnitPassTime), SqlDbType.DateTime))
                para.Add(DBSQLTool.GetSqlParameter("@parCsmUnitPassUser", parCsmUnitPassUser, SqlDbType.NVarChar))
            End If
            ' WHERE is appended last because every optional SET piece must come before it. If no
            ' row matches the key, nothing is updated and no error is raised.
            Cash1Exec(strSql & " WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", para, parSqlCm, parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>設定 actPay.acpGroupNo（撥還群組編號）；給舊值時只改仍為舊值的資料（刪除/修改時釋放）。成功傳回 "Y"</summary>
        Public Shared Function UpdateActPayGroupNoData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer,
                                                       ByVal parAcpPayNo As Integer, ByVal parAcpGroupNo As String,
                                                       Optional ByVal parOldAcpGroupNo As String = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing,
                                                       Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
            ' The update targets one payment by its year, number, pay year and pay number.
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parAcpPayNo", parAcpPayNo, SqlDbType.Int))
            ' Appending "" turns Nothing into "", so clearing a group writes an empty string
            ' rather than NULL.
            para.Add(DBSQLTool.GetSqlParameter("@parAcpGroupNo", parAcpGroupNo & "", SqlDbType.VarChar))
            Dim strSql As String = "UPDATE actPay SET acpGroupNo=@parAcpGroupNo WHERE acmYear=@parAcmYear AND acmNo=@parAcmNo AND acpPayYear=@parAcpPayYear AND acpPayNo=@parAcpPayNo"
            ' This guard protects release or reassignment: with an old value of "G1", a payment
            ' that already carries another group number is left alone. One batch therefore cannot
            ' clear a payment that another batch has claimed.
            If parOldAcpGroupNo & "" <> "" Then
                strSql &= " AND acpGroupNo=@parOldAcpGroupNo"
                para.Add(DBSQLTool.GetSqlParameter("@parOldAcpGroupNo", parOldAcpGroupNo, SqlDbType.VarChar))
            End If
            Cash1Exec(strSql, para, parSqlCm, parSqlCn, parSqlTrans)
            ' "Y" is returned even when the guard matched no row.
            Return "Y"
        End Function
    End Class
End Namespace
