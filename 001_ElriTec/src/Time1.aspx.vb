' Declares the server-side half of a web page: fields that receive the page's form, labels, text
' boxes, grid, buttons and hidden fields once the markup is compiled, plus a few private fields
' for per-request data work. No handlers or logic live here, so any behavior these controls take
' part in comes from other partial declarations of Time1 and from the markup. The class inherits
' Page, so each request builds a fresh instance and every field starts again from its initializer.
Partial Public Class Time1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each field below is bound to the server control with the same ID when the page markup is
    ''' compiled into a class derived from this one. Each field must therefore stay at least
    ''' Protected and keep the exact ID used in the markup. A field with no matching control stays
    ''' Nothing and fails at its first use. WithEvents is what lets handlers use Handles clauses on
    ''' these controls, so removing it breaks those handlers at compile time. The Global prefix
    ''' makes System resolve to the root namespace even inside ElriTec.
    ''' </summary>
    Protected WithEvents TimeCard As Global.System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' HiddenField values post back with the form, so this and the other hidden fields below carry
    ''' values between browser and server across round trips without being displayed.
    ''' </summary>
    Protected WithEvents hdnBufferState As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents Lbl_Emp As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddEmployee As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmdMe As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Label17 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtTEWeek As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdPreviousWeek As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents Label14 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Sunday through Saturday, plus a total, each get a generic HTML element declared just before
    ''' a label with a matching suffix, and this pairing repeats through the Saturday pair below.
    ''' </summary>
    Protected WithEvents Total_Div4 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Slip_Eff_Total As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Sun_Div4 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Slip_Eff_SUN As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Mon_Div4 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Slip_Eff_MON As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Tue_Div4 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Slip_Eff_TUE As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Wed_Div4 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Slip_Eff_Wed As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Thu_Div4 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Slip_Eff_THU As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Fri_Div4 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Slip_Eff_FRI As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Sat_Div4 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Slip_Eff_SAT As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbl_EmpNameAndWeekDay As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label19 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label21 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblpercentComplete As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label23 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label25 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label27 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label29 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtSlipDateheader As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtProjectHeader As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPhaseHeader As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtJobCodeHeader As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDescriptionHeader As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txttask As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents chkChargeHeader As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtHoursHeader As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnNew As Global.System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' A GridView renders no rows until it is given a data source and bound, so its contents on
    ''' each request depend on that binding or on what view state restores.
    ''' </summary>
    Protected WithEvents gridTE As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lbltotaltxt As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txttotaltime As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents HiddenContextDayDate As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents gridTE_HiddenProjectHeader As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents gridTE_HiddenPhaseHeader As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents gridTE_HiddenJobCodeHeader As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents Hidden_TEID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents Hidden_modified_by_id As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents gridTE_HiddenuserID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents HiddenTE_UpdateType As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents Hidden_Tax1 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents Hidden_Tax2 As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents Hiddenusertaskfortask As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents Hiddentask As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents pnumber As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents pname As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents txtTEWeek_HdenValue As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnOldPhaseID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents cmdOneDay As Global.System.Web.UI.WebControls.Button
    Protected WithEvents crInfocontainer As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Like every HiddenField, these hold only strings, so any symbol, separator or format value
    ''' kept in them reaches the server as text and must be parsed or applied by hand.
    ''' </summary>
    Protected WithEvents CrSymbol As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents CrDecimalSeperator As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents CrGroupSeperator As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents crTestValue As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents AODateFormat As Global.System.Web.UI.WebControls.HiddenField

#Region "Public_Variable_Deceleration"

    ''' <summary>
    ''' A class-level Dim is Private, so dt, dr and ls_SQL are visible to every member of Time1
    ''' across its partial declarations but not to the class compiled from the markup; dt and dr
    ''' start as Nothing and must be assigned before use.
    ''' </summary>
    Dim dt As DataTable = Nothing
    Dim dr As DataRow = Nothing
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so string members such as Length can be
    ''' called on it before any text is assigned.
    ''' </summary>
    Dim ls_SQL As String = ""
    ''' <summary>
    ''' Unlike dt and dr, the DataSet is created with the instance, so it exists but holds no tables
    ''' at first; because the page object is rebuilt on each request, nothing added to it carries
    ''' over to the next postback.
    ''' </summary>
    Dim data_set As New DataSet
    ''' <summary>
    ''' A Double defaults to 0, so until it is assigned the hours read as zero rather than as
    ''' missing.
    ''' </summary>
    Private _Hours As Double

#End Region

    ''' <summary>
    ''' Even with an empty body, this constructor runs the field initializers above first, so the
    ''' DataSet and the empty string exist before any page event.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
