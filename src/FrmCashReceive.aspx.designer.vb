Option Strict On
Option Explicit On


Partial Public Class FrmCashReceive

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TBCsmYear 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents TBCsmYear As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBCsmCnt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents TBCsmCnt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBCsmMoney 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents TBCsmMoney As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBCsmDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents TBCsmDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBCsmNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents TBCsmNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ddl_SortList 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents ddl_SortList As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''txt_csmKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents txt_csmKind As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ddl_cashRoster 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents ddl_cashRoster As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''txtcsmPayDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents txtcsmPayDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtBatchNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents txtBatchNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents TBMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnPhrase 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents BtnPhrase As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''txt_acmWordNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents txt_acmWordNum As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ibtn_FromScan 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents ibtn_FromScan As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''btn_Reload 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents btn_Reload As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Label1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''savescrollpos 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents savescrollpos As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''DataGrid2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents DataGrid2 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''BtnAdd 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents BtnAdd As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnEdit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents BtnEdit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnDelete 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnCancel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents BtnCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSearch 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents BtnSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''TBSearchSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents TBSearchSql As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBSearchSql2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents TBSearchSql2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBFindSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents TBFindSql As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''TBOrderTxt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents TBOrderTxt As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''ibtnSearchAcmWordNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents ibtnSearchAcmWordNum As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''DDLSortMonth 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents DDLSortMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ddl_Sort 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents ddl_Sort As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ddl_PaymentKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents ddl_PaymentKind As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLSortDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents DDLSortDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UCDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents UCDate As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''UCDate2 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents UCDate2 As Global.ComponentArt.Web.UI.Calendar

    '''<summary>
    '''sqlds_Unit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents sqlds_Unit As Global.System.Web.UI.WebControls.SqlDataSource

    '''<summary>
    '''HiddenField1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告欄位至設計工具檔案，
    '''請修改該處，方法是從程式碼隱藏檔中將欄位移除。
    '''</remarks>
    Protected WithEvents HiddenField1 As Global.System.Web.UI.WebControls.HiddenField
End Class
