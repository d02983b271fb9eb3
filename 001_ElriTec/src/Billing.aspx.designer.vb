Option Strict On
Option Explicit On


Partial Public Class Billing

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected WithEvents hdnSelTab As Global.System.Web.UI.WebControls.HiddenField

    Protected WithEvents hdnAOMode As Global.System.Web.UI.WebControls.HiddenField
End Class
