Partial Public Class Preference
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This is the same session check as on the maintenance page. Response.End prevents the
        ' view setup and the preference handling below from running.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        'This is to put the ao mode in Session variable in ViewState
        'So that when Session is expired we can reload the application with proper mode
        hdnAOMode.Value = Session("Mode")

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' The user's page view for the Preferences module is applied on every load, postbacks
        ' included.
        AOCulture.gf_SetUserPageView(Me, Security.SecModules.Preferances)

        ' The selection reset and the access check below run only on the first load. Later
        ' postbacks keep the selection state and the visibility already set.
        If Not Page.IsPostBack Then

            'Set Up gridUser_SelectedIndex
            Session("gridUser_SelectedIndex") = -1
            ' -1 and an empty user ID mark that no user row is selected yet.
            Session("gridUser_SelectedUserID") = ""
            'Set Up preference access
            Session("AccessPreferences") = Security.gf_GetOneSecurity(Security.SecModules.System, _
                                                             Security.SystemPrivilege.preferences.ToString)
            ' Without the preferences privilege, every preference and user section is hidden, and
            ' the client function expandUserLst is registered to run at startup.
            If Session("AccessPreferences") = False Then
                'Hide Preferences
                prefSystem.Visible = False
                prefImport.Visible = False
                prefWorkGroups.Visible = False
                prefContacts.Visible = False
                prefProjects.Visible = False
                prefRFP.Visible = False
                prefDocuments.Visible = False
                prefBilling.Visible = False
                prefReports.Visible = False
                prefWebAccess.Visible = False
                userDefaults.Visible = False
                userFormat.Visible = False
                userSecurity.Visible = False
                userReports.Visible = False
                prefUtility.Visible = False
                System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType, "tgl", "expandUserLst();", True)
            End If

            ' The import section is hidden on every first load, whatever the access check
            ' returned.
            prefImport.Visible = False

        End If
    End Sub

End Class
