' Declares the server controls of an ASP.NET web form and a few private fields for per-request
' state, with no event handlers and an empty constructor. The controls include text boxes for
' employee, project, phase, job code, task and date; an approval checkbox and status labels; a
' receipt file upload and several hidden fields; a user cost rate box; and tax type, PST and GST
' checkboxes, text boxes and calculated total labels.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Partial Public Class TEDetail
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' ASP.NET assigns each control from the markup to the field whose name matches its ID, so
    ''' renaming a field without renaming the control leaves the field Nothing. WithEvents lets
    ''' Handles clauses bind to these controls' events.
    ''' </summary>
    Protected WithEvents TeDeailForm As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents Main As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdAddUpdate As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Div_EditableFields As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents pnlTextFields As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtEmpName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtProjectName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents imgSlipstatus As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lblTEStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents pnlApprovedcontrols As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents chkrequireApproval As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblApprovedBy As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtPhaseName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtJobCodeName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label13 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txttask As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label6 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents optTime As Global.System.Web.UI.WebControls.RadioButton
    ''' <summary>
    ''' Hidden field values are posted back with the form, so they carry values across round trips
    ''' that the instance fields below lose.
    ''' </summary>
    Protected WithEvents hdnreceiptName As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents pnumber As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents pname As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnReceiptPath As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnempRate As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnBufferState As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnOldPhaseID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents ddlteemployee As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents hdncurrentID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnIDcollection As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAOMode As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnServiceType As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents saveBtn As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' The uploaded file is read from this control only on the postback that submits it; it is not
    ''' kept across later requests.
    ''' </summary>
    Protected WithEvents floadreceipt As Global.System.Web.UI.WebControls.FileUpload
    Protected WithEvents txtusercostrate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlsliptax As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents ddlTaxType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label30 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCstmTaxPST As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkapplyPST As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Label32 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtapplyPST As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCstmTaxGST As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkapplyGST As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Label33 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtapplyGST As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Lbel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblExt As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCstmPSTBtm As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCalTax1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCstmGSTBtm As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCalTax2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label28 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCalcTaxTotal As Global.System.Web.UI.WebControls.Label

    ''' <summary>
    ''' A new page instance is created for each request, so these fields start from their initial
    ''' values on every request and postback. Here the table and row start as Nothing and must be
    ''' assigned before use.
    ''' </summary>
    Dim _slipDetail As DataTable = Nothing
    Dim _row As DataRow = Nothing
    ''' <summary>
    ''' Defaults to True on every request, so any other value has to be set again each time.
    ''' </summary>
    Dim _istime As Boolean = True
    ''' <summary>
    ''' Has no initializer, so it holds Nothing until it is assigned.
    ''' </summary>
    Dim _slipID As String
    Dim _timeexpenseObj As Time_Expense
    ''' <summary>
    ''' Defaults to False on each request, like the other flags.
    ''' </summary>
    Dim _slipinselectdindexchanged As Boolean = False

    ''' <summary>
    ''' Runs before ASP.NET builds the control tree, so the control fields above are still Nothing
    ''' here and must not be used in this constructor.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
