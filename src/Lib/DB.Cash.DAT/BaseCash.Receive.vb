Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class BaseCash
        ''' <summary>刪除領用主檔</summary>
        Public Shared Sub DeleteCashMainData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal parCsmSDate As String = Nothing, Optional ByVal parCsmEDate As String = Nothing,
                                             Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parCsmCnt As Double = 0, Optional ByVal parCsmMoney As Double = 0,
                                             Optional ByVal par8 As Object = Nothing, Optional ByVal par9 As Object = Nothing, Optional ByVal par10 As Object = 0, Optional ByVal par11 As Boolean = False,
                                             Optional ByVal parUser As String = Nothing, Optional ByVal par13 As Boolean = False, Optional ByVal par14 As Object = Nothing, Optional ByVal par15 As Object = Nothing,
                                             Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            ' Only the CashMain row is deleted; the batch's cashDtl rows are untouched.
            ' DeleteCashDtlData removes them all when acmNo1, acvNo1, acmNo2 and acvNo2 are -1 and
            ' the other keys are 0.
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            ' The command supplies only the connection. The transaction is taken from parSqlTrans,
            ' so a caller inside a transaction must pass it explicitly.
            DBSQLTool.GetDBExec("DELETE FROM CashMain WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", para, If(parSqlCm Is Nothing, Nothing, parSqlCm.Connection), parSqlTrans)
        End Sub

        ''' <summary>刪除領用明細；鍵值 0（acmNo1/acvNo1/acmNo2/acvNo2 為 -1）表示不限</summary>
        Public Shared Sub DeleteCashDtlData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer,
                                            ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer,
                                            ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvSubNo As Integer,
                                            ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, Optional ByVal parSqlCn As SqlConnection = Nothing)
            Dim para As New DBBaseTool.ParameterCollection
            Dim strSql As String = "DELETE FROM cashDtl WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo"
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            ' Values are listed in VisaKeys order so the loop can pair each value with its column
            ' name.
            Dim arrVal() As Integer = {parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, parAcvSubNo}
            For intX As Integer = 0 To VisaKeys.Length - 1
                ' Positions 3 to 6 (acmNo1, acvNo1, acmNo2, acvNo2) filter from 0 upward, because
                ' 0 is a real value for them, so -1 means any. The other keys filter only when
                ' positive. For example, parAcmNo1=0 adds " AND acmNo1=@paracmNo1" with value 0,
                ' while parAcmNo=0 adds nothing.
                If arrVal(intX) > If(intX >= 3 AndAlso intX <= 6, -1, 0) Then
                    strSql &= " AND " & VisaKeys(intX) & "=@par" & VisaKeys(intX)
                    para.Add(DBSQLTool.GetSqlParameter("@par" & VisaKeys(intX), arrVal(intX), SqlDbType.Int))
                End If
            Next
            ' An explicit connection takes precedence; otherwise parSqlCm must be given so it can
            ' lend its connection.
            DBSQLTool.GetDBExec(strSql, para, If(parSqlCn, parSqlCm.Connection), parSqlTrans)
        End Sub

        ''' <summary>新增一筆領用明細</summary>
        Public Shared Sub InsertCashDtlData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer,
                                            ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer,
                                            ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvSubNo As Integer,
                                            ByVal parSqlCm As SqlCommand, ByVal parSqlTrans As SqlTransaction, ByVal parSqlCn As SqlConnection,
                                            Optional ByVal parAcmNoPrv As Integer = 0, Optional ByVal parOrderFlag As Integer = 0)
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            ' Every key is inserted even when it is 0, matching the cashDtl1 insert.
            Dim arrVal() As Integer = {parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, parAcvSubNo}
            For intX As Integer = 0 To VisaKeys.Length - 1
                para.Add(DBSQLTool.GetSqlParameter("@par" & VisaKeys(intX), arrVal(intX), SqlDbType.Int))
            Next
            ' acmNoPrv and the order flag are stored as 0 when the caller leaves them out.
            para.Add(DBSQLTool.GetSqlParameter("@parAcmNoPrv", parAcmNoPrv, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parOrderFlag", parOrderFlag, SqlDbType.Int))
            ' The column and placeholder lists are both built from VisaKeys, which keeps them
            ' aligned.
            DBSQLTool.GetDBExec("INSERT INTO cashDtl (csmYear, csmNo, " & String.Join(", ", VisaKeys) & ", acmNoPrv, csmOrderFlag) VALUES (@parCsmYear, @parCsmNo, @par" &
                                String.Join(", @par", VisaKeys) & ", @parAcmNoPrv, @parOrderFlag)", para, If(parSqlCn, parSqlCm.Connection), parSqlTrans)
        End Sub

        ''' <summary>新增領用主檔（日期為民國或西元文字）；種類、類別取自動支單號，收款人取自明細付款人在該類別之名冊；成功傳回 "Y"</summary>
        Public Shared Function InsertCashMainData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmSDate As String, ByVal parCsmEDate As String,
                                                  ByVal parCsmMemo As String, ByVal parCsmCnt As Double, ByVal parCsmMoney As Double,
                                                  Optional ByVal par8 As Object = Nothing, Optional ByVal par9 As Object = Nothing, Optional ByVal par10 As Object = 0, Optional ByVal par11 As Boolean = False,
                                                  Optional ByVal parUser As String = Nothing, Optional ByVal par13 As Boolean = False, Optional ByVal par14 As Object = Nothing, Optional ByVal par15 As Object = Nothing,
                                                  Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing,
                                                  Optional ByVal parBatchNo As String = Nothing, Optional ByVal parPayDate As String = Nothing) As String
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            ' Dates go straight through StrToDate, without the Date pass-through or the
            ' Date.TryParse fallback that Cash1Date adds.
            para.Add(DBSQLTool.GetSqlParameter("@parSDate", ToolsFun.WebDateFun.StrToDate(parCsmSDate), SqlDbType.DateTime))
            para.Add(DBSQLTool.GetSqlParameter("@parEDate", ToolsFun.WebDateFun.StrToDate(parCsmEDate), SqlDbType.DateTime))
            para.Add(DBSQLTool.GetSqlParameter("@parMemo", parCsmMemo & "", SqlDbType.NVarChar))
            ' CInt rounds the Double count to the nearest integer, with halves going to even: 2.5
            ' becomes 2 and 3.5 becomes 4.
            para.Add(DBSQLTool.GetSqlParameter("@parCnt", CInt(parCsmCnt), SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parMoney", CDec(parCsmMoney), SqlDbType.Decimal))
            para.Add(DBSQLTool.GetSqlParameter("@parBatchNo", parBatchNo, SqlDbType.VarChar))
            para.Add(DBSQLTool.GetSqlParameter("@parPayDate", ToolsFun.WebDateFun.StrToDate(parPayDate), SqlDbType.DateTime))
            para.Add(DBSQLTool.GetSqlParameter("@parUser", parUser, SqlDbType.NVarChar))
            ' INSERT … SELECT fills kind and class from the batch's phase '0' order row, or NULL
            ' when there is none; a duplicate order row makes a scalar subquery fail. crCode joins
            ' cashDtl details to actPay on acmNo directly, unlike the acmNoPrv-aware cashDtl1
            ' lookup. It matches payee names within the order's class and takes the MIN. The
            ' batch's details must therefore be inserted before this main row for crCode to be
            ' filled.
            Dim intCnt As Integer = DBSQLTool.GetDBExec("INSERT INTO CashMain (csmYear, csmNo, csmKind, csCode, crCode, csmSDate, csmEDate, csmMemo, csmCnt, csmMoney, csmBatchNo, csmPayDate, csmCreateUser, csmCreateDate)" &
                " SELECT @parCsmYear, @parCsmNo," &
                " (SELECT cskKind FROM cashOrderNo WHERE cnYear=@parCsmYear AND csmNo=@parCsmNo AND cnPhase='0')," &
                " (SELECT csCode FROM cashOrderNo WHERE cnYear=@parCsmYear AND csmNo=@parCsmNo AND cnPhase='0')," &
                " (SELECT MIN(R.crCode) FROM cashDtl D JOIN actPay P ON P.acmYear=D.acmYear AND P.acmNo=D.acmNo AND P.acpPayYear=D.acpPayYear AND P.acpPayNo=D.acpPayNo" &
                " JOIN cashRoster R ON R.crName=P.acpPayName AND R.csCode=(SELECT csCode FROM cashOrderNo WHERE cnYear=@parCsmYear AND csmNo=@parCsmNo AND cnPhase='0')" &
                " WHERE D.csmYear=@parCsmYear AND D.csmNo=@parCsmNo)," &
                " @parSDate, @parEDate, @parMemo, @parCnt, @parMoney, @parBatchNo, @parPayDate, @parUser, GETDATE()",
                para, If(parSqlCn, If(parSqlCm Is Nothing, Nothing, parSqlCm.Connection)), parSqlTrans)
            ' Any affected-row count other than 1 is reported as "N" rather than raised as an
            ' error.
            Return If(intCnt = 1, "Y", "N")
        End Function
    End Class
End Namespace
