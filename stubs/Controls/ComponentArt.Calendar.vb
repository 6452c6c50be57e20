' Stand-in for the third-party ComponentArt.Web.UI.Calendar control (not available here);
' the pages declare it but use none of its members.
Namespace Global.ComponentArt.Web.UI
    Public Class Calendar
        Inherits WebControl
    End Class
End Namespace
