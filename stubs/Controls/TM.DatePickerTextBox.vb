' Stand-in for the TM.ServerControl.DatePickerTextBox date-picker control (not available here):
' a plain TextBox, whose Text and TextChanged are all the pages use.
Namespace Global.TM.ServerControl
    Public Class DatePickerTextBox
        Inherits TextBox
    End Class
End Namespace
