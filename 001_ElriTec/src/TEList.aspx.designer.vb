Partial Public Class TEList

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected WithEvents gridTE As Global.System.Web.UI.WebControls.GridView

    Protected WithEvents lblTotal As Global.System.Web.UI.WebControls.Label
End Class
