Partial Public Class contact_documents

    '''<summary>
    '''form1 control.
    '''</summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''pnlactionstrip control.
    '''</summary>
    Protected WithEvents pnlactionstrip As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblNamedocumenttype0 control.
    '''</summary>
    Protected WithEvents lblNamedocumenttype0 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DDType control.
    '''</summary>
    Protected WithEvents DDType As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblNameproj control.
    '''</summary>
    Protected WithEvents lblNameproj As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DDproj control.
    '''</summary>
    Protected WithEvents DDproj As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblNamecreatedby control.
    '''</summary>
    Protected WithEvents lblNamecreatedby As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddcreatedby control.
    '''</summary>
    Protected WithEvents ddcreatedby As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''gridDocument control.
    '''</summary>
    Protected WithEvents gridDocument As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''PanelDeletedocumentAlert control.
    '''</summary>
    Protected WithEvents PanelDeletedocumentAlert As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblTextDesc control.
    '''</summary>
    Protected WithEvents lblTextDesc As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''cmdPnlDeletedocumentcancel control.
    '''</summary>
    Protected WithEvents cmdPnlDeletedocumentcancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''cmdPnlDeletedocumentlink control.
    '''</summary>
    Protected WithEvents cmdPnlDeletedocumentlink As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''cmdDeletedocumentboth control.
    '''</summary>
    Protected WithEvents cmdDeletedocumentboth As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Image1 control.
    '''</summary>
    Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''Image2 control.
    '''</summary>
    Protected WithEvents Image2 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''btnCancelDoc control.
    '''</summary>
    Protected WithEvents btnCancelDoc As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnLinkDoc control.
    '''</summary>
    Protected WithEvents btnLinkDoc As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnBothDoc control.
    '''</summary>
    Protected WithEvents btnBothDoc As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''hdnDocumentId control.
    '''</summary>
    Protected WithEvents hdnDocumentId As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnProjectId control.
    '''</summary>
    Protected WithEvents hdnProjectId As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnStoreDocPath control.
    '''</summary>
    Protected WithEvents hdnStoreDocPath As Global.System.Web.UI.WebControls.HiddenField
End Class
