Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ComponentArt.Web.UI

Imports DB.Cash
Imports DB.Cash.DAT  '---- 資料存取 ----
Imports DB.Base.BIZ

Partial Class FrmCashReceiveDtl_View
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds the colon-separated key taken from the query string; while it stays empty, the parsing
    ''' below is skipped.
    ''' </summary>
    Dim MyKey As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '...所接收到 Email 上面的那一串 URL 字串
        '0007095321:007:2014/01/16 23:02:23.353:2014/01/16 23:06:17.283:A
        '0007095321:007:2014/01/16 12:27:02.527:2014/01/16 12:29:59.727:A
        '872545269:003:2014/01/10 23:02:19.33:2014/01/16 00:58:36.067:TB
        '039753120:014:2014/02/10 00:02:21.617:2014/02/10 00:02:43.167:A
        If Request.QueryString("MyKey") <> Nothing AndAlso Len(Request.QueryString("MyKey")) <> 0 Then
            MyKey = Request.QueryString("MyKey")
            ' This runs on every request that carries MyKey, before DataGrid1 is rebound below, so
            ' it only affects the rows the grid holds at this moment.
            Call Enable_eMail(True)                 '----開放 eMail 之 Check Box 列出----
        End If

        ' The key is parsed only on first load; the hidden fields carry the parsed values across
        ' postbacks.
        If Not Page.IsPostBack Then
            If MyKey <> "" Then
                Dim ary() As String = Split(MyKey, ":")
                ' Keys with fewer than five parts are ignored, and the hidden fields keep their
                ' current values.
                If ary.Length >= 5 Then
                    hid_csmYear.Value = ary(0)        ' 0007095321
                    hid_csmBatchNo.Value = ary(1)        ' 007
                    ' The timestamps contain colons themselves, so "0007095321:007:2014/01/16
                    ' 23:02:23.353:2014/01/16 23:06:17.283:A" splits into 9 parts: n = (9-3)\2 =
                    ' 3, parts 2–4 rejoin as the start time, parts 5–7 as the end time, and part 8
                    ' is the pay code.
                    Dim n As Integer = (ary.Length - 3) \ 2    ' 時間內含 ':'，每個時間佔 n 段
                    hid_CreatSDTime.Value = String.Join(":", ary, 2, n)        ' 2014/01/16 23:02:23.353
                    hid_CreatEDTime.Value = String.Join(":", ary, 2 + n, n)        ' Creat_Ed_Time
                    hid_PayCode.Value = ary(ary.Length - 1)        ' A TA...
                End If
            End If
        End If

        ' The grid is rebound on every request, postbacks included, from the hidden field values.
        DataGrid1.DataSource = LoadGridData()
        DataGrid1.DataBind()

    End Sub

    Private Function LoadGridData() As DataTable
        ' CInt throws if hid_csmYear is empty or not numeric, for example when no MyKey was ever
        ' supplied.
        Return cashPayNameList.GetCashPayNameListDT(CInt(hid_csmYear.Value), hid_csmBatchNo.Value, hid_CreatSDTime.Value, hid_CreatEDTime.Value, hid_PayCode.Value, Nothing, Nothing, Nothing)
    End Function

    '----開放 email 選項----
    Sub Enable_eMail(ByVal TF As Boolean)
        Dim myCheckBox As CheckBox
        Dim looi As Integer

        For looi = 0 To DataGrid1.Items.Count - 1
            myCheckBox = CType(DataGrid1.Items(looi).FindControl("chk_Email"), CheckBox)
            ' Each row's chk_Email check box is shown or hidden according to TF.
            myCheckBox.Visible = TF
        Next

        ' The flag is also kept in Session, so it remains available after this request ends.
        Session("Enable_eMail") = TF
    End Sub

End Class
