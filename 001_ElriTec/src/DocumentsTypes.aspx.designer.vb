Option Strict On
Option Explicit On


Partial Public Class DocumentsTypes

    '''<summary>
    '''form1 control.
    '''</summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''l1 control.
    '''</summary>
    Protected WithEvents l1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Label1 control.
    '''</summary>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnNew control.
    '''</summary>
    Protected WithEvents btnNew As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''pnlTypePanel control.
    '''</summary>
    Protected WithEvents pnlTypePanel As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''gridType control.
    '''</summary>
    Protected WithEvents gridType As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''btnUpdate control.
    '''</summary>
    Protected WithEvents btnUpdate As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''imageAddDocTypesRow control.
    '''</summary>
    Protected WithEvents imageAddDocTypesRow As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''txtFolderPrefix control.
    '''</summary>
    Protected WithEvents txtFolderPrefix As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblProjectFolderPrefix control.
    '''</summary>
    Protected WithEvents lblProjectFolderPrefix As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtSampleFolder control.
    '''</summary>
    Protected WithEvents txtSampleFolder As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lblSample control.
    '''</summary>
    Protected WithEvents lblSample As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCustomize control.
    '''</summary>
    Protected WithEvents lblCustomize As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblName control.
    '''</summary>
    Protected WithEvents lblName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''cmdSaveAs control.
    '''</summary>
    Protected WithEvents cmdSaveAs As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''lnkSave control.
    '''</summary>
    Protected WithEvents lnkSave As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lbl1 control.
    '''</summary>
    Protected WithEvents lbl1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblFormatTags control.
    '''</summary>
    Protected WithEvents lblFormatTags As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lnkProject control.
    '''</summary>
    Protected WithEvents lnkProject As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkContact control.
    '''</summary>
    Protected WithEvents lnkContact As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lbl2 control.
    '''</summary>
    Protected WithEvents lbl2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtSampleFile control.
    '''</summary>
    Protected WithEvents txtSampleFile As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btn2 control.
    '''</summary>
    Protected WithEvents btn2 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn3 control.
    '''</summary>
    Protected WithEvents btn3 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn4 control.
    '''</summary>
    Protected WithEvents btn4 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btn1 control.
    '''</summary>
    Protected WithEvents btn1 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''lblFormatTags2 control.
    '''</summary>
    Protected WithEvents lblFormatTags2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblFormatTags3 control.
    '''</summary>
    Protected WithEvents lblFormatTags3 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblFormatTags4 control.
    '''</summary>
    Protected WithEvents lblFormatTags4 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblFormatTags1 control.
    '''</summary>
    Protected WithEvents lblFormatTags1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnResettoDefaultFormat control.
    '''</summary>
    Protected WithEvents btnResettoDefaultFormat As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnDeleteFormat control.
    '''</summary>
    Protected WithEvents btnDeleteFormat As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''pnlCon control.
    '''</summary>
    Protected WithEvents pnlCon As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblFilenamePrefixC control.
    '''</summary>
    Protected WithEvents lblFilenamePrefixC As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtContactFilePrefix control.
    '''</summary>
    Protected WithEvents txtContactFilePrefix As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''pnlProj control.
    '''</summary>
    Protected WithEvents pnlProj As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblFilenamePrefixP control.
    '''</summary>
    Protected WithEvents lblFilenamePrefixP As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtProjectFilePrefix control.
    '''</summary>
    Protected WithEvents txtProjectFilePrefix As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtDocumentType control.
    '''</summary>
    Protected WithEvents txtDocumentType As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnOk control.
    '''</summary>
    Protected WithEvents btnOk As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnDlgCancel control.
    '''</summary>
    Protected WithEvents btnDlgCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''hdnNewDocumentType control.
    '''</summary>
    Protected WithEvents hdnNewDocumentType As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hdnPrefDocTypeId control.
    '''</summary>
    Protected WithEvents hdnPrefDocTypeId As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''dlgFileUpload control.
    '''</summary>
    Protected WithEvents dlgFileUpload As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''lnkRemoveMedia control.
    '''</summary>
    Protected WithEvents lnkRemoveMedia As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''btnUploadCancel control.
    '''</summary>
    Protected WithEvents btnUploadCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''txtHiddenFilePrefix control.
    '''</summary>
    Protected WithEvents txtHiddenFilePrefix As Global.System.Web.UI.WebControls.TextBox
End Class
