Option Strict On
Option Explicit On


Partial Public Class NewContactDocument

    '''<summary>
    '''form1 control.
    '''</summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''lblDocIsUnsaved control.
    '''</summary>
    Protected WithEvents lblDocIsUnsaved As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''panelquickdocs control.
    '''</summary>
    Protected WithEvents panelquickdocs As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tv_quickdocs control.
    '''</summary>
    Protected WithEvents tv_quickdocs As Global.System.Web.UI.WebControls.TreeView

    '''<summary>
    '''panelalldocs control.
    '''</summary>
    Protected WithEvents panelalldocs As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tv control.
    '''</summary>
    Protected WithEvents tv As Global.System.Web.UI.WebControls.TreeView

    '''<summary>
    '''panelattach control.
    '''</summary>
    Protected WithEvents panelattach As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnl_selectfolder control.
    '''</summary>
    Protected WithEvents pnl_selectfolder As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''rb_attachfolders control.
    '''</summary>
    Protected WithEvents rb_attachfolders As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''imgAttachmentInfo control.
    '''</summary>
    Protected WithEvents imgAttachmentInfo As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''Pnl_selectsource control.
    '''</summary>
    Protected WithEvents Pnl_selectsource As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''btn_view control.
    '''</summary>
    Protected WithEvents btn_view As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnLanchDoc control.
    '''</summary>
    Protected WithEvents btnLanchDoc As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''txt_pathdesc control.
    '''</summary>
    Protected WithEvents txt_pathdesc As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''pnl_document_date_time control.
    '''</summary>
    Protected WithEvents pnl_document_date_time As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''rd_Dateoption control.
    '''</summary>
    Protected WithEvents rd_Dateoption As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''projectdet control.
    '''</summary>
    Protected WithEvents projectdet As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''pnl_Assigned_Project control.
    '''</summary>
    Protected WithEvents pnl_Assigned_Project As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''txt_Project_Number control.
    '''</summary>
    Protected WithEvents txt_Project_Number As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txt_Project_Name control.
    '''</summary>
    Protected WithEvents txt_Project_Name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Pnl_Assigned_Contacts control.
    '''</summary>
    Protected WithEvents Pnl_Assigned_Contacts As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lnkAddContact control.
    '''</summary>
    Protected WithEvents lnkAddContact As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''grd_Contacts control.
    '''</summary>
    Protected WithEvents grd_Contacts As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''pnl_assigned_notebook control.
    '''</summary>
    Protected WithEvents pnl_assigned_notebook As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''txt_assigned_notebook control.
    '''</summary>
    Protected WithEvents txt_assigned_notebook As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''pnl_title_date control.
    '''</summary>
    Protected WithEvents pnl_title_date As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''txt_title control.
    '''</summary>
    Protected WithEvents txt_title As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txt_date control.
    '''</summary>
    Protected WithEvents txt_date As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblSequenceNo control.
    '''</summary>
    Protected WithEvents lblSequenceNo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtSequenceNo control.
    '''</summary>
    Protected WithEvents txtSequenceNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txt_Description control.
    '''</summary>
    Protected WithEvents txt_Description As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''chk_Filter control.
    '''</summary>
    Protected WithEvents chk_Filter As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''txt_filter_title control.
    '''</summary>
    Protected WithEvents txt_filter_title As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ddlOperator control.
    '''</summary>
    Protected WithEvents ddlOperator As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''txtContains control.
    '''</summary>
    Protected WithEvents txtContains As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ddlTypeFilter control.
    '''</summary>
    Protected WithEvents ddlTypeFilter As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''cmdFind control.
    '''</summary>
    Protected WithEvents cmdFind As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''txt_filter control.
    '''</summary>
    Protected WithEvents txt_filter As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btn_create control.
    '''</summary>
    Protected WithEvents btn_create As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn_cancel control.
    '''</summary>
    Protected WithEvents btn_cancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''tvProjectStructure control.
    '''</summary>
    Protected WithEvents tvProjectStructure As Global.System.Web.UI.WebControls.TreeView

    '''<summary>
    '''btnOk control.
    '''</summary>
    Protected WithEvents btnOk As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnCancel control.
    '''</summary>
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ddlprojectContact control.
    '''</summary>
    Protected WithEvents ddlprojectContact As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''btnContactSearch control.
    '''</summary>
    Protected WithEvents btnContactSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnAddAllContact control.
    '''</summary>
    Protected WithEvents btnAddAllContact As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnAddContact control.
    '''</summary>
    Protected WithEvents btnAddContact As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Image2 control.
    '''</summary>
    Protected WithEvents Image2 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''btnOkInfo control.
    '''</summary>
    Protected WithEvents btnOkInfo As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''fileUploaddocument control.
    '''</summary>
    Protected WithEvents fileUploaddocument As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''Button1 control.
    '''</summary>
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnNoDocExists control.
    '''</summary>
    Protected WithEvents btnNoDocExists As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''gettabname control.
    '''</summary>
    Protected WithEvents gettabname As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnDocPath control.
    '''</summary>
    Protected WithEvents hdnDocPath As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnDocType control.
    '''</summary>
    Protected WithEvents hdnDocType As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdn_contact control.
    '''</summary>
    Protected WithEvents hdn_contact As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''Hidden_Project_Number control.
    '''</summary>
    Protected WithEvents Hidden_Project_Number As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''Hidden_Project_Name control.
    '''</summary>
    Protected WithEvents Hidden_Project_Name As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnTabSelected control.
    '''</summary>
    Protected WithEvents hdnTabSelected As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnIsGeneralFolder control.
    '''</summary>
    Protected WithEvents hdnIsGeneralFolder As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnUnsaved control.
    '''</summary>
    Protected WithEvents hdnUnsaved As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnRadioAttachType control.
    '''</summary>
    Protected WithEvents hdnRadioAttachType As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnAttachmentDocPath control.
    '''</summary>
    Protected WithEvents hdnAttachmentDocPath As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnFlagRequireData control.
    '''</summary>
    Protected WithEvents hdnFlagRequireData As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnCallFrom control.
    '''</summary>
    Protected WithEvents hdnCallFrom As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnIsAssignedContact control.
    '''</summary>
    Protected WithEvents hdnIsAssignedContact As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnChekDialogState control.
    '''</summary>
    Protected WithEvents hdnChekDialogState As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnDateoption control.
    '''</summary>
    Protected WithEvents hdnDateoption As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnNodePath control.
    '''</summary>
    Protected WithEvents hdnNodePath As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnLoadSelectedProjectStructure control.
    '''</summary>
    Protected WithEvents hdnLoadSelectedProjectStructure As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnSelectedNodeParentId control.
    '''</summary>
    Protected WithEvents hdnSelectedNodeParentId As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnIsSystemDoc control.
    '''</summary>
    Protected WithEvents hdnIsSystemDoc As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnCheckUniqueDocforProject control.
    '''</summary>
    Protected WithEvents hdnCheckUniqueDocforProject As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnFileUncPath control.
    '''</summary>
    Protected WithEvents hdnFileUncPath As Global.System.Web.UI.WebControls.HiddenField
End Class
