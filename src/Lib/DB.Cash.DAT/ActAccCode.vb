Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class ActAccCode
        ''' <summary>計畫+單位於無用途別時可支領之會計科目</summary>
        Public Shared Function GetNonOutlayCodeDT(ByVal parAcmYear As Integer, ByVal parPlanCode As String, ByVal parUnitNo As String) As DataTable
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parYear", parAcmYear, SqlDbType.Int))
            ' Appending "" turns Nothing into '', so a missing plan code or unit matches only
            ' empty-string columns, never NULL ones.
            para.Add(DBSQLTool.GetSqlParameter("@parPlanCode", parPlanCode & "", SqlDbType.VarChar))
            para.Add(DBSQLTool.GetSqlParameter("@parUnitNo", parUnitNo & "", SqlDbType.VarChar))
            ' Returns only accCode, one row per matching cashNonOutlay row, with no DISTINCT and
            ' no ordering.
            Return DBSQLTool.GetDBTable("SELECT accCode FROM cashNonOutlay WHERE acmYear=@parYear AND plnPlanCode=@parPlanCode AND unitNo=@parUnitNo", para, Nothing, Nothing)
        End Function
    End Class
End Namespace
