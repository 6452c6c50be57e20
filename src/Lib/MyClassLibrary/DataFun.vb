Namespace Global.MyClassLibrary
    Public Class DataFun
        ''' <summary>取控制項的值：清單為 SelectedValue，CheckBox 為 "1"/"0"，其餘為 Text</summary>
        Public Shared Function CTypeObject(ByVal parCtrl As Object, ByVal parFlag As Boolean) As String
            ' The order of the checks matters. A list returns its SelectedValue, a CheckBox
            ' returns "1" or "0" as SetObjCtrlVal expects, any other text control returns its
            ' Text, and anything else returns "".
            If TypeOf parCtrl Is ListControl Then Return CType(parCtrl, ListControl).SelectedValue
            If TypeOf parCtrl Is CheckBox Then Return If(CType(parCtrl, CheckBox).Checked, "1", "0")
            If TypeOf parCtrl Is ITextControl Then Return CType(parCtrl, ITextControl).Text
            Return ""
        End Function
    End Class
End Namespace
