' Declares the server-side members of a project page: panels and grids for contacts, milestones
' and profile codes, dialog buttons, a tree view, hidden fields, a file upload and two working
' tables. Because the class is Partial and inherits Page, ASP.NET assigns each Protected field to
' the markup control with the same ID before the page's lifecycle events run. Values the browser
' must send back across postbacks travel in the HiddenField controls, while the DataTables last
' only for one request.
Imports System.Drawing
Imports System.Web.UI.DataVisualization.Charting
Imports Jayrock.Json
Partial Public Class ProjectGeneral
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' WithEvents lets methods in this class attach to a control's events through Handles clauses,
    ''' so renaming a field here breaks both the markup ID binding and any handler naming it.
    ''' </summary>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lblcurrentform As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents pnlMain As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlInfo As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlInfoprjcontacts As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pncontactsTop As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents linkbtnAddContacts As Global.System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' DataGrid raises item and paging events only on postback, and it shows rows only after a
    ''' DataSource is set and DataBind is called.
    ''' </summary>
    Protected WithEvents gridInfoprjcontacts As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents pnlInfoprjmilestones As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents pnlmilestoneTop As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lnkbtnAddMilestones As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents gridInfoprjMilestone As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents pnlMisc As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents cmdSave As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents lnkSaveMisc As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAddProfileCodes As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnAddProfileCodes As Global.System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' HiddenField values are strings posted back with the form, so numeric ids or flags kept here
    ''' need parsing and can arrive empty on a first load.
    ''' </summary>
    Protected WithEvents HiddenSelectedItem As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents HiddenPrev_prj_contact_id As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents HiddenContactMemberRole As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents HiddenEventStatus As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnproject_id As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents gridProfileCodes As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents Label12 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlMilestones As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label13 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtMilestones As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddAllMilestone As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnAddMilestones As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancelMilestone As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' TreeView nodes are rebuilt from view state on postback, so node data survives only if view
    ''' state stays enabled for this control.
    ''' </summary>
    Protected WithEvents tvProjectStructure As Global.System.Web.UI.WebControls.TreeView
    Protected WithEvents btnOk As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents grid_active As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents imgInfoActive As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnActive As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btniInactive As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnActiveCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Image2 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents btnOkInfo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents btnCancelDoc As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnLinkDoc As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnBothDoc As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' As with the hidden fields above, each Value starts as an empty string until something
    ''' assigns it, so readers should handle that case before converting.
    ''' </summary>
    Protected WithEvents hdnPanelToShow As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnPnlName As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnddlMilestoneName As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdntxtMilestoneName As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnMilestoneId As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnGeneralQV As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnGeneralCharts As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnChekDialogState As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnActiveInactive As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDocumentId As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnNodePath As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnContactSortOrderFirst As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnContactSortOrderSecond As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAOMode As Global.System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' A FileUpload's posted file is available only during the postback that submits it and is not
    ''' kept in view state, so it must be read in that same request.
    ''' </summary>
    Protected WithEvents uploadPhoto As Global.System.Web.UI.WebControls.FileUpload

    ''' <summary>
    ''' Instance fields start as new, empty DataTables for every request because ASP.NET creates a
    ''' fresh Page object each time. Data put in them is gone on the next postback unless it is
    ''' reloaded or stored elsewhere.
    ''' </summary>
    Dim dtBasic As New DataTable
    Dim dtAddl As New DataTable

    ''' <summary>
    ''' The runtime builds the page through this parameterless constructor, and the field
    ''' initializers run as part of it, so both DataTables exist before any page event fires.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
