Option Strict On
Option Explicit On


Partial Public Class FrmCashReceiveDtl_View

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能導致例外狀況。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''hid_csmYear control.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能導致例外狀況。
    '''</remarks>
    Protected WithEvents hid_csmYear As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hid_csmBatchNo control.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能導致例外狀況。
    '''</remarks>
    Protected WithEvents hid_csmBatchNo As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hid_CreatSDTime control.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能導致例外狀況。
    '''</remarks>
    Protected WithEvents hid_CreatSDTime As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hid_CreatEDTime control.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能導致例外狀況。
    '''</remarks>
    Protected WithEvents hid_CreatEDTime As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hid_PayCode control.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能導致例外狀況。
    '''</remarks>
    Protected WithEvents hid_PayCode As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''DataGrid1 control.
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告可能導致例外狀況。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid
End Class
