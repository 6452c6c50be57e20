Imports MyDBTools

Namespace Global.BIZ.Cash.DAT
    Partial Public Class CachChange
        ''' <summary>比對批次明細與來源付款憑證：來源已不存在之明細自批次刪除（parFlag "1"：cashDtl1，否則 cashDtl）</summary>
        Public Shared Sub CheckDiffrenceData(ByVal parCsmKind As String, ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                                             Optional ByVal parFlag As String = "", Optional ByVal parWorkStatus As String = Nothing)
            ' Any parFlag other than "1", including the empty default, selects cashDtl; the name
            ' is spliced into the SQL text because a table name cannot be a parameter.
            Dim strDtl As String = If(parFlag = "1", "cashDtl1", "cashDtl")
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            ' Deletes this batch's rows that have no actPayVisa row matching on every visa key; in
            ' cashDtl1 a row with a nonzero acpPayNo1 is kept even when its source is gone.
            DBSQLTool.GetDBExec("DELETE FROM " & strDtl & " WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo AND NOT EXISTS (SELECT 1 FROM actPayVisa V" &
                " WHERE " & DB.BaseSql.DAT.BaseFun.VisaKeyJoin(strDtl, "V") & ")" & If(parFlag = "1", " AND ISNULL(acpPayNo1,0)=0", ""), para, Nothing, Nothing)
        End Sub
    End Class
End Namespace
