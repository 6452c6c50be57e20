Imports System.Data.SqlClient

Namespace Global.DB.SystemData.DAT
    Public Class SysDataDT
        ''' <summary>取選單資料（PK_MnuNo、mnuMode）；查無或 MenuID 非數字時傳回空的 SortedList</summary>
        Public Shared Function GetMenuModeDT(ByVal parMenuID As String) As SortedList
            Dim objList As New SortedList
            Dim intMnuNo As Integer
            ' A non-numeric or out-of-range MenuID returns an empty list without querying the
            ' database.
            If Not Integer.TryParse(parMenuID, intMnuNo) Then Return objList
            Dim para As New MyDBTools.DBBaseTool.ParameterCollection
            para.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parMnuNo", intMnuNo, SqlDbType.Int))
            Dim dt As DataTable = MyDBTools.DBSQLTool.GetDBTable("SELECT PK_MnuNo, mnuMode FROM sysMenu WHERE PK_MnuNo=@parMnuNo", para, Nothing, Nothing)
            ' When no menu row matches, the list stays empty, and callers reading "mnuMode" get
            ' Nothing.
            If dt.Rows.Count > 0 Then
                ' Values are stored raw, so a null mnuMode arrives as DBNull.
                objList("PK_MnuNo") = dt.Rows(0)(0)
                objList("mnuMode") = dt.Rows(0)(1)
            End If
            Return objList
        End Function
    End Class
End Namespace
