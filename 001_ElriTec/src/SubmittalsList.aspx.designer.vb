Partial Public Class SubmittalsList

    '''<summary>
    '''form1 control.
    '''</summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''txtFind control.
    '''</summary>
    Protected WithEvents txtFind As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''cmdFind control.
    '''</summary>
    Protected WithEvents cmdFind As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''lnkPrint control.
    '''</summary>
    Protected WithEvents lnkPrint As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnk_return control.
    '''</summary>
    Protected WithEvents lnk_return As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''submittalsListFindLink control.
    '''</summary>
    Protected WithEvents submittalsListFindLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''submittalsListReFindLink control.
    '''</summary>
    Protected WithEvents submittalsListReFindLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''lnkbtnFindAll control.
    '''</summary>
    Protected WithEvents lnkbtnFindAll As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkPrintSubmittallist control.
    '''</summary>
    Protected WithEvents lnkPrintSubmittallist As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''GridSubmittalsList control.
    '''</summary>
    Protected WithEvents GridSubmittalsList As Global.System.Web.UI.WebControls.GridView
End Class
