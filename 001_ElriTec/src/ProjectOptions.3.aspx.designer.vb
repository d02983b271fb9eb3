Partial Public Class ProjectOptions
    Inherits Global.System.Web.UI.Page

End Class
