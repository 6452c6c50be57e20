' Code-behind for a cash return web page that ties scanned payment records to the rows of
' DataGrid2, totals the ticked rows, records payment keys with their group numbers and writes them
' inside a caller's transaction, and reloads batch totals. CollectKeyAndGroupNo fills the
' page-level table objDT_KeyAndGroupNo, and UpdateAcpGroupNo later reads that table, so rows must
' be collected before the update runs. ViewState("strWorkStatus") decides whether ticked grid rows
' stay editable. The count and amount text boxes TBCsmCnt and TBCsmMoney are written both by the
' local sum over DataGrid2 and by the reload handler from the database.
Imports ToolsFun.WebMsgFun

Imports System.Data.SqlClient

Imports System.Web.UI.HtmlControls

Imports System.Web.UI.WebControls

Imports UI.UIFun.UIFunction


Imports BIZ.Cash.DAT.CachChange

Imports DB.Cash.DAT.BaseCash

Imports DB.Cash.DAT


Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page


    '=103.11.13 改為Public
    '20141105 判斷是否為編輯單優化


    Private Function SaveDataGrid2_ScanDT(ByVal objDT_Scan As DataTable) As Object
        ' Ticked rows stay editable only while the page is in add or edit status; any other status
        ' ticks them and locks the checkbox.
        Dim blnDefSetStatus As Boolean
        If ViewState("strWorkStatus") = "add" OrElse ViewState("strWorkStatus") = "edit" Then
            blnDefSetStatus = True
        Else
            blnDefSetStatus = False
        End If

        With objDT_Scan
            For i As Integer = 0 To .Rows.Count - 1

                '==更新前批次資料==
                For k As Integer = 0 To DataGrid2.Items.Count - 1
                    Dim objCBL_Select As HtmlInputCheckBox = CType(DataGrid2.Items(k).FindControl("CBdgSelect"), HtmlInputCheckBox)
                    ' Val turns label text such as "0012" into 12, so leading zeros in the grid
                    ' still match; because And is used rather than AndAlso, all twelve labels are
                    ' looked up even after the first mismatch.
                    If .Rows(i).Item("acmYear") & "" = Val(CType(DataGrid2.Items(k).FindControl("LBdgAcmYear"), Label).Text) _
                        And .Rows(i).Item("acmNo") & "" = Val(CType(DataGrid2.Items(k).FindControl("LBdgAcmNo"), Label).Text) _
                        And .Rows(i).Item("acvNo") & "" = Val(CType(DataGrid2.Items(k).FindControl("LBdgAcvNo"), Label).Text) _
                        And .Rows(i).Item("acmNo1") & "" = Val(CType(DataGrid2.Items(k).FindControl("LBdgAcmNo1"), Label).Text) _
                        And .Rows(i).Item("acvNo1") & "" = Val(CType(DataGrid2.Items(k).FindControl("LBdgAcvNo1"), Label).Text) _
                        And .Rows(i).Item("acmNo2") & "" = Val(CType(DataGrid2.Items(k).FindControl("LBdgAcmNo2"), Label).Text) _
                        And .Rows(i).Item("acvNo2") & "" = Val(CType(DataGrid2.Items(k).FindControl("LBdgAcvNo2"), Label).Text) _
                        And .Rows(i).Item("acpPayYear") & "" = Val(CType(DataGrid2.Items(k).FindControl("LBdgAcpPayYear"), Label).Text) _
                        And .Rows(i).Item("acpPayNo") & "" = Val(CType(DataGrid2.Items(k).FindControl("LBdgAcpPayNo"), Label).Text) _
                        And .Rows(i).Item("acvSubNo") & "" = Val(CType(DataGrid2.Items(k).FindControl("LBdgAcvSubNo"), Label).Text) _
                        And .Rows(i).Item("acpPayNo1") & "" = Val(CType(DataGrid2.Items(k).FindControl("LBdgAcpPayNo1"), Label).Text) _
                        And .Rows(i).Item("acvSubNo1") & "" = Val(CType(DataGrid2.Items(k).FindControl("LBdgAcvSubNo1"), Label).Text) Then

                        ' A grid row without the checkbox control is matched but left unchanged.
                        If Not objCBL_Select Is Nothing Then
                            objCBL_Select.Checked = True
                            objCBL_Select.Disabled = IIf(blnDefSetStatus, False, True)
                        End If

                        ' Only the first grid row with the same twelve keys is ticked for each
                        ' scanned row.
                        Exit For
                    End If
                Next
                '==更新後APA資料==(不在此更新狀況)

            Next
        End With

        ' The table comes back unchanged; only the grid checkboxes are altered.
        Return objDT_Scan
    End Function

    Private Sub SumDataGrid2Data()
        Dim intTotalCnt As Integer
        Dim dblTotalMoney As Double
        For k As Integer = 0 To DataGrid2.Items.Count - 1
            Dim objCBL_Select As HtmlInputCheckBox = CType(DataGrid2.Items(k).FindControl("CBdgSelect"), HtmlInputCheckBox)
            Dim objDL_Money As Label = CType(DataGrid2.Items(k).FindControl("LBdgMoney"), Label)

            ' Only ticked rows count, so the totals follow the checkbox states set by
            ' SaveDataGrid2_ScanDT or by the user.
            If objCBL_Select.Checked Then
                intTotalCnt += 1
                ' Thousands separators are removed before Val, since Val stops at a comma: "1,250"
                ' adds 1250, where Val("1,250") alone would give 1.
                dblTotalMoney += Val(Replace(objDL_Money.Text, ",", ""))
            End If
        Next

        TBCsmCnt.Text = intTotalCnt
        ' The sum is written as a plain number, while btn_Reload_Click writes the same box with
        ' thousands separators.
        TBCsmMoney.Text = dblTotalMoney
    End Sub

    Private Sub ddl_PassFlag_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddl_PassFlag.SelectedIndexChanged
        ' The grid is rebound for the new pass flag, then the paging and selection are cleared so
        ' no row from the old list stays selected.
        BindGrid1Data(0, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Me.tmpUserList)
        Me.DataGrid1.CurrentPageIndex = 0
        Me.DataGrid1.SelectedIndex = -1
    End Sub

    Private Sub CollectKeyAndGroupNo(ByVal acmYear As Integer, ByVal acmNo As Integer, ByVal acpPayYear As Integer, ByVal acpPayNo As Integer, Optional ByVal acpGroupNo As String = Nothing)
        Dim blnCanAdd As Boolean = True
        With objDT_KeyAndGroupNo
            For j As Integer = 0 To .Rows.Count - 1
                ' Rows are unique on the four keys only; a second call with the same keys but
                ' another group number is ignored, so the first group number stays.
                If .Rows(j)("acmYear") = acmYear And .Rows(j)("acmNo") = acmNo And .Rows(j)("acpPayYear") = acpPayYear And .Rows(j)("acpPayNo") = acpPayNo Then
                    blnCanAdd = False
                    Exit For
                End If
            Next
        End With

        Try
            If blnCanAdd Then
                Dim objDR_KeyAndGroupNo As DataRow = objDT_KeyAndGroupNo.NewRow
                objDR_KeyAndGroupNo("acmYear") = acmYear
                objDR_KeyAndGroupNo("acmNo") = acmNo
                objDR_KeyAndGroupNo("acpPayYear") = acpPayYear
                objDR_KeyAndGroupNo("acpPayNo") = acpPayNo
                ' acpGroupNo may be Nothing when the optional argument is omitted.
                objDR_KeyAndGroupNo("acpGroupNo") = acpGroupNo
                objDT_KeyAndGroupNo.Rows.Add(objDR_KeyAndGroupNo)
            End If

        Catch ex As Exception
            ' Errors are shown to the user rather than passed to the caller.
            Show(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "Y" when every collected row updates, including when none were collected, and "N" at
    ''' the first row whose update does not return "Y"; it does not commit or roll back the
    ''' transaction it is given.
    ''' </summary>
    Private Function UpdateAcpGroupNo(ByRef sqlConn As SqlConnection, ByRef sqlTran As SqlTransaction, Optional ByVal OldAcpGroupNo As String = Nothing) As String
        Dim strResult As String = "Y"
        With objDT_KeyAndGroupNo
            For j As Integer = 0 To .Rows.Count - 1
                ' Values are read through text and Val, so an empty field becomes 0.
                Dim _acmYear As Integer = Val(.Rows(j)("acmYear") & "")
                Dim _acmNo As Integer = Val(.Rows(j)("acmNo") & "")
                Dim _acpPayYear As Integer = Val(.Rows(j)("acpPayYear") & "")
                Dim _acpPayNo As Integer = Val(.Rows(j)("acpPayNo") & "")
                Dim _acpGroupNo As String = .Rows(j)("acpGroupNo") & ""
                ' Every row uses the same connection and transaction, so the caller can commit or
                ' roll back all group number changes together.
                If UpdateActPayGroupNoData(_acmYear,
                                           _acmNo,
                                           _acpPayYear,
                                           _acpPayNo,
                                           _acpGroupNo,
                                           OldAcpGroupNo,
                                           Nothing,
                                           sqlConn,
                                           sqlTran) <> "Y" Then
                    strResult = "N"
                    Exit For
                End If
            Next 'j
        End With

        Return strResult
    End Function


    Public Property ReloadState() As Boolean
        Get
            Return ReloadFlag
        End Get
        Set(ByVal Value As Boolean)
            ReloadFlag = Value
        End Set
    End Property
    Protected Sub btn_Reload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Reload.Click

        ' An empty ToolTip on the batch number box means there is no batch to reload.
        If Me.TBCsmBatchNo.ToolTip = "" Then
            Exit Sub
        End If
        ReloadState = True

        ' Mode flag "2" is the normal edit path; it is used again below to force the "edit" status
        ' for the difference check.
        If strModFlag = "2" Then
            '=一般修改=
            Me.ViewState("DetailPass") = True
        Else
            Me.ViewState("DetailPass") = False
        End If

        '判斷比對表內容如有變更則更新data grid
        SaveGrid2Data()

        ' With no rows in DataGrid1, or none selected, this gives 0; otherwise column 2 of the
        ' selected row is read as the batch number (csmNo).
        Dim intCsmNo As Integer = If(Me.DataGrid1.Items.Count = 0 OrElse Me.DataGrid1.SelectedIndex < 0, Nothing, Me.DataGrid1.Items.Item(Me.DataGrid1.SelectedIndex).Cells(2).Text)

        ' Grid contents were saved first, so CheckDiffrenceData compares against the user's latest
        ' ticks.
        If strModFlag = "2" Then
            CheckDiffrenceData(strCsmKind,
                                intDefYear,
                                intCsmNo,
                                "1",
                                "edit")
        Else
            '20160815 FilenetID update
            CheckDiffrenceData(strCsmKind,
                                intDefYear,
                                intCsmNo,
                                "1",
                                Me.ViewState("strWorkStatus"))
        End If

        ' Count and amount are read back for the batch held in the ToolTip, replacing any totals
        ' computed locally from DataGrid2.
        Dim dt As DataTable = DiffUpdate.UpdateCashCntMoneyDT(intDefYear, Me.TBCsmBatchNo.ToolTip,
                                           "1", Nothing, Nothing, Nothing)

        If dt.Rows.Count > 0 Then
            Me.TBCsmCnt.Text = dt.Rows(0).Item("CNT").ToString
            Dim total_money As Decimal = 0
            ' A value that cannot be parsed leaves total_money at 0; for example 1234567.4 is then
            ' shown as "1,234,567".
            Decimal.TryParse(dt.Rows(0).Item("totalMoney").ToString, total_money)
            Me.TBCsmMoney.Text = total_money.ToString("#,0")
        End If

    End Sub
    Protected Sub ddlcsmPayNameKind_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlcsmPayNameKind.SelectedIndexChanged

    End Sub
End Class
