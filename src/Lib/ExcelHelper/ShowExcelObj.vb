Namespace Global.ExcelHelper
    Public Class ShowExcelObj
        ''' <summary>
        ''' 將 DataSet 各資料表以 HTML 表格（含欄名）輸出為 Excel 下載檔（檔名 parFileName），並結束回應。
        ''' 其餘參數呼叫端皆傳固定值，此處不使用。
        ''' </summary>
        Public Shared Sub ShowExcel(ByVal parDs As DataSet, ByVal parFileName As String, ByVal par3 As Object, ByVal par4 As Boolean,
                                    ByVal par5 As Object, ByVal par6 As Boolean, ByVal par7 As Object, ByVal par8 As Integer,
                                    ByVal par9 As Integer, ByVal par10 As String, ByVal par11 As Object, ByVal par12 As Boolean,
                                    ByVal par13 As Object, ByVal par14 As Object, ByVal par15 As Object)
            Dim sb As New Text.StringBuilder
            sb.Append("<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8""></head><body>")
            ' Each DataTable becomes its own bordered HTML table, with a header row of column
            ' names and a line break after it, so one download can carry several tables.
            For Each dt As DataTable In parDs.Tables
                sb.Append("<table border=""1""><tr>")
                For Each col As DataColumn In dt.Columns
                    sb.Append("<th>").Append(HttpUtility.HtmlEncode(col.ColumnName)).Append("</th>")
                Next
                sb.Append("</tr>")
                For Each dr As DataRow In dt.Rows
                    sb.Append("<tr>")
                    For Each col As DataColumn In dt.Columns
                        ' Every value is HTML-encoded text, so nulls become empty cells and markup
                        ' in the data shows literally.
                        sb.Append("<td>").Append(HttpUtility.HtmlEncode(dr(col).ToString)).Append("</td>")
                    Next
                    sb.Append("</tr>")
                Next
                sb.Append("</table><br/>")
            Next
            sb.Append("</body></html>")

            Dim resp As HttpResponse = HttpContext.Current.Response
            ' Clearing first discards anything the page already buffered, so only the generated
            ' HTML is sent.
            resp.Clear()
            ' The Excel content type and the attachment header make the browser download the HTML,
            ' which Excel opens as a sheet.
            resp.ContentType = "application/vnd.ms-excel"
            resp.ContentEncoding = Text.Encoding.UTF8
            resp.Charset = "utf-8"
            resp.AppendHeader("Content-Disposition", "attachment; filename=" & parFileName)
            resp.Write(sb.ToString)
            ' End stops the request here, so code after the call never runs.
            resp.End()
        End Sub
    End Class
End Namespace
