' Holds the per-request state fields and the server control references of an ASP.NET Web Forms
' page, plus an empty parameterless constructor. The page class is rebuilt for each request, so
' every field here starts again from its initializer or its type's default on each postback.
#Region " 命名空間 "

Imports ComponentArt.Web.UI
Imports System.Data
Imports System.Math
Imports System.Data.SqlClient

Imports DB.Base.BIZ
Imports MyBLTools
Imports ToolsTable
Imports Converter

Imports ToolsFun

Imports System.Web.UI.WebControls
Imports MyClassLibrary.CSB.CSC
Imports MyLibrary
Imports DB.BasicData.DAT
Imports DB.Cash.DAT
Imports BIZ.Cash.DAT
Imports DB.SystemData.DAT
Imports DB.BaseSql.DAT
Imports myDBtools
Imports DB.LSBAct.DAT
Imports DB.ActToOldAcc.BIZ
#End Region
Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page

#Region " 變數 "
    ''' <summary>
    ''' Integers with no initializer, so both start at 0 until assigned.
    ''' </summary>
    Dim intDefYear As Integer
    Dim intDefMonth As Integer
    Dim BindFlag As Boolean = False
    Public strModFlag As String
    ''' <summary>
    ''' Typed Integer despite its prefix, so it starts at 0, not Nothing.
    ''' </summary>
    Dim strAddNo As Integer

    ''' <summary>
    ''' In a multi-name Dim with one As clause every name gets that type, so all four are Strings
    ''' that start as Nothing.
    ''' </summary>
    Dim strDefUserNo, strDefUserName, strDefDepNo, strDefDepName As String
    Dim strDefRankNo As String
    Dim strDefTeamNo, strDefTeamName As String

    Dim strLoginDepNo, strLoginUserName, strLoginUserNo, strLoginDepName As String

    ''' <summary>
    ''' Only this table is created with the page, so it is an empty table rather than Nothing; the
    ''' two tables declared after it start as Nothing.
    ''' </summary>
    Dim objGrid2DT As New DataTable()
    Dim objCashKindDT, objCashKindPassDT As DataTable

    Dim strUnitFilter As String
    ''' <summary>
    ''' The code flag is a String, so comparisons must use "0" or "1", not the numbers.
    ''' </summary>
    Dim strCskStatus As String = "0"    '0-起款 1-還款
    Dim tmpUserList, tmpDepList As String
    Dim objDT_CashKindUser As DataTable

    Dim strCsCodeList As String
    Dim objDT_CashKindPassUser As DataTable
    ''' <summary>
    ''' Like strCskStatus, this string kind code starts as "0".
    ''' </summary>
    Dim strCsmKind As String = "0"

    Public strShowCashPath As String
    ''' <summary>
    ''' Also a string flag that starts as "0", not a Boolean.
    ''' </summary>
    Dim strAutoPass As String = "0"
    Dim FromScanFlag As Boolean = False
    Dim SortFlag As Boolean = False

    ''' <summary>
    ''' Created empty with the page, while objDT_unReload starts as Nothing and ReloadFlag as False.
    ''' </summary>
    Dim objDT_KeyAndGroupNo As New DataTable()
    Dim objDT_unReload As DataTable
    Dim ReloadFlag As Boolean

    Dim strMyself As String

#End Region

#Region " 控制項 "
    ''' <summary>
    ''' Declared Protected WithEvents so methods can handle their events with a Handles clause, and
    ''' the page built from the .aspx markup, which derives from this class, can bind its tags to
    ''' them by ID.
    ''' </summary>
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents LBFK_VisaNo As System.Web.UI.WebControls.Label
    Protected WithEvents TXTpassDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents CBAccUnitPassFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAccPassFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TBCsmYear As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBCsmCnt As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBCsmMoney As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBCsmSDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBCsmEDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents hdfPayVisaBatchNo As System.Web.UI.WebControls.HiddenField
    Protected WithEvents TBCsmBatchNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBBatchNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddl_SortList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cbCskUser As System.Web.UI.WebControls.CheckBox
    Protected WithEvents ddlcsmPayNameKind As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txt_Point As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_csmKind As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtStatus As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddl_cashRoster As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents BtnPhrase As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txt_acmWordNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents ibtn_FromScan As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btn_Reload As System.Web.UI.WebControls.Button
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' An HTML hidden input, so its value is posted back with the form on each request.
    ''' </summary>
    Protected WithEvents savescrollpos As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents DataGrid2 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents BtnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents BtnEdit As System.Web.UI.WebControls.Button
    Protected WithEvents BtnDelete As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSave As System.Web.UI.WebControls.Button
    Protected WithEvents BtnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSearch As System.Web.UI.WebControls.Button
    Protected WithEvents BtnPrint As System.Web.UI.WebControls.Button
    Protected WithEvents btnDetailPass As System.Web.UI.WebControls.Button
    Protected WithEvents TBSearchSql As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Both are hidden inputs whose values travel to the browser and come back on postback.
    ''' </summary>
    Protected WithEvents TBFindSql As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBOrderTxt As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents ibtnSearchAcmWordNum As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents DDLSortMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddl_Sort As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddl_PassFlag As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortDep As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Calendar controls from the imported ComponentArt.Web.UI library.
    ''' </summary>
    Protected WithEvents UCSDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCEDate As ComponentArt.Web.UI.Calendar
    ''' <summary>
    ''' A declarative SqlDataSource, which runs its configured query when a bound control asks for
    ''' data.
    ''' </summary>
    Protected WithEvents sqlds_Unit As System.Web.UI.WebControls.SqlDataSource

#End Region

    ''' <summary>
    ''' Does nothing beyond the implicit base Page constructor call; the field initializers above
    ''' run before its empty body.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
