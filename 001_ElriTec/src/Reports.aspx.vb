' Declares the server controls of a report-selection page as typed fields so the page's code can
' read and set them, and holds search state for one request. ASP.NET builds a page class from the
' markup that inherits this class. It assigns each Protected field the control whose ID equals the
' field's name, so the names and types here must match the markup tags. The WithEvents fields let
' handlers attach through Handles clauses. The two private fields start empty on every request
' because each request creates a new page instance.
Imports System.Web
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System
Imports System.Web.UI

Partial Public Class Reports
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Web Forms allows only one server-side form per page, so every input control below must sit
    ''' inside this form for its value to post back.
    ''' </summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents pnlMain As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents tvStandardReports As Global.System.Web.UI.WebControls.TreeView
    ''' <summary>
    ''' This is the older DataGrid, while gridAddressToUse is a GridView; their events and binding
    ''' members differ, so a handler written for one will not fit the other.
    ''' </summary>
    Protected WithEvents gridCustomReports As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents ddCustomReports As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblReportName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtDescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents imgPreview As Global.System.Web.UI.WebControls.Image
    Protected WithEvents divDisplayDetails As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblDisplayDetails As Global.System.Web.UI.WebControls.Label
    Protected WithEvents divSortControls As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblSortBy As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkEmployee As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblEmployee As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddEmpRole As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkPageBreak As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkServiceType As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblServiceType As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkProject As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblProject As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddProject As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkPhase As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblPhase As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkJobCode As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblJobCode As Global.System.Web.UI.WebControls.Label
    Protected WithEvents chkExpenseType As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblExpenseType As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblSortddOne As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' A DropDownList posts back only its selected value, so the same items must exist on postback
    ''' for that selection to be matched to an item.
    ''' </summary>
    Protected WithEvents firstSortDD As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkAddressToUse As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblAddressToUse As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gridAddressToUse As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lblDropDownOne As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddOne As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblDropDownTwo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddTwo As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents divBottom As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div1 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblRecordsInclude As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAsOf As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The text arrives exactly as typed, so code that turns it into a date has to cope with empty
    ''' or malformed input.
    ''' </summary>
    Protected WithEvents txtASOFDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents chkShowHide As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblShowHide As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddProjectStatus As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblDateRange As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' This type comes from this project's ElriTec namespace, not from System.Web, so the tag
    ''' in the markup and this field's declared type must stay in step.
    ''' </summary>
    Protected WithEvents drsstart_date_ft As Global.ElriTec.DateTimeRangeSelector
    Protected WithEvents chkUseCurrentFoundSet As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnSearch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblRecordCount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents div2 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblOutputFormat As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' These four radio buttons are separate controls here, and whether they exclude one another
    ''' depends on a shared GroupName in the markup, so each Checked value has to be read on its
    ''' own.
    ''' </summary>
    Protected WithEvents rdbPDF As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdbRTF As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdbExport As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdbViewer As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents btnSaveReport As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnRunReport As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' HiddenField values travel to the browser and back with the form, so whatever is read from
    ''' this and the later hidden fields on postback is user-supplied input.
    ''' </summary>
    Protected WithEvents hiddenDescriptionOldValue As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents pnlSaveCustomReport As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblCustomName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCustomName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents chkSharedReport As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnSaveCustomReport As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancelCustomReport As Global.System.Web.UI.WebControls.Button
    Protected WithEvents hdnCustomReportName As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnFlagPublic As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents VScrollPos As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnRunReport As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnSaveModify As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnShowChkShared As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents crInfocontainer As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents AODateFormat As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' This table is created again with each page instance, so it is empty at the start of every
    ''' request, postbacks included; rows needed across requests have to be reloaded each time.
    ''' </summary>
    Private dt_CurrentSearchtable As New DataTable
    ''' <summary>
    ''' A class-level Dim is Private, and starting at String.Empty instead of Nothing lets
    ''' comparisons and concatenation run without a null check.
    ''' </summary>
    Dim fstrSearchTableName As String = String.Empty

    ''' <summary>
    ''' ASP.NET needs a public parameterless constructor to create the page class built from the
    ''' markup; the field initializers above, such as the new DataTable, run here before the empty
    ''' body.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
