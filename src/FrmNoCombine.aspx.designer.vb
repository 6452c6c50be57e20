Partial Public Class FrmNoCombine

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將欄位宣告從設計工具檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''txtSDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將欄位宣告從設計工具檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents txtSDate As Global.TM.ServerControl.DatePickerTextBox

    '''<summary>
    '''txtEDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將欄位宣告從設計工具檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents txtEDate As Global.TM.ServerControl.DatePickerTextBox

    '''<summary>
    '''cbTaxi 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將欄位宣告從設計工具檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents cbTaxi As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cbTrl1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將欄位宣告從設計工具檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents cbTrl1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cbStudy 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將欄位宣告從設計工具檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents cbStudy As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cbFee 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將欄位宣告從設計工具檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents cbFee As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''txtSearch 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將欄位宣告從設計工具檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents txtSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''txtClear 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將欄位宣告從設計工具檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents txtClear As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''GVList 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將欄位宣告從設計工具檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents GVList As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''labGVListMsg 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將欄位宣告從設計工具檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents labGVListMsg As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將欄位宣告從設計工具檔案移到程式碼檔案後置檔中。
    '''</remarks>
    Protected WithEvents btnPrint As Global.System.Web.UI.WebControls.Button
End Class
