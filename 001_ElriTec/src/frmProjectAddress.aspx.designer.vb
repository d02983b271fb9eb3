Partial Public Class ProjectAddress
    Inherits System.Web.UI.Page

End Class
