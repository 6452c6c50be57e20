Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class CtrlSet
        ''' <summary>審核（單位主管）使用者可審之類別（cashSortUser）：csCode、csName</summary>
        Public Shared Function GetCashSortUserDT(ByVal CsKind As String, ByVal UsrNo As String) As DataTable
            Dim para As New DBBaseTool.ParameterCollection
            ' The kind is sent as Char, unlike the VarChar used for kinds elsewhere in CtrlSet.
            para.Add(DBSQLTool.GetSqlParameter("@parCsKind", CsKind, SqlDbType.Char))
            para.Add(DBSQLTool.GetSqlParameter("@parUser", UsrNo, SqlDbType.NVarChar))
            ' The inner join drops cashSortUser rows whose csCode has no cashSort entry, so a user
            ' can hold a code that never shows in this list.
            Return DBSQLTool.GetDBTable("SELECT U.csCode, S.csName, U.cupCskUser FROM cashSortUser U JOIN cashSort S ON S.csCode=U.csCode" &
                                        " WHERE U.cskKind=@parCsKind AND U.cupCskUser=@parUser ORDER BY U.csCode", para, Nothing, Nothing)
        End Function

        ''' <summary>所有收款人：crCode、crName</summary>
        Public Shared Function GetCashRosterDT() As DataTable
            ' No filter by kind or category; every payee in cashRoster is returned.
            Return DBSQLTool.GetDBTable("SELECT crCode, crName FROM cashRoster ORDER BY crCode", Nothing, Nothing, Nothing)
        End Function

        ''' <summary>所有類別：csCode、csName</summary>
        Public Shared Function GetCashSortDT() As DataTable
            ' No filter by kind; every category in cashSort is returned.
            Return DBSQLTool.GetDBTable("SELECT csCode, csName FROM cashSort ORDER BY csCode", Nothing, Nothing, Nothing)
        End Function
    End Class
End Namespace
