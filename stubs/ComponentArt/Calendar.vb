' Stand-in for ComponentArt.Web.UI.Calendar, a commercial pop-up calendar control.
' The code calls none of its members; dates are typed into the text boxes beside it.
Namespace ComponentArt.Web.UI
    Public Class Calendar
        Inherits System.Web.UI.WebControls.WebControl
    End Class
End Namespace
