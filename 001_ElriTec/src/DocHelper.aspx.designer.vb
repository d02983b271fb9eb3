Option Strict On
Option Explicit On

Imports System.Data.SqlClient

Partial Public Class DocHelper

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''iii control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents iii As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''hdnFURL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnFURL As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnFileHelperMDT control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnFileHelperMDT As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnFileUncPath control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnFileUncPath As Global.System.Web.UI.WebControls.HiddenField
End Class
