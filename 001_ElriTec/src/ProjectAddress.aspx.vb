Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports BQTimelock

Partial Public Class ProjectAddress
    Inherits System.Web.UI.Page

End Class
