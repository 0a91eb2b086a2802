' A plain stand-in for the commercial calendar control that the payment page declares as
' UCPassDate and calls nothing on: it renders nothing of its own.
Namespace ComponentArt.Web.UI
    Public Class Calendar
        Inherits System.Web.UI.WebControls.WebControl
    End Class
End Namespace
