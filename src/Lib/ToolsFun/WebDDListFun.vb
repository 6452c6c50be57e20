Namespace Global.ToolsFun
    ''' <summary>
    ''' Inserts a ListItem into a list control's items; the default index 0 puts it ahead of all
    ''' existing items.
    ''' </summary>
    Public Class WebDDListFun
        ''' <summary>於 parIndex 位置插入一個選項</summary>
        Public Shared Sub AddItem(ByVal parItems As ListItemCollection, ByVal parValue As String, ByVal parText As String, Optional ByVal parIndex As Integer = 0)
            parItems.Insert(parIndex, New ListItem(parText, parValue))
        End Sub
    End Class
End Namespace
