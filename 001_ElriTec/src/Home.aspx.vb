Option Explicit On

Partial Public Class _Home
    Inherits System.Web.UI.Page

End Class
