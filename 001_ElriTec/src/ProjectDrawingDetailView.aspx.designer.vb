Partial Public Class ProjectDrawingDetailView

    '''<summary>
    '''ifDrawing control.
    '''</summary>
    Protected WithEvents ifDrawing As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''hdnAOMode control.
    '''</summary>
    Protected WithEvents hdnAOMode As Global.System.Web.UI.WebControls.HiddenField
End Class
