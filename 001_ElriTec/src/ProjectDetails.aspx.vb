Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports AjaxControlToolkit
Imports System.Data
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports IO = System.IO
Imports VB = Microsoft.VisualBasic
Imports System.Web.Script.Serialization
Partial Public Class ProjectDetails


    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Renders the detail shell for one project and decides, on first load, which tab page the
    ''' client-side show_Page function should open. Page_Load first rejects requests whose stored
    ''' session marker does not match the live session. It then resolves the current project id from
    ''' the query string or session, caches its number, name and client in session, and mirrors them
    ''' into hidden fields. Page_PreRender reads the permission array that Page_Load stores in
    ''' Session("ProjectSec") on first load, so that value must already exist on postbacks. The
    ''' delete and duplicate handlers call shared Project methods and then choose where the browser
    ''' goes next.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A mismatch between the stored "ID" and the live session id is treated as an expired
        ' session: the expiry message is written and Response.End stops the page, so nothing below
        ' runs.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        hdnAOMode.Value = Session("Mode")

        ' Runs on every request, postbacks included, so a projid in the URL always replaces the
        ' project held in session.
        If Request.QueryString("projid") <> Nothing Then
            Session("pid") = Request.QueryString("projid")
        End If

        ' pidOnDemand is filled further down whenever a pid query value is loaded, so it restores
        ' the last project opened that way.
        If Session("pid") Is Nothing Then
            Session("pid") = Session("pidOnDemand")
        End If
        If Not Page.IsPostBack Then
            Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)
            ' fp_SetCureentTab registers its script with the same type and key ("tab") as the
            ' cancel branches below. A later registration with a duplicate pair is ignored, so a
            ' _setTab value wins over a cancel value.
            fp_SetCureentTab()
            If Request.QueryString("cancel") IsNot Nothing Then
                If Request.QueryString("cancel") <> "" Then
                    If Request.QueryString("cancel") = "detailstab" Then
                        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab", "show_Page('ProjectDetails.aspx','detailstab')", True)
                    ElseIf Request.QueryString("cancel") = "generalTab" Then
                        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab", "show_Page('ProjectGeneral.aspx','generalTab')", True)
                    ElseIf Request.QueryString("cancel") = "documentsTab" Then
                        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab", "show_Page('ProjectDocuments.aspx','documentsTab')", True)
                    ElseIf Request.QueryString("cancel").Contains("logsTab") Then

                        ' For example, cancel="logsTab^^Notes" splits into {"logsTab","Notes"},
                        ' and "Notes" goes to hdnlogsTab for the client to use.
                        If Request.QueryString("cancel").Contains("^^") Then
                            Dim pos() As String = Split(Request.QueryString("cancel"), "^^")
                            hdnlogsTab.Value = pos(1)
                        End If

                        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab", "show_Page('ProjectLogs.aspx','logsTab')", True)
                    ElseIf Request.QueryString("cancel") = "eventsTab" Then
                        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab", "show_Page('ProjectEvents.aspx','eventsTab')", True)
                    ElseIf Request.QueryString("cancel").Contains("slipstab") Then
                        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab", "show_Page('ProjectSlips.aspx','slipstab')", True)
                    ElseIf Request.QueryString("cancel").Contains("checklistsTab") Then
                        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab", "show_Page('ProjectCheckLists.aspx','checklistsTab')", True)
                    ElseIf Request.QueryString("cancel").Contains("billingTab") Then
                        ' Expense BY Bill TO Client Feature  13-Oct-2015
                        If Request.QueryString("cancel").Contains("^^") Then
                            ' For example, "billingTab^^Transaction" sets hdnFromInvoice to
                            ' "tran". An unlisted suffix leaves it unchanged, and a FromInvoice
                            ' query value further down overwrites it either way.
                            Dim pos() As String = Split(Request.QueryString("cancel"), "^^")
                            If pos(1) = "Invoices" Then
                                hdnFromInvoice.Value = "true"
                            ElseIf pos(1) = "Transaction" Then
                                hdnFromInvoice.Value = "tran"
                            ElseIf pos(1) = "Options" Then
                                hdnFromInvoice.Value = "options"
                            End If
                        End If
                        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab", "show_Page('../Billing/ProjectBilling.aspx','billingTab')", True)
                    End If
                End If
            End If

            If Session("pagename") <> "add_new" Then
                If Request.QueryString("pid") <> Nothing Then
                    Session("pid") = Request.QueryString("pid")
                    Session("pidOnDemand") = Session("pid")
                    ' Single quotes in the id are doubled before it is placed in the SQL literal;
                    ' one row supplies the number, name and client for the session.
                    Dim lscmd2 As String = "SELECT project_number,project_name,project.contact_id,c.contact_name FROM project left join contact c on c.contact_id=project.contact_id WHERE project_id='" & Replace(CStr(Session("pid")), "'", "''") & "';"
                    Dim lsdt2 As New DataTable
                    Dim lscn As SqlConnection = Web.HttpContext.Current.Session("cnGlobal")
                    lsdt2 = gf_GetDataTable2(lscn, lscmd2)
                    If Not lsdt2 Is Nothing Then
                        If lsdt2.Rows.Count > 0 Then
                            Session("pnum") = lsdt2.Rows(0)("project_number")
                            Session("pname") = lsdt2.Rows(0)("project_name")
                            ' The display text is number and name joined by a colon, e.g.
                            ' "P-100:Bridge".
                            txtprojectname.Text = Session("pnum") & ":" & Session("pname")
                            Session("clientname") = lsdt2.Rows(0)("contact_name")
                            Session("clientid") = lsdt2.Rows(0)("contact_id")
                        End If
                    End If
                Else
                    txtprojectname.Text = Session("pnum") & ":" & Session("pname")
                End If
            Else
                txtprojectname.Text = Session("pnum") & ":" & Session("pname")
                Session("pagename") = ""
            End If
            hdnProjectName.Value = Session("pname")
            hdnProjectNumber.Value = Session("pnum")

            txtprojectname.ToolTip = txtprojectname.Text
            ' The tooltip keeps the full text; the box shows at most 55 characters, so a
            ' 70-character name is cut to its first 55.
            If (txtprojectname.Text.Length > 55) Then
                txtprojectname.Text = txtprojectname.Text.Substring(0, 55)
            End If

            hdncurrentID.Value = Session("pid")
            ' Without a project list in session, the collection falls back to the single current
            ' id.
            If Not Session("ProjectListIDs") Is Nothing Then
                hdnIDcollection.Value = Session("ProjectListIDs")
            Else
                hdnIDcollection.Value = Session("pid")
            End If
            'Aug30,2011
            If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") = "0" Then
                ' These flags are only ever set to "false" here; when the permission is granted,
                ' the field keeps its markup value.
                hdnSlipsView.Value = "false"
            End If
            If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all") = False Then
                hdnSlipsViewHrs.Value = "false"
            End If

            If Request.QueryString("FromInvoice") IsNot Nothing Then
                hdnFromInvoice.Value = Request.QueryString("FromInvoice")
            End If
            If Not Request.QueryString("PanelToShow") Is Nothing Then

                ' Only ProjectLogs.aspx and ProjectBilling.aspx are honoured; both query values
                ' are JavaScript-encoded before being placed in the script. Its key differs from
                ' "tab", so it can run alongside a tab script.
                If Request.QueryString("PanelToShow").Trim() = "ProjectLogs.aspx" Then
                    Page.ClientScript.RegisterStartupScript(GetType(ContactEdit), "Function Call", "<script language=Javascript> show_Page('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("PanelToShow")) & "','logsTab','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("InnerLink")) & "'); </script>")
                ElseIf Request.QueryString("PanelToShow").Trim() = "ProjectBilling.aspx" Then
                    Page.ClientScript.RegisterStartupScript(GetType(ContactEdit), "Function Call", "<script language=Javascript> show_Page('../Billing/" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("PanelToShow")) & "','billingTab','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("InnerLink")) & "'); </script>")
                End If
            End If
            ' This check runs after all session updates. A missing pid, or one that does not parse
            ' as a GUID, sends the user back to the project list.
            If Session("pid") Is Nothing OrElse Not Guid.TryParse(Session("pid").ToString.Trim, New Guid) Then
                Response.Redirect("ProjectList.aspx?Page=Project")
            End If

        End If

    End Sub


#Region "Private sub"


    ''' <summary>
    ''' Takes the id held in Session("projecttobedeletedID"), converts it to a Guid, deletes through
    ''' Project.gf_DeleteAllProject, and then blanks the session entry.
    ''' </summary>
    Private Sub ff_DeleteAllProject()
        Dim lspro As Project = New Project()
        Dim lspid As Guid
        lspid = Session("projecttobedeletedID")

        Project.gf_DeleteAllProject(lspid)
        Session("projecttobedeletedID") = String.Empty
    End Sub

    ''' <summary>
    ''' _setTab carries a page name without extension; ".aspx" is appended and mapped to the id of
    ''' the tab div. For example, _setTab=ProjectBilling becomes "../Billing/ProjectBilling.aspx"
    ''' with "billingTab". For an unrecognised name the script is still registered, with an empty
    ''' div id.
    ''' </summary>
    Private Sub fp_SetCureentTab(Optional ByVal pageName As String = "")
        Dim tabName = ""
        If (Not Request.QueryString("_setTab") Is Nothing) Then
            tabName = Request.QueryString("_setTab").Trim() + ".aspx"
            Dim divenabled = ""
            If tabName = "ProjectDetails.aspx" Then
                divenabled = "detailstab"
            ElseIf tabName = "ProjectGeneral.aspx" Then
                If Not Me.Page.Request.QueryString("PanelToShow") Is Nothing Then
                    ' ProjectGeneral alone forwards PanelToShow, passed as a query string on the
                    ' tab URL.
                    tabName = tabName + "?PanelToShow=" + Me.Page.Request.QueryString("PanelToShow")
                End If
                divenabled = "generalTab"
            ElseIf tabName = "ProjectLogs.aspx" Then
                divenabled = "logsTab"
            ElseIf tabName = "ProjectDocuments.aspx" Then
                divenabled = "documentsTab"
            ElseIf tabName = "ProjectEvents.aspx" Then
                divenabled = "eventsTab"
            ElseIf tabName = "ProjectCheckLists.aspx" Then
                divenabled = "checklistsTab"
            ElseIf tabName = "ProjectSlips.aspx" Then
                divenabled = "slipstab"
            ElseIf tabName = "ProjectBilling.aspx" Then
                tabName = "../Billing/ProjectBilling.aspx"

                divenabled = "billingTab"
                If Not Request.QueryString("BillingTab") Is Nothing Then
                    ' Passes the billing sub-tab requested in the URL on to the client.
                    hdnBillinTab.Value = Request.QueryString("BillingTab")
                End If
            End If
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab", "show_Page('" + System.Web.HttpUtility.JavaScriptStringEncode(tabName) + "','" + System.Web.HttpUtility.JavaScriptStringEncode(divenabled) + "')", True)
        End If
    End Sub


#End Region


    ''' <summary>
    ''' ProjectSec is indexed by permission id, and "0" means denied: 12 controls delete, 7 create
    ''' and 16 duplicate. The results go to hidden fields, so the client can hide the matching
    ''' actions.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        'ID=12   Delete Project
        If Session("ProjectSec")(12) = "0" Then
            hdnCanDeletePro.Value = False
        Else
            hdnCanDeletePro.Value = True
        End If
        'create new
        If Session("ProjectSec")(7) = "0" Then
            hdnCanCreatProj.Value = False
        Else
            hdnCanCreatProj.Value = True
        End If
        'duplicate Id:16
        If Session("ProjectSec")(16) = "0" Then
            hdnCanDupeProj.Value = False
        Else
            hdnCanDupeProj.Value = True
        End If
    End Sub


    Protected Sub lnkcmd_mylist_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkcmd_mylist.Click
        ' Server.Transfer runs the list page on the server, so the browser's address stays the
        ' same.
        Server.Transfer("projectList.aspx?ListType=MyList&Page=Project")
    End Sub

    Protected Sub lnk_deleteProject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnk_deleteProject.Click
        fp_DeleteProject()
    End Sub

    ''' <summary>
    ''' If Project.gf_DeleteAllProjectDetails returns False, the page only alerts the user.
    ''' Otherwise it records the page view, runs the delete, and then chooses the next page from
    ''' what is left.
    ''' </summary>
    Private Sub fp_DeleteProject()

        If Project.gf_DeleteAllProjectDetails(Guid.Parse(Session("pid"))) = False Then

            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "msg", "AlertProjectNotDelete();", True)

        Else
            gf_SaveUserPageView(Me, Security.SecModules.Projects, "MyList", "")
            ff_DeleteAllProject()
            Dim fs_projectNo As String
            Dim lscmd As String
            lscmd = "SELECT COUNT(project_id) FROM project;"
            fs_projectNo = mdlData.gf_ExecuteQueryScalar(lscmd, Web.HttpContext.Current.Session("cnGlobal"))
            ' With no projects left, the browser goes to the list and the cached project is
            ' cleared from session so that later pages cannot reuse it.
            If CInt(fs_projectNo) = 0 Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab", "window.location='../Project/ProjectList.aspx?Page=Project'", True)
                Session("pid") = Nothing
                Session("pnum") = Nothing
                Session("pname") = Nothing
            Else
                ' The first active project created by the current user becomes the new current
                ' project; its id, number and name replace the deleted one in session before the
                ' browser goes to ProjectDetailView.
                lscmd = "SELECT project_number,project_name,clc_project_type_name,clc_contact_name,clc_project_leader_name,status,project_type_display, project_id FROM Project WHERE status='Active' AND created_by_id='" & Replace(CStr(Session("gs_user_id")), "'", "''") & "'"
                Dim lsdt2 As New DataTable
                Dim lscn As SqlConnection = Web.HttpContext.Current.Session("cnGlobal")
                lsdt2 = gf_GetDataTable2(lscn, lscmd)
                If Not lsdt2 Is Nothing Then
                    If lsdt2.Rows.Count > 0 Then
                        Session("pid") = lsdt2.Rows(0)("project_id").ToString()
                        Session("pnum") = lsdt2.Rows(0)("project_number").ToString()
                        Session("pname") = lsdt2.Rows(0)("project_name").ToString()
                        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab", "window.location='../Project/ProjectDetailView.aspx?Page=Project'", True)
                    Else
                        ' When the current user has no active projects, the page falls back to the
                        ' list and clears the same session keys as the zero-count case.
                        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "tab", "window.location='../Project/ProjectList.aspx?Page=Project'", True)
                        Session("pid") = Nothing
                        Session("pnum") = Nothing
                        Session("pname") = Nothing
                    End If
                End If
            End If

        End If

    End Sub

    Protected Sub lnklist_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnklist.Click
        ' Same as the My List link, but it passes ListType=List.
        Server.Transfer("projectList.aspx?ListType=List&Page=Project")
    End Sub

    Private Sub lnkCreateDuplicateProject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCreateDuplicateProject.Click
        Try

            Dim lspid As String
            ' hdnProjectNumber was filled on first load and survives postbacks in view state. The
            ' id comes back as the scalar for the first matching row.
            Dim lscmd2 As String = "SELECT Project_id FROM Project WHERE Project_number='" & Replace(hdnProjectNumber.Value, "'", "''") & "';"
            lspid = gf_ExecuteQueryScalar(lscmd2, Web.HttpContext.Current.Session("cnGlobal"))

            Dim fo_isSuccess As Boolean = False
            ' postEventArgumentID is the page's event-argument field name, so the second value is
            ' whatever argument the client posted with this postback.
            fo_isSuccess = Project.gf_DuplicateProject(lspid, Page.Request.Params.Get(postEventArgumentID))
            If Not fo_isSuccess Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "msg", "alert('The project could not be duplicated.');", True)
            End If

        Catch ex As Exception
            ' An exception gives the same alert as a False result, so the user cannot tell a
            ' failed duplicate from an error.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "msg", "alert('The project could not be duplicated.');", True)
        End Try


    End Sub
End Class
