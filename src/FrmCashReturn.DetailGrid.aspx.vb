' The code moves the second detail grid's values between its web controls and the in-memory table
' objGrid2DT, and decides which tick boxes in that grid can be used. SaveGrid2Data2 reads each
' grid item's labels, pass box and reject-cause text back into the table and numbers rows that
' have no FK_DetailNo. BindGrid2Data works the other way: it matches table rows to already-bound
' grid items and restores their ticks, enabling them only when the ViewState work status is add or
' edit. DataGrid2_ItemDataBound runs once per data item during binding and applies per-row locks
' and the rules chosen by strModFlag. The two CheckedChanged handlers start bulk approval only
' outside add and edit.
Imports System.Data.SqlClient
Imports System.Object
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DB.Base.BIZ
Imports System.Data.OleDb

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page
#Region " Web Form 設計工具建立的程式碼 "

#End Region
    ''' <summary>
    ''' Rebuilds objGrid2DT from the current grid; the table is cleared first, so each call replaces
    ''' the previous contents. An item without a CBdgPassFlag control is skipped. CheckedFlag stores
    ''' that box's state as "1"/"0", while csmPassFlag and csmReturnFlag both take the same state as
    ''' a Boolean.
    ''' </summary>
    Private Sub SaveGrid2Data2()
        objGrid2DT.Clear()
        Dim mydg As DataGrid = DataGrid2
        Dim mydr As DataRow
        Dim int_hasVisaMaxID As Integer = 0
        Dim i As Integer
        Dim myRow As System.Web.UI.HtmlControls.HtmlInputCheckBox

        For i = 0 To mydg.Items.Count - 1
            myRow = CType(mydg.Items(i).FindControl("CBdgPassFlag"), System.Web.UI.HtmlControls.HtmlInputCheckBox)
            If Not myRow Is Nothing Then
                mydr = objGrid2DT.NewRow
                mydr("CheckedFlag") = IIf(myRow.Checked, "1", "0")
                mydr("acmYear") = (CType(mydg.Items(i).FindControl("LBdgAcmYear"), Label)).Text
                mydr("acmNo") = (CType(mydg.Items(i).FindControl("LBdgAcmNo"), Label)).Text
                mydr("acvNo") = (CType(mydg.Items(i).FindControl("LBdgAcvNo"), Label)).Text
                mydr("acmNo1") = (CType(mydg.Items(i).FindControl("LBdgAcmNo1"), Label)).Text
                mydr("acvNo1") = (CType(mydg.Items(i).FindControl("LBdgAcvNo1"), Label)).Text
                mydr("acmNo2") = (CType(mydg.Items(i).FindControl("LBdgAcmNo2"), Label)).Text
                mydr("acvNo2") = (CType(mydg.Items(i).FindControl("LBdgAcvNo2"), Label)).Text
                mydr("acpPayYear") = (CType(mydg.Items(i).FindControl("LBdgAcpPayYear"), Label)).Text
                mydr("acpPayNo") = (CType(mydg.Items(i).FindControl("LBdgAcpPayNo"), Label)).Text
                mydr("acvSubNo") = (CType(mydg.Items(i).FindControl("LBdgAcvSubNo"), Label)).Text
                mydr("acmNoPrv") = (CType(mydg.Items(i).FindControl("LBdgAcmNoPrv"), Label)).Text
                ' Appending "" and calling Val turns an empty label into 0, which marks the row as
                ' unnumbered for the filter further down.
                mydr("FK_DetailNo") = Val((CType(mydg.Items(i).FindControl("LBdgFK_DetailNo"), Label)).Text & "")
                ' Thousands separators are removed before Val, so "1,234,567" becomes 1234567. Val
                ' stops reading at the first character that is not numeric.
                mydr("acvMoney") = Val(Replace((CType(mydg.Items(i).FindControl("LBdgMoney"), Label)).Text, ",", ""))
                mydr("csmPassFlag") = CType(mydg.Items(i).FindControl("CBdgPassFlag"), HtmlControls.HtmlInputCheckBox).Checked
                mydr("csmRejectCause") = CType(mydg.Items(i).FindControl("txt_RejectCause"), TextBox).Text
                mydr("csmReturnFlag") = CType(mydg.Items(i).FindControl("CBdgPassFlag"), HtmlControls.HtmlInputCheckBox).Checked
                mydr("acpPayNo1") = (CType(mydg.Items(i).FindControl("LBdgAcpPayNo1"), Label)).Text
                mydr("acvSubNo1") = (CType(mydg.Items(i).FindControl("LBdgAcvSubNo1"), Label)).Text
                objGrid2DT.Rows.Add(mydr)
            End If
        Next
        ' Sorting by FK_DetailNo descending puts the highest existing number at view index 0.
        ' That value is the base for numbering the unnumbered rows below. Both the Sort and
        ' the RowFilter stay set on DefaultView after this method returns, so an earlier
        ' run's RowFilter is cleared first.
        objGrid2DT.DefaultView.RowFilter = ""
        objGrid2DT.DefaultView.Sort = "FK_DetailNo Desc"
        If objGrid2DT.DefaultView.Count > 0 Then
            ' Appending "" keeps a DBNull value from failing in Val. An empty table leaves the
            ' base at 0, so its rows would be numbered from 1.
            int_hasVisaMaxID = Val(objGrid2DT.DefaultView(0).Item("FK_DetailNo") & "")
        Else
            int_hasVisaMaxID = 0
        End If
        ' Keeps only rows whose FK_DetailNo is null or 0. Example: if the highest number is 7 and
        ' three rows are unnumbered, view index 2 gets 10, index 1 gets 9 and index 0 gets 8.
        objGrid2DT.DefaultView.RowFilter = "IsNull(FK_DetailNo,0)=0 "
        ' The loop walks from the last view index down. If a newly numbered row drops out of the
        ' filtered view, the indices still to be visited do not shift.
        For i = objGrid2DT.DefaultView.Count - 1 To 0 Step -1
            objGrid2DT.DefaultView(i).Item("FK_DetailNo") = int_hasVisaMaxID + i + 1
        Next
        mydg = Nothing
    End Sub
    ''' <summary>
    ''' Expects DataGrid2 to be bound already, because it only updates the items that exist. For
    ''' each table row it scans the grid for the first item whose twelve key labels equal the row's
    ''' columns, with nulls compared as "". Exit For stops at that first match, so a duplicate key
    ''' only reaches one item. The work is table rows times grid items.
    ''' </summary>
    Private Sub BindGrid2Data()
        Dim i As Integer
        Dim j As Integer
        Dim myRow As HtmlControls.HtmlInputCheckBox
        Dim myRow2 As HtmlControls.HtmlInputCheckBox
        Dim boolAddFlg As Boolean
        Dim myRowCheck As TextBox
        ' Only add and edit make the row boxes and the select-all boxes editable; any other status
        ' locks them.
        If Me.ViewState("strWorkStatus") = "add" OrElse Me.ViewState("strWorkStatus") = "edit" Then
            boolAddFlg = True
            DisableGrid2Checkbox(boolAddFlg)
        Else
            boolAddFlg = False
            DisableGrid2Checkbox()
        End If
        If objGrid2DT.Rows.Count > 0 Then
            For j = 0 To objGrid2DT.Rows.Count - 1
                With DataGrid2
                    For i = 0 To .Items.Count - 1
                        If (objGrid2DT.Rows(j).Item("acmYear") & "" = CType(.Items(i).FindControl("LBdgAcmYear"), Label).Text) AndAlso _
                               (objGrid2DT.Rows(j).Item("acmNo") & "" = CType(.Items(i).FindControl("LBdgAcmNo"), Label).Text) AndAlso _
                               (objGrid2DT.Rows(j).Item("acvNo") & "" = CType(.Items(i).FindControl("LBdgAcvNo"), Label).Text) AndAlso _
                               (objGrid2DT.Rows(j).Item("acmNo1") & "" = CType(.Items(i).FindControl("LBdgAcmNo1"), Label).Text) AndAlso _
                               (objGrid2DT.Rows(j).Item("acvNo1") & "" = CType(.Items(i).FindControl("LBdgAcvNo1"), Label).Text) AndAlso _
                               (objGrid2DT.Rows(j).Item("acmNo2") & "" = CType(.Items(i).FindControl("LBdgAcmNo2"), Label).Text) AndAlso _
                               (objGrid2DT.Rows(j).Item("acvNo2") & "" = CType(.Items(i).FindControl("LBdgAcvNo2"), Label).Text) AndAlso _
                               (objGrid2DT.Rows(j).Item("acpPayYear") & "" = CType(.Items(i).FindControl("LBdgAcpPayYear"), Label).Text) AndAlso _
                               (objGrid2DT.Rows(j).Item("acpPayNo") & "" = CType(.Items(i).FindControl("LBdgAcpPayNo"), Label).Text) AndAlso _
                               (objGrid2DT.Rows(j).Item("acvSubNo") & "" = CType(.Items(i).FindControl("LBdgAcvSubNo"), Label).Text) AndAlso _
                               (objGrid2DT.Rows(j).Item("acpPayNo1") & "" = CType(.Items(i).FindControl("LBdgAcpPayNo1"), Label).Text) AndAlso _
                               (objGrid2DT.Rows(j).Item("acvSubNo1") & "" = CType(.Items(i).FindControl("LBdgAcvSubNo1"), Label).Text) Then

                            myRow = CType(.Items(i).FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox)
                            If Not myRow Is Nothing Then
                                ' A nonzero tmp value ticks CBdgSelect. An empty or DBNull value
                                ' becomes 0 through Val and leaves the box unticked.
                                myRow.Checked = IIf(Val(objGrid2DT.Rows(j).Item("tmp") & "") = 0, False, True)
                                myRow.Disabled = IIf(boolAddFlg, False, True)
                            End If

                            myRow2 = CType(.Items(i).FindControl("CBdgPassFlag"), HtmlControls.HtmlInputCheckBox)
                            myRowCheck = CType(.Items(i).FindControl("txt_RejectCause"), TextBox)
                            If Not myRow2 Is Nothing Then
                                myRow2.Disabled = IIf(boolAddFlg, False, True)
                            End If
                            If Not myRowCheck Is Nothing Then
                                myRowCheck.Enabled = boolAddFlg
                            End If

                            ' A nonzero numeric csmReturnFlag ticks CBdgPassFlag. This assignment
                            ' sits outside the Nothing check above.
                            myRow2.Checked = IIf(Val(objGrid2DT.Rows(j).Item("csmReturnFlag") & "") = 0, False, True)
                            Exit For

                        End If
                    Next
                End With
            Next
            '' 同一核定公文號帶出所有會計帳資料
            LBFK_VisaNo.Text = objGrid2DT.Rows(0).Item("FK_VisaNo") & ""
        Else
            ' With no table rows, the approval document label is emptied instead of being taken
            ' from row 0.
            LBFK_VisaNo.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Runs for data rows only; header, footer and pager items are skipped. It sets whether
    ''' CBdgSelect and CBdgPassFlag are enabled or visible, and sets their tooltips and client click
    ''' handlers.
    ''' </summary>
    Private Sub DataGrid2_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid2.ItemDataBound
        If e.Item.ItemType = ListItemType.Item _
        Or e.Item.ItemType = ListItemType.SelectedItem _
        Or e.Item.ItemType = ListItemType.AlternatingItem _
        Or e.Item.ItemType = ListItemType.EditItem Then

            '計畫或用途別為空禁止再點選
            Dim checkbox1 As HtmlControls.HtmlInputCheckBox
            Dim checkbox2 As HtmlControls.HtmlInputCheckBox
            checkbox1 = CType(e.Item.FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox)
            checkbox2 = CType(e.Item.FindControl("CBdgPassFlag"), HtmlControls.HtmlInputCheckBox)

            Dim strPlanNo As String
            ' "&nbsp;" is removed so that a label showing only that text counts as empty.
            strPlanNo = Replace(CType(e.Item.FindControl("lab_plnPlanName"), Label).Text, "&nbsp;", "")
            Dim strOutlayId As String
            strOutlayId = Replace(CType(e.Item.FindControl("lab_oulOutlayName"), Label).Text, "&nbsp;", "")
            Dim strGroupNo As String
            strGroupNo = CType(e.Item.FindControl("linkacmWordNum"), HyperLink).ToolTip
            '撥還批號
            Dim str_pgPayGroupNo As String = ""
            If Not CType(e.Item.FindControl("lbAcpGroupNo"), Label) Is Nothing Then
                str_pgPayGroupNo = CType(e.Item.FindControl("lbAcpGroupNo"), Label).Text
            End If
            '1 計畫 0 用途別
            If strPlanNo = "" Or strOutlayId = "" Then
                If strPlanNo <> "" Then
                    Dim intAcmYear As Integer
                    Dim strPlnPlanCode As String
                    Dim strUnitNo As String
                    Dim dtAcpCode As DataTable
                    Dim i As Integer

                    ' The label text is converted to Integer implicitly, so a year that is not
                    ' numeric throws here.
                    intAcmYear = CType(e.Item.FindControl("LBdgAcmYear"), Label).Text
                    strPlnPlanCode = CType(e.Item.FindControl("LBdgPlnPlanCode"), Label).Text
                    strUnitNo = CType(e.Item.FindControl("LBdgUnitNo"), Label).Text
                    dtAcpCode = DB.Cash.DAT.ActAccCode.GetNonOutlayCodeDT(intAcmYear, strPlnPlanCode, strUnitNo)
                    If dtAcpCode.Rows.Count = 0 Then
                        '依計畫設定設定會計科目不負擔經費，無法支領
                        Dim strGroupNoLast As String
                        Dim checkboxLast As HtmlControls.HtmlInputCheckBox
                        ' Only items before this one are visited. Their select boxes are disabled
                        ' when their linkacmWordNum tooltip equals this item's, so the whole group
                        ' already bound is locked together.
                        For i = 0 To e.Item.ItemIndex - 1 Step 1
                            strGroupNoLast = CType(DataGrid2.Items(i).FindControl("linkacmWordNum"), HyperLink).ToolTip
                            checkboxLast = CType(DataGrid2.Items(i).FindControl("CBdgSelect"), HtmlControls.HtmlInputCheckBox)
                            If strGroupNoLast = strGroupNo Then checkboxLast.Disabled = True '不可點選
                        Next
                        checkbox1.Disabled = True '不可點選
                        checkbox1.Attributes.Add("title", "未設定計畫或用途別名稱，無法支領")
                    End If
                End If
            Else
                checkbox1.Disabled = False
            End If


            '撥還批號
            If str_pgPayGroupNo <> "" Then
                checkbox1.Disabled = True
                checkbox1.Attributes.Add("title", "已存在撥還批號:" & str_pgPayGroupNo & "裡。無法異動!")
            End If

            '過濾資料
            Select Case strModFlag
                Case "4"  'reback
                    '沖銷時為成績單核決,可重新核決
                    '異動憑證年度及批號允許重新核決，系統參數設定為重新核決
                    If Me.ViewState("strWorkStatus") = "edit" Then
                    End If
                ' Mode "5": when editing with CBAccUnitPassFlag unticked, the pass box is ticked
                ' for every row.
                Case "5" '控管復收文資料，獨立由預算書編列
                    If Me.ViewState("strWorkStatus") = "edit" Then
                        '異動憑證年度及批號允許重新核決，系統參數設定為重新核決
                        If CBAccUnitPassFlag.Checked = False Then
                            checkbox2.Checked = True '選取該select
                        End If
                    End If

                ' Mode "2": CBdgSelect is hidden in every status. In edit, the pass box and the
                ' reject-cause box are enabled, and a non-empty select value is copied into the
                ' pass box value.
                Case "2"  '預算書內編列
                    If Me.ViewState("strWorkStatus") = "edit" Then
                        If checkbox1.Value <> "" Then '選中的才記錄
                            checkbox2.Value = checkbox1.Value
                        Else
                        End If
                        checkbox1.Visible = False '不可點選 
                        Dim mytext As TextBox = CType(e.Item.FindControl("txt_RejectCause"), TextBox)
                        checkbox2.Disabled = False '可點選
                        mytext.Enabled = True
                    Else
                        checkbox1.Visible = False '不可點選 
                    End If

            End Select
            ' Both boxes carry the row's acmWordNum as alt text and pass it to the client-side
            ' checkSelect and checkSelectPass functions. The pass box tooltip repeats the select
            ' box value.
            checkbox1.Attributes.Add("alt", DataBinder.Eval(e.Item.DataItem, "acmWordNum"))
            checkbox1.Attributes.Add("onclick", "checkSelect('" & DataBinder.Eval(e.Item.DataItem, "acmWordNum") & "')")
            checkbox2.Attributes.Add("alt", DataBinder.Eval(e.Item.DataItem, "acmWordNum"))
            checkbox2.Attributes.Add("onclick", "checkSelectPass('" & DataBinder.Eval(e.Item.DataItem, "acmWordNum") & "')")
            checkbox2.Attributes.Add("title", checkbox1.Value)


            '掃描過來的支票根據checkedFlag給勾選
            If FromScanFlag Then
                ' Errors from evaluating checkedFlag are ignored, so binding goes on when the
                ' data item does not supply that field. A zero or false flag leaves the box unticked.
                Try
                    checkbox1.Checked = CBool(DataBinder.Eval(e.Item.DataItem, "checkedFlag"))
                Catch ex1 As Exception

                End Try

            End If

        End If
    End Sub

    ''' <summary>
    ''' Passing True enables the select-all boxes and the default disables them. In mode "2",
    ''' CBdgSelectAll1 is always disabled.
    ''' </summary>
    Private Sub DisableGrid2Checkbox(Optional ByVal EnableFlag As Boolean = False)
        Dim dgItem As Control = DataGrid2.Controls(0).Controls(0) '直接用item取不到, 須要用Controls(0).Controls(0)來取
        ' If a select-all box is missing, the cast gives Nothing and setting Enabled throws. The
        ' empty Catch swallows this, so any assignment after that point is skipped.
        Try
            CType(dgItem.FindControl("CBdgSelectAll2"), CheckBox).Enabled = EnableFlag
            If strModFlag = "2" Then ''預算書內編列改成不可批次審核
                CType(dgItem.FindControl("CBdgSelectAll1"), CheckBox).Enabled = False
            Else
                CType(dgItem.FindControl("CBdgSelectAll1"), CheckBox).Enabled = EnableFlag
            End If
        Catch ex As Exception
        End Try

        dgItem = Nothing
    End Sub


    ''' <summary>
    ''' Bulk approval runs only when the page is not in add or edit and the box is enabled. It runs
    ''' on any change, whether the box was ticked or unticked.
    ''' </summary>
    Protected Sub CBAccPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAccPassFlag.CheckedChanged
        '全選審核
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then

            If CBAccPassFlag.Enabled = True Then
                AccPassProcess()
            End If

        End If

    End Sub
    Private Sub CBAccUnitPassFlag_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CBAccUnitPassFlag.CheckedChanged
        '全選審核
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            If CBAccUnitPassFlag.Enabled = True Then
                ' All three arguments are passed as Nothing, the same way on every unit-level bulk
                ' approval.
                AccUnitPassProcess(Nothing, Nothing, Nothing)

            End If
        End If

    End Sub



End Class
