Namespace Global.MyClassLibrary
    Public Class BindCtrl
        ''' <summary>依儲存值設定控制項：CheckBox 為 "1" 時勾選，其餘設 Text</summary>
        Public Shared Sub SetObjCtrlVal(ByVal parCtrl As Object, ByVal parValue As String, ByVal parDefault As String)
            ' CheckBox is tested first and is checked only for exactly "1". Controls of any other
            ' type are left unchanged.
            If TypeOf parCtrl Is CheckBox Then
                CType(parCtrl, CheckBox).Checked = (parValue = "1")
            ElseIf TypeOf parCtrl Is ITextControl Then
                CType(parCtrl, ITextControl).Text = parValue
            End If
        End Sub

        ''' <summary>清單控制項繫結 DataTable</summary>
        Public Shared Sub BindListCtrlDT(ByVal parCtrl As ListControl, ByVal parTextField As String, ByVal parValueField As String, ByVal parDT As DataTable)
            ' The field names are set before DataBind, which replaces the existing items with the
            ' table rows.
            parCtrl.DataSource = parDT
            parCtrl.DataTextField = parTextField
            parCtrl.DataValueField = parValueField
            parCtrl.DataBind()
        End Sub

        ''' <summary>於 parIndex 位置插入一個選項</summary>
        Public Shared Sub SetListItem(ByVal parCtrl As ListControl, ByVal parText As String, ByVal parValue As String, ByVal parIndex As Integer)
            ' Call this after BindListCtrlDT, because a later DataBind would drop the inserted
            ' item. An index beyond the item count throws.
            parCtrl.Items.Insert(parIndex, New ListItem(parText, parValue))
        End Sub
    End Class
End Namespace
