Option Strict On
Option Explicit On


Partial Public Class FrmCashReject

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能導致例外狀況。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''DGCash control.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能導致例外狀況。
    '''</remarks>
    Protected WithEvents DGCash As Global.System.Web.UI.WebControls.DataGrid
End Class
