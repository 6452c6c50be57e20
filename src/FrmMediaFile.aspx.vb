' Builds a fixed-width text file for download from one payment batch, chosen by the csmYear and
' csmMainNo query values. Page_Load fetches the batch rows and a layout table. For each row
' position it filters the layout view and hands that view, with a data row, to
' GetLineFormatString, which appends one padded field per layout row. Position 2 gives one line
' from the first data row, position 1 gives one line per data row, and position 3 gives one
' closing line from the first data row, in that order. The text is encoded as big5 and sent as an
' attachment named NHI.txt.
Imports MyClassLibrary
Imports MyLibrary
Imports TM
Imports System.Text
Imports System.Data.SqlClient
Imports System.IO
Imports MyDBTools
Imports System.Web

Public Class FrmMediaFile
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim intYear As Integer = 0
        Dim intMainNo As Integer = 0
        ' A missing or non-numeric value leaves 0, and that 0 is still passed to the query.
        If Request.Item("csmYear") IsNot Nothing Then Integer.TryParse(Request.Item("csmYear"), intYear)
        If Request.Item("csmMainNo") IsNot Nothing Then Integer.TryParse(Request.Item("csmMainNo"), intMainNo)

        If Not IsPostBack Then
            Dim sbData = New StringBuilder
            Dim dt = New DataTable
            dt = DB.Cash.DAT.cashMediaFile.GetPayNameList1ToMedia(intYear, intMainNo)
            ' All three positions share these layout rows. RowFilter is reassigned before each
            ' block, so each block sees only its own position's field definitions.
            Dim dtSetting = BL.Emp.BIZ.CRUD.basBankDFTop.SelectDataAndDetail()
            If dtSetting IsNot Nothing AndAlso dtSetting.Rows.Count > 0 Then
                Dim dv = dtSetting.DefaultView
                ' 第二列資料(薪資資訊)
                dv.RowFilter = "RowPosition='2'"
                If dv.Count > 0 Then
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        Dim sb = New StringBuilder
                        ' Only the first data row feeds this line; the other rows are not read
                        ' here.
                        GetLineFormatString(sb, dt.Rows(0), dv)
                        sbData.AppendLine(sb.ToString)
                    End If
                End If
                ' 第一列資料(逐筆資料)
                dv.RowFilter = "RowPosition='1'"
                If dv.Count > 0 Then
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        ' Each data row gets its own fresh builder, so no field carries over from
                        ' one line to the next.
                        For Each dr As DataRow In dt.Rows
                            Dim sb = New StringBuilder
                            GetLineFormatString(sb, dr, dv)
                            sbData.AppendLine(sb.ToString)
                        Next
                    End If
                End If
                ' 第三列資料(分行資料視匯款行庫決定帳號)
                dv.RowFilter = "RowPosition='3'"
                If dv.Count > 0 Then
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        Dim sb = New StringBuilder
                        GetLineFormatString(sb, dt.Rows(0), dv)
                        sbData.AppendLine(sb.ToString)
                    End If
                End If
            End If
            Dim blnBig5 As Boolean = False
            Dim fileName As String = "NHI"
            Dim strContent As String = sbData.ToString
            ' IE 下檔名中文編碼
            If Request.Browser.Browser = "IE" Then fileName = Server.UrlPathEncode(fileName)
            ' 將檔案內容寫入
            Dim ms As MemoryStream = New MemoryStream
            If blnBig5 Then
                Dim w As BinaryWriter = New BinaryWriter(ms)
                w.Write(strContent)
            Else
                ' Characters that big5 cannot represent are replaced by the encoding's default
                ' fallback character.
                Dim byteAry As Byte() = System.Text.Encoding.GetEncoding("big5").GetBytes(strContent)
                ' 將檔案內容寫入
                ms.Write(byteAry, 0, byteAry.Length)
            End If
            ' Response設定
            Response.Clear()
            ' Echoes the request's hdfDownloadToken value back as a cookie on the file response.
            Response.AppendCookie(New HttpCookie("hdfDownloadToken", Request("hdfDownloadToken")))
            Response.AppendHeader("Content-Disposition", "attachment; filename=" & fileName & ".txt")
            Response.ContentType = "text/plain"
            ' The declared charset matches the big5 bytes written to the stream.
            Response.ContentEncoding = System.Text.Encoding.GetEncoding("big5")
            Response.Charset = "big5"
            ' With no layout or no data rows the stream is empty, so only the headers go out and
            ' the download is an empty file.
            If ms.Length > 0 Then
                ms.WriteTo(Response.OutputStream)
            End If
            Response.End()
            Response.Flush()
        End If
    End Sub


    ''' <summary>
    ''' Appends one fixed-width field per layout row onto psbLine, in the view's row order. The
    ''' caller must already have filtered the view to a single row position.
    ''' </summary>
    Private Sub GetLineFormatString(psbLine As StringBuilder, pdrData As DataRow, pdvSetting As DataView)
        For Each drSetting As DataRowView In pdvSetting
            Dim typeCode As String = drSetting.Item("cbcCode").ToString
            ' This runs for every layout row, whatever its code, so each layout row needs a BankNo
            ' of at least three characters or Substring throws.
            Dim strBankNo As String = drSetting.Item("BankNo").ToString.Substring(0, 3)   '匯款行庫
            Dim strBankName As String = drSetting.Item("BankName").ToString     '匯款行庫
            Dim strBranchNo As String = drSetting.Item("BranchNo").ToString   '分行
            Dim strPayBankAccount As String = drSetting.Item("PayBankAccount").ToString   '匯款帳戶
            Dim strCompanyNo As String = drSetting.Item("CompanyNo").ToString   '事業單位帳號
            Dim intFieldSize As Integer = StringExt.GetInt(drSetting.Item("FieldSize").ToString)
            Dim blnToRight As Boolean = drSetting.Item("Alignment").ToString = "2"
            ' Char.Parse accepts exactly one character, so a longer FillContent throws; an empty
            ' one falls back to a space.
            Dim strFillContent As Char = If(Not String.IsNullOrEmpty(drSetting.Item("FillContent").ToString), Char.Parse(drSetting.Item("FillContent").ToString), Char.Parse(" "))
            Dim decimalNum As Integer = StringExt.GetInt(drSetting.Item("DecimalNum").ToString)
            Dim strDefaultValue As String = drSetting.Item("DefaultValue").ToString
            Dim strValue As String = ""
            ' cbcCode picks the source. Code 02 formats the data column named by cbcField through
            ' GetDateString with the row's YearLength. Codes 11, 12, 14, 15 and 16 take the
            ' layout's own account, company, bank and branch values. Any other code reads the data
            ' column named by cbcField, or uses DefaultValue when no column is named.
            If typeCode = "02" Then
                strValue = GetDateString(StringExt.GetDateTime(pdrData.Item(drSetting.Item("cbcField").ToString).ToString), drSetting.Item("YearLength").ToString)
            ElseIf typeCode = "11" Then
                strValue = strPayBankAccount
            ElseIf typeCode = "12" Then
                strValue = strCompanyNo
            ElseIf typeCode = "14" Then
                strValue = strBankNo
            ElseIf typeCode = "15" Then
                strValue = strBranchNo
            ElseIf typeCode = "16" Then
                strValue = strBankName
            ElseIf Not String.IsNullOrEmpty(drSetting.Item("cbcField").ToString) Then
                strValue = pdrData.Item(drSetting.Item("cbcField").ToString).ToString
            Else
                strValue = strDefaultValue
            End If
            ' A non-empty DecimalNum writes the number with an implied decimal point. With
            ' DecimalNum 2 the format is #.#0, so 1234.5 becomes 1234.50 and then 123450. With 0
            ' the format is #, and a zero value gives an empty string before padding.
            If Not String.IsNullOrEmpty(drSetting.Item("DecimalNum").ToString) Then
                Dim strFormat As String = "#"
                If decimalNum <> 0 Then strFormat &= "." & StringExt.Replicate("#", decimalNum - 1) & "0"
                strValue = StringExt.GetDecimal(strValue, decimalNum).ToString(strFormat).Replace(".", "")
            End If

            ' Width, alignment and fill character all come from the same layout row; Alignment "2"
            ' sets the right-alignment flag.
            psbLine.Append(StringExt.FixLengthByBytes(strValue, intFieldSize, blnToRight, strFillContent))
        Next
    End Sub

    ''' <summary>
    ''' Joins the parts that StringExt.GetYMD returns. Type 1 puts 0 before YYY, type 2 uses YYY as
    ''' is, type 3 drops YYY's first character and type 4 uses the four-digit yyyy; each is followed
    ''' by MM and DD. Any other type returns an empty string.
    ''' </summary>
    Public Function GetDateString(pDate As DateTime, pType As String) As String
        Dim result As String = ""
        Dim dateInfo As ObjectExt.YMD
        dateInfo = StringExt.GetYMD(pDate.ToString("yyyy/MM/dd"))
        If pType = "1" Then
            result = "0" & dateInfo.YYY & dateInfo.DateInfo.MM & dateInfo.DD
        ElseIf pType = "2" Then
            result = dateInfo.YYY & dateInfo.DateInfo.MM & dateInfo.DD
        ElseIf pType = "3" Then
            result = dateInfo.YYY.Substring(1) & dateInfo.DateInfo.MM & dateInfo.DD
        ElseIf pType = "4" Then
            result = dateInfo.DateInfo.yyyy & dateInfo.DateInfo.MM & dateInfo.DD
        End If
        Return result
    End Function

End Class
