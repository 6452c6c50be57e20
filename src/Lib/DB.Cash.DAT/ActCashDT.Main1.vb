Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class ActCashDT
        ''' <summary>
        ''' 撥還主檔清單（cashMain1 C1，撥還動支單號 cashOrderNo O）。parCsmNo=0 為全部；parCsmMonth 為 0 或空白不限月份；
        ''' parCsCode 為帶引號之類別清單（'A','B'）；parWhereTxt 以 " AND …" 附加於條件後。
        ''' 類別取自動支單號，收款人取自明細付款之收款人（cashRoster.crName=actPay.acpPayName）。
        ''' </summary>
        Public Shared Function GetCashMain1DT(ByVal parCsmYear As Integer, ByVal parCsmKind As String, ByVal parCsmNo As Integer,
                                              Optional ByVal parCsmSDate As String = Nothing, Optional ByVal parCsmEDate As String = Nothing,
                                              Optional ByVal parCsmMemo As String = Nothing, Optional ByVal parSelectTxt As String = Nothing,
                                              Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing,
                                              Optional ByVal parCsmUnitNo As String = Nothing, Optional ByVal parCsmMonth As String = Nothing,
                                              Optional ByVal parCreateUser As String = Nothing, Optional ByVal parCsCode As String = Nothing) As DataTable
            ' Unlike the main-record list, year and kind are always filtered here. Every other
            ' condition is appended only when its input is given.
            Dim para As New DBBaseTool.ParameterCollection
            ' csCode is '' when no phase '1' order row exists. crCode follows each cashDtl1 detail
            ' to its actPay row, using acmNoPrv when it is non-zero; NULLIF turns 0 into NULL so
            ' that ISNULL falls back to acmNo. It then matches the payee name against the roster
            ' under the order's class. MIN picks one code when several match, and '' is returned
            ' when none match. The pass flags read as '0' when NULL.
            Dim strSql As String = "SELECT C1.csmYear, C1.csmNo, C1.csmBatchNo, ISNULL(O.cnOrderBatchNo, C1.csmBatchNo) AS BatchNo," &
                " C1.csmKind AS cskKind, datepart(month, C1.csmSDate) AS MTH, C1.csmCnt, C1.csmMoney, C1.csmSDate, C1.csmEDate, C1.csmMemo," &
                " ISNULL(O.csCode,'') AS csCode, ISNULL((SELECT MIN(R.crCode) FROM cashDtl1 D JOIN actPay P ON P.acmYear=D.acmYear" &
                " AND P.acmNo=ISNULL(NULLIF(D.acmNoPrv,0),D.acmNo) AND P.acpPayYear=D.acpPayYear AND P.acpPayNo=D.acpPayNo" &
                " JOIN cashRoster R ON R.crName=P.acpPayName AND R.csCode=O.csCode WHERE D.csmYear=C1.csmYear AND D.csmNo=C1.csmNo),'') AS crCode," &
                " ISNULL(C1.csmPassFlag,'0') AS csmPassFlag, C1.csmPassUser, C1.csmPassDate, ISNULL(C1.csmUnitPassFlag,'0') AS csmUnitPassFlag," &
                " C1.csmUnitPassUser, C1.csmUnitPassDate, ISNULL(C1.UnitPassFlag,'') AS UnitPassFlag, ISNULL(C1.csmPayNameKind,'0') AS csmPayNameKind," &
                " C1.csmCreateUser" &
                " FROM cashMain1 C1 LEFT JOIN cashOrderNo O ON O.cnYear=C1.csmYear AND O.csmNo=C1.csmNo AND O.cnPhase='1'" &
                " WHERE C1.csmYear=@parCsmYear AND C1.csmKind=@parCsmKind"
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmKind", parCsmKind, SqlDbType.Char))
            If parCsmNo > 0 Then
                strSql &= " AND C1.csmNo=@parCsmNo"
                para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            End If
            ' Val on "" gives 0, so blank or non-numeric input adds no month filter, while "7"
            ' keeps start dates in month 7. Rows with a NULL start date drop out whenever this
            ' filter is on.
            If Val(parCsmMonth & "") > 0 Then
                strSql &= " AND datepart(month, C1.csmSDate)=@parMonth"
                para.Add(DBSQLTool.GetSqlParameter("@parMonth", CInt(Val(parCsmMonth)), SqlDbType.Int))
            End If
            ' Cash1Date runs twice, once for the test and once for the value. A blank or
            ' unreadable start bound silently drops the condition instead of raising an error.
            If BaseCash.Cash1Date(parCsmSDate) IsNot Nothing Then
                strSql &= " AND C1.csmSDate>=@parSDate"
                para.Add(DBSQLTool.GetSqlParameter("@parSDate", BaseCash.Cash1Date(parCsmSDate), SqlDbType.DateTime))
            End If
            ' The end bound is compared with csmSDate, so both bounds limit the batch start date.
            If BaseCash.Cash1Date(parCsmEDate) IsNot Nothing Then
                strSql &= " AND C1.csmSDate<=@parEDate"
                para.Add(DBSQLTool.GetSqlParameter("@parEDate", BaseCash.Cash1Date(parCsmEDate), SqlDbType.DateTime))
            End If
            If parCsmMemo & "" <> "" Then
                strSql &= " AND C1.csmMemo LIKE @parMemo"
                para.Add(DBSQLTool.GetSqlParameter("@parMemo", "%" & parCsmMemo & "%", SqlDbType.NVarChar))
            End If
            If parCreateUser & "" <> "" Then
                strSql &= " AND C1.csmCreateUser=@parCreateUser"
                para.Add(DBSQLTool.GetSqlParameter("@parCreateUser", parCreateUser, SqlDbType.NVarChar))
            End If
            '類別清單：'A','B' 逐一成參數
            If parCsCode & "" <> "" Then strSql &= " AND ISNULL(O.csCode,'')" & InList(parCsCode, "parCs", para)
            ' As in GetCashMainDT, parWhereTxt must start with " AND", and a blank order text
            ' sorts by csmNo.
            strSql &= parWhereTxt & " ORDER BY " & IIf(parOrderTxt & "" = "", "C1.csmNo", parOrderTxt)
            Dim dt As DataTable = DBSQLTool.GetDBTable(strSql, para, Nothing, Nothing)
            '審核日期以西元 yyyy/MM/dd 文字傳回（頁面以 "/" 拆開轉民國）
            For Each strCol As String In New String() {"csmPassDate", "csmUnitPassDate"}
                ' A DataColumn's type cannot be changed once the table holds rows. So a new string
                ' column is added and filled, the date column is removed, and the new one is
                ' renamed back. Callers see the same column names, but with text values.
                dt.Columns.Add(strCol & "Txt")
                For Each dr As DataRow In dt.Rows
                    ' NULL dates stay DBNull in the text column. InvariantCulture keeps "/" as the
                    ' separator whatever the thread culture is.
                    If Not IsDBNull(dr(strCol)) Then dr(strCol & "Txt") = CDate(dr(strCol)).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
                Next
                dt.Columns.Remove(strCol)
                ' The rename must come after the removal; renaming first would clash with the
                ' existing column of the same name.
                dt.Columns(strCol & "Txt").ColumnName = strCol
            Next
            Return dt
        End Function
    End Class
End Namespace
