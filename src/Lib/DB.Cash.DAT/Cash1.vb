Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class Cash1
        ''' <summary>審核時逐筆更新一筆撥還明細(cashDtl1)：
        ''' 總務審核（parAccCommand 非 Nothing）：未退回明細之撥還旗標(csmReturnFlag)=parAccState1，並更新會計系統該年度傳票明細之審核與實占金額；
        ''' 單位主管確認（parUnitCommand 非 Nothing）：csmUnitPassFlag=parUnitState、csmUnitReturnFlag=parUnitState1</summary>
        Public Shared Sub GetUpdateData(ByVal parAccState As String, ByVal parUnitState As String, ByVal parAccState1 As String, ByVal parUnitState1 As String,
                                        ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                                        ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer,
                                        ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer,
                                        ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvSubNo As Integer,
                                        ByVal parAccCommand As String, ByVal parUnitCommand As String,
                                        ByVal parSqlCm As SqlCommand, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction,
                                        ByVal parModFlag As String, ByVal parAutoPass As String, ByVal parSendFlag As String,
                                        ByVal parAcpPayNo1 As Integer, ByVal parAcvSubNo1 As Integer)
            ' arrVal is matched to the key names by position and holds ten values. Every index
            ' read through arrKey must exist in arrVal, and the order of the values must follow
            ' the order of BaseCash.VisaKeys.
            Dim arrKey() As String = BaseCash.VisaKeys
            Dim arrVal() As Integer = {parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2, parAcpPayYear, parAcpPayNo, parAcvSubNo}
            Dim strKeys As String = ""
            For i As Integer = 0 To arrKey.Length - 1
                ' Each fragment keeps a {0} placeholder for a table alias, for example " AND
                ' {0}acmNo=@paracmNo". Formatting with "" leaves the bare column, and formatting
                ' with "PV." qualifies it for the subquery below. Key names must therefore contain
                ' no braces.
                strKeys &= " AND {0}" & arrKey(i) & "=@par" & arrKey(i)
            Next
            ' ISNULL maps missing acpPayNo1 or acvSubNo1 to 0, so a caller passing 0 matches
            ' detail rows where those columns are NULL.
            Dim strLine As String = " WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo AND ISNULL(acpPayNo1,0)=@parAcpPayNo1 AND ISNULL(acvSubNo1,0)=@parAcvSubNo1" & String.Format(strKeys, "")
            '每個命令各用一份參數
            Dim fnPara = Function(parState As String, parState1 As String) As DBBaseTool.ParameterCollection
                             Dim para As New DBBaseTool.ParameterCollection
                             para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
                             para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
                             For i As Integer = 0 To arrKey.Length - 1
                                 para.Add(DBSQLTool.GetSqlParameter("@par" & arrKey(i), arrVal(i), SqlDbType.Int))
                             Next
                             para.Add(DBSQLTool.GetSqlParameter("@parAcpPayNo1", parAcpPayNo1, SqlDbType.Int))
                             para.Add(DBSQLTool.GetSqlParameter("@parAcvSubNo1", parAcvSubNo1, SqlDbType.Int))
                             ' Any state other than "1", including Nothing, is sent as "0", so the
                             ' SET clauses only ever write '0' or '1'.
                             para.Add(DBSQLTool.GetSqlParameter("@parState", IIf(parState = "1", "1", "0"), SqlDbType.Char))
                             para.Add(DBSQLTool.GetSqlParameter("@parState1", IIf(parState1 = "1", "1", "0"), SqlDbType.Char))
                             Return para
                         End Function

            ' Only Nothing skips this branch; an empty command string still runs it. In the CASE,
            ' a NULL csmPassFlag counts as passed, so only an explicit '0' forces csmReturnFlag to
            ' '0'.
            If parAccCommand IsNot Nothing Then
                '總務審核：退回(csmPassFlag='0')之明細不撥還
                BaseCash.Cash1Exec("UPDATE cashDtl1 SET csmReturnFlag=CASE WHEN ISNULL(csmPassFlag,'1')='0' THEN '0' ELSE @parState1 END" & strLine,
                                                fnPara(parAccState, parAccState1), parSqlCm, parSqlCn, parSqlTrans)
                '會計系統實占金額（該年度傳票明細檔未建立時為錯誤 208）
                Dim strAcc As String = DB.BaseSql.DAT.PayVisaToAccData.AccVisaTable(parCsmYear)
                ' Passing copies F_ApplyMoney into F_PassMoney, and anything else writes 0. The
                ' EXISTS ties each accounting row to an actPayVisa row by visa and detail number
                ' plus every key from strKeys qualified with "PV.", so only rows belonging to this
                ' one detail line change.
                BaseCash.Cash1Exec("UPDATE " & strAcc & " SET F_IsPass=@parState, F_PassMoney=" & IIf(parAccState = "1", "F_ApplyMoney", "0") &
                                                " WHERE EXISTS (SELECT 1 FROM actPayVisa PV WHERE PV.FK_VisaNo=" & strAcc & ".FK_VisaNo AND PV.FK_DetailNo=" & strAcc & ".FK_DetailNo" &
                                                String.Format(strKeys, "PV.") & ")", fnPara(parAccState, parAccState1), parSqlCm, parSqlCn, parSqlTrans)
            End If
            ' This branch is independent of the one above; when both commands are given, the
            ' general-affairs updates run first and the unit-manager update follows in the same
            ' transaction.
            If parUnitCommand IsNot Nothing Then
                BaseCash.Cash1Exec("UPDATE cashDtl1 SET csmUnitPassFlag=@parState, csmUnitReturnFlag=@parState1" & strLine,
                                                fnPara(parUnitState, parUnitState1), parSqlCm, parSqlCn, parSqlTrans)
            End If
        End Sub
    End Class
End Namespace
