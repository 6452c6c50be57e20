Imports System.Net.Mail
Imports MyDBTools

Namespace Global.DB.Cash.DAT
    Partial Public Class cashPayName1
        ''' <summary>合併轉帳批次清單：該年度、該種類之批次，可依申請日期（西元 yyyy/MM/dd）、撥還批號、受款人代碼篩選</summary>
        Public Shared Function SelectCashPayName1DT(ByVal parCsmYear As Integer, ByVal parCsmKind As String, ByVal parUserName As String, ByVal parUnitNo As String,
                                                    ByVal parSDate As String, ByVal parEDate As String, ByVal parCsmBatchNo As String, ByVal parPayCode As String) As DataTable
            Dim para As New DBBaseTool.ParameterCollection
            ' Count and money come from correlated subqueries per batch rather than a join, so
            ' there stays one output row per cashPayName1 row. A batch with no list rows shows
            ' csmCnt 0 and a null csmMoney.
            Dim strSql As String = "SELECT P.csmYear, P.csmMainNo, M.csmBatchNo, CONVERT(varchar(10), M.csmSDate, 111) AS csmSDate," &
                " (SELECT COUNT(*) FROM cashPayNameList1 L WHERE L.csmYear=P.csmYear AND L.csmMainNo=P.csmMainNo) AS csmCnt," &
                " (SELECT SUM(L.payMoney) FROM cashPayNameList1 L WHERE L.csmYear=P.csmYear AND L.csmMainNo=P.csmMainNo) AS csmMoney," &
                " P.csmAccNo, ISNULL(P.csmBillFlag,'0') AS csmBillFlag, ISNULL(M.csmPassFlag,'0') AS csmPassFlag" &
                " FROM cashPayName1 P JOIN cashMain1 M ON M.csmYear=P.csmYear AND M.csmNo=P.csmNo WHERE P.csmYear=@parCsmYear"
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            ' Each optional filter appends its condition and its parameter together; an empty
            ' string adds no filter.
            If parCsmKind <> "" Then
                strSql &= " AND M.csmKind=@parCsmKind"
                para.Add(DBSQLTool.GetSqlParameter("@parCsmKind", parCsmKind, SqlDbType.VarChar))
            End If
            ' Text that StrToDate cannot read is treated as no lower bound, not as an error.
            If ToolsFun.WebDateFun.StrToDate(parSDate) IsNot Nothing Then
                strSql &= " AND M.csmSDate>=@parSDate"
                para.Add(DBSQLTool.GetSqlParameter("@parSDate", CDate(ToolsFun.WebDateFun.StrToDate(parSDate)), SqlDbType.DateTime))
            End If
            If ToolsFun.WebDateFun.StrToDate(parEDate) IsNot Nothing Then
                strSql &= " AND M.csmSDate<@parEDate"
                ' The end date is moved one day ahead and compared with <, so rows at any time on
                ' the end day itself still match.
                para.Add(DBSQLTool.GetSqlParameter("@parEDate", CDate(ToolsFun.WebDateFun.StrToDate(parEDate)).AddDays(1), SqlDbType.DateTime))
            End If
            If parCsmBatchNo <> "" Then
                strSql &= " AND M.csmBatchNo=@parCsmBatchNo"
                para.Add(DBSQLTool.GetSqlParameter("@parCsmBatchNo", parCsmBatchNo, SqlDbType.VarChar))
            End If
            If parPayCode <> "" Then
                ' EXISTS keeps one row per batch even when the payee code appears on several list
                ' rows of that batch.
                strSql &= " AND EXISTS (SELECT 1 FROM cashPayNameList1 L WHERE L.csmYear=P.csmYear AND L.csmMainNo=P.csmMainNo AND L.payCode=@parPayCode)"
                para.Add(DBSQLTool.GetSqlParameter("@parPayCode", parPayCode, SqlDbType.VarChar))
            End If
            Return DBSQLTool.GetDBTable(strSql & " ORDER BY P.csmMainNo", para, Nothing, Nothing)
        End Function

        ''' <summary>單一批次之匯款設定（csmAccNo、csmDate、csmUser、csmBillDate、csmBillFlag；日期為西元 yyyy/MM/dd）</summary>
        Public Shared Function SelectCashPayName1DT(ByVal parCsmYear As Integer, ByVal parCsmMainNo As Integer, ByVal parCsmNo As Integer) As DataTable
            Dim para As New DBBaseTool.ParameterCollection
            ' Style 111 in CONVERT renders the dates as yyyy/mm/dd text. Null dates stay null, and
            ' a null csmBillFlag reads as '0'.
            Dim strSql As String = "SELECT csmYear, csmMainNo, csmNo, csmAccNo, CONVERT(varchar(10), csmDate, 111) AS csmDate, csmUser," &
                " CONVERT(varchar(10), csmBillDate, 111) AS csmBillDate, ISNULL(csmBillFlag,'0') AS csmBillFlag FROM cashPayName1 WHERE csmYear=@parCsmYear"
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            '序號為 0 時不以該欄篩選
            If parCsmMainNo <> 0 Then
                strSql &= " AND csmMainNo=@parCsmMainNo"
                para.Add(DBSQLTool.GetSqlParameter("@parCsmMainNo", parCsmMainNo, SqlDbType.Int))
            End If
            ' With both numbers 0, every batch of the year is returned. CheckBillFlag passes 0 for
            ' csmMainNo so that it matches by csmNo alone.
            If parCsmNo <> 0 Then
                strSql &= " AND csmNo=@parCsmNo"
                para.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
            End If
            Return DBSQLTool.GetDBTable(strSql, para, Nothing, Nothing)
        End Function

        ''' <summary>儲存匯款設定（一列：csmYear、csmMainNo、csmAccNo、csmDate、csmUser、csmBillDate、csmBillFlag）；日期錯誤時擲回例外</summary>
        Public Shared Sub UpdateCashPayName1DT(ByVal parDT As DataTable)
            ' Only the first row is saved; an empty table throws before any parameter is built.
            Dim dr As DataRow = parDT.Rows(0)
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", CInt(dr("csmYear")), SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmMainNo", CInt(dr("csmMainNo")), SqlDbType.Int))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmAccNo", dr("csmAccNo").ToString, SqlDbType.VarChar))
            ' Both dates go through ToDateVal before the UPDATE runs, so a malformed date throws
            ' and nothing is written.
            para.Add(DBSQLTool.GetSqlParameter("@parCsmDate", ToDateVal(dr("csmDate").ToString), SqlDbType.DateTime))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmUser", dr("csmUser").ToString, SqlDbType.NVarChar))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmBillDate", ToDateVal(dr("csmBillDate").ToString), SqlDbType.DateTime))
            ' Any flag other than exactly '1', including blank or null, is stored as '0'.
            para.Add(DBSQLTool.GetSqlParameter("@parCsmBillFlag", If(dr("csmBillFlag").ToString = "1", "1", "0"), SqlDbType.Char))
            ' The key is csmYear plus csmMainNo. csmNo is left untouched, and no row is inserted
            ' when the key is absent.
            DBSQLTool.GetDBExec("UPDATE cashPayName1 SET csmAccNo=@parCsmAccNo, csmDate=@parCsmDate, csmUser=@parCsmUser, csmBillDate=@parCsmBillDate," &
                " csmBillFlag=@parCsmBillFlag WHERE csmYear=@parCsmYear AND csmMainNo=@parCsmMainNo", para, Nothing, Nothing)
        End Sub

        ''' <summary>日期文字轉日期；空白傳回 Nothing，格式錯誤擲回例外</summary>
        Private Shared Function ToDateVal(ByVal parDate As String) As Object
            ' Whitespace-only text counts as blank, so a cleared date field maps to Nothing
            ' instead of throwing; other unreadable text throws with the rejected text in the
            ' message.
            If parDate.Trim = "" Then Return Nothing
            Dim strDate As String = ToolsFun.WebDateFun.StrToDate(parDate)
            If strDate Is Nothing Then Throw New ArgumentException("日期格式錯誤：" & parDate)
            Return CDate(strDate)
        End Function

        ''' <summary>撥還批次（cashMain1 之 csmYear、csmNo）所屬合併轉帳已完成入帳時傳回不可異動之訊息，否則傳回 ""</summary>
        Public Shared Function CheckBillFlag(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer) As String
            ' Every cashPayName1 row linked to csmNo is checked. Any one with csmBillFlag '1'
            ' blocks changes, and a batch with no rows passes with "".
            Dim dt As DataTable = SelectCashPayName1DT(parCsmYear, 0, parCsmNo)
            For Each dr As DataRow In dt.Rows
                If dr("csmBillFlag").ToString = "1" Then Return "此批次已完成入帳，不可修改或刪除。"
            Next
            Return ""
        End Function

        ''' <summary>寄發批次之入帳通知單（每位有電子郵件之受款人一封，經 web.config 之郵件設定）；完成傳回 ""，否則傳回訊息</summary>
        Public Shared Function EmailSendBill(ByVal parCsmYear As Integer, ByVal parCsmMainNo As Integer, ByVal parSendKind As String) As String
            Dim para As New DBBaseTool.ParameterCollection
            para.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
            para.Add(DBSQLTool.GetSqlParameter("@parCsmMainNo", parCsmMainNo, SqlDbType.Int))
            ' Rows are grouped by email and payee name, so one message goes to each distinct pair
            ' with that payee's amounts summed. A list-row email overrides the cashPayeeBank one,
            ' and the <>'' test also drops nulls, since a comparison with null is never true.
            Dim dt As DataTable = DBSQLTool.GetDBTable("SELECT ISNULL(L.payEmail, B.payEmail) AS payEmail, L.payName, SUM(L.payMoney) AS payMoney, MAX(P.csmDate) AS csmDate, MAX(P.csmAccNo) AS csmAccNo" &
                " FROM cashPayName1 P JOIN cashPayNameList1 L ON L.csmYear=P.csmYear AND L.csmMainNo=P.csmMainNo" &
                " LEFT JOIN cashPayeeBank B ON B.payName=L.payName" &
                " WHERE P.csmYear=@parCsmYear AND P.csmMainNo=@parCsmMainNo AND ISNULL(L.payEmail, B.payEmail)<>'' GROUP BY ISNULL(L.payEmail, B.payEmail), L.payName", para, Nothing, Nothing)
            ' This returns before the SMTP client is created, so a batch with no addresses never
            ' touches the mail configuration.
            If dt.Rows.Count = 0 Then Return "此批次無受款人電子郵件，未寄發通知。"
            Try
                Using smtp As New SmtpClient()
                    '依 web.config 之 mailSettings 設定寄送方式（指定收信資料夾時寫入該資料夾）
                    Dim cfg As Net.Configuration.SmtpSection = CType(System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp"), Net.Configuration.SmtpSection)
                    ' Only the pickup-directory mode is copied explicitly. When it is set,
                    ' messages are written as files into that folder instead of being sent over
                    ' the network.
                    If cfg IsNot Nothing AndAlso cfg.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
                        smtp.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                        smtp.PickupDirectoryLocation = cfg.SpecifiedPickupDirectory.PickupDirectoryLocation
                    End If
                    ' Messages go out one at a time inside the single Try, so a failure stops the
                    ' loop. Earlier recipients have already received their notice, later ones get
                    ' nothing, and the caller sees only the error text.
                    For Each dr As DataRow In dt.Rows
                        ' A null transfer date drops the date phrase entirely. Otherwise the
                        ' phrase holds the date formatted yyyy/MM/dd, followed by a space.
                        Dim strDate As String = If(IsDBNull(dr("csmDate")), "", "於 " & CDate(dr("csmDate")).ToString("yyyy/MM/dd") & " ")
                        Using msg As New MailMessage()
                            msg.To.Add(dr("payEmail").ToString)
                            msg.Subject = "入帳通知單"
                            msg.BodyEncoding = Text.Encoding.UTF8
                            msg.SubjectEncoding = Text.Encoding.UTF8
                            ' Amounts use '#,0.##': 12345.5 prints as 12,345.5 and 1000 prints as
                            ' 1,000, with no trailing zeros.
                            msg.Body = dr("payName").ToString & " 您好：" & vbCrLf & "本機關已" & strDate & "匯入款項新臺幣 " &
                                CDec(dr("payMoney")).ToString("#,0.##") & " 元至您的帳戶，請查收。"
                            smtp.Send(msg)
                        End Using
                    Next
                End Using
            Catch ex As Exception
                ' Any exception, whether from configuration, address parsing or sending, is turned
                ' into a message string instead of propagating.
                Return "發送通知失敗!" & ex.Message
            End Try
            Return ""
        End Function
    End Class
End Namespace
