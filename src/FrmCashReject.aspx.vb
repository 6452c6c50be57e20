Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DB.Cash
Imports DB.Cash.DAT


Partial Class FrmCashReject
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This runs on every request, postbacks included, with the fixed year 98, number 0 and the
        ' default status "1".
        Call LoadDGCashData(98, 0)
    End Sub

    '**************************************
    '******  載入 DataGrid 資料  ************
    '**************************************
    Private Sub LoadDGCashData(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, _
                               Optional ByVal parStatus As String = "1")
        Dim dt As DataTable
        Dim vCashDtl As String = "cashDtl"  '1.完整的明細資料 2.僅顯示簡易資料 3.用於比對檢核

        ' Only the year, the number and the status vary here; every other argument is a fixed
        ' literal or Nothing.
        dt = ActCashDT.GetCashDtlDT(parCsmYear, parCsmNo, parStatus, "1", vCashDtl, "1", Nothing, Nothing, Nothing, Nothing, Nothing, 0, "0", Nothing, Nothing, False, Nothing)

        DGCash.DataSource = dt
        ' Each bind replaces the grid's rows with the freshly fetched table.
        DGCash.DataBind()

    End Sub

End Class
