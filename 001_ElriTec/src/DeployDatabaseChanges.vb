' Brings a client database's schema and seed data up to the build number of the running assembly.
' ApplySchemaPatches reads the stored build from ol_client.minor_version and compares it with the
' assembly's file build part. It then runs, in ascending order, every patch block whose threshold
' is above the stored build, and each block stamps its build through fp_UpdateAppVersion. Blocks
' that reseed system reports call LoadMasterDBSettings, which batch-inserts rows copied from a
' local Jet database file under the Setting folder. Every other statement runs on the connection
' held in session "cnGlobal", through the mdlData helpers. The remaining private routines rebuild
' parent invoice line items from their children's amounts, rebuild phase display names down a
' phase tree, and create date and time indexes.
Imports ElriTec.mdlData
Imports System.Data.SqlClient
Imports System.Web
Imports ElriTec.SQLNative
Imports Jayrock.Json.Conversion

''' <summary>
''' Every member is Shared, so state is held per application domain rather than per instance, and
''' every session that calls in shares these fields.
''' </summary>
Public Class DeployDatabaseChanges


    'Store app version number before every deployment.
    Private Shared ls_CurrentAppVersion As String = String.Empty

    'Store New App version which we got from the source.
    '1) Major: Completely a new verion of application.
    '2) Minor: Downwards incompatible change. 
    '2) Build: Upwards Compatible change
    Private Shared li_newMajor As Integer = 0
    Private Shared li_newMinor As Integer = 0
    ''' <summary>
    ''' Only the build part is compared with the stored minor_version; the major, minor and revision
    ''' parts are read but play no part in choosing patches.
    ''' </summary>
    Private Shared li_newBuild As Integer = 0
    Private Shared li_newRevision As Integer = 0

    ''' <summary>
    ''' Returns False when the stored build already equals the assembly build, or when any statement
    ''' throws. Returns True once every applicable block has run. Worked example: stored build 14
    ''' and assembly build 121 run the blocks for 16, 34, 37, 38, 64, 73, 111, 112 and 121, stamping
    ''' each in turn. A stored build above the assembly build, such as 200, runs no block and still
    ''' returns True.
    ''' </summary>
    Public Shared Function ApplySchemaPatches() As Boolean

        'Get Current application version
        ls_CurrentAppVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion

        'Get new version numbers
        li_newMajor = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart
        li_newMinor = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart
        ' The file build part is the third number of the file version, so a version a.b.121.d
        ' yields 121 here.
        li_newBuild = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart
        li_newRevision = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FilePrivatePart

        ' True only when the stored build is exactly 1; the flag is local to this call.
        Dim ll_reassignROIflags As Boolean = False

        'Declares
        Dim ls_SQL As String = String.Empty
        ' Statements run one at a time, so a failure inside a block leaves that block's earlier
        ' statements applied while its build stays unstamped. The next call then starts again at
        ' that block.
        Try
            'Get current client version
            Dim li_curBuild As Integer = gf_ExecuteQueryScalar("SELECT minor_version FROM ol_client;", HttpContext.Current.Session("cnGlobal"), "Integer")
            If (li_curBuild = 1) Then
                ll_reassignROIflags = True
            End If
            ' Only an exact match skips patching. A lower stored build falls through to the
            ' blocks, and a higher one falls through too but satisfies no threshold.
            If (li_curBuild = li_newBuild) Then
                'We are already upto the table
                'No Need to apply patches
                Return False
            End If

            ' Every threshold is tested against the build read once at the start, not against the
            ' stamps written during this call, so one call runs every block above the stored build
            ' in sequence.
            If li_curBuild < 5 Then
                ls_SQL = "ALTER TABLE report ADD mreports_param10 VARCHAR(100) NULL"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ' Each stamp is written right after its block, so a later failure does not cause
                ' finished blocks to run again.
                fp_UpdateAppVersion(5)
            End If
            If li_curBuild < 10 Then
                ' The new column is added before the UPDATE that fills it; the reverse order would
                ' reference a column that does not yet exist.
                ls_SQL = "ALTER TABLE invoice_options ADD Flag_Show_Task INT NULL;"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ' Copies each project's flag_use_tasks_for_time into its invoice options. Rows
                ' whose project_id matches no project get NULL from the subquery.
                ls_SQL = "UPDATE invoice_options SET flag_Show_Task = (SELECT flag_use_tasks_for_time FROM project WHERE project.project_id=invoice_options.project_id);"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = "ALTER TABLE Project_Bill ADD Flag_Show_Task INT NULL;"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = "UPDATE Project_Bill SET flag_Show_Task = (SELECT flag_use_tasks_for_time FROM project WHERE project.project_id=Project_Bill.project_id);"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)

                ' Removes system reports, but keeps rows whose IsCustom is 1 or 3, with NULL
                ' counted as 0. LoadMasterDBSettings then adds the master copies of the report
                ' table back.
                ls_SQL = "DELETE FROM report where flag_system=1 AND ISNULL(IsCustom,0) NOT IN (1, 3);"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ' Reloads the whole report table from the master file through a separate
                ' connection; a failed insert throws into the outer Catch, and build 10 is then
                ' not stamped.
                LoadMasterDBSettings("report")

                'Delete all existing configuration for predefined report
                ls_SQL = "DELETE FROM user_security_report WHERE report_id NOT IN (SELECT report_id from report) OR report_id = '00000118-0000-0000-0000-000000000000'; "
                ' Clears user grants that point at reports removed by the reload, and every grant
                ' for the one fixed report id, so that report's defaults below start from nothing.
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                'Incase of some client dont have ol_client_id column in user_security_report table
                ls_SQL = "DELETE FROM user_security_report WHERE ol_client_id IS NULL; "
                ' Executes the removal of user grants whose ol_client_id is NULL.
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ' The same clean-up for group grants: orphaned report ids and the fixed report id
                ' are removed.
                ls_SQL = "DELETE FROM Security_Group_Report WHERE report_id NOT IN (SELECT report_id FROM report)  OR report_id = '00000118-0000-0000-0000-000000000000'; "
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)

                ls_SQL = "SELECT COUNT(*) FROM security_group_report WHERE report_id = '00000118-0000-0000-0000-000000000000';"
                ' Counts the group grants left for the fixed report id after the delete above; the
                ' default grants are inserted only when none remain.
                Dim li_SRCounter As Integer = gf_ExecuteQueryScalar(ls_SQL, HttpContext.Current.Session("cnGlobal"))
                ' Holds zero or one row: the fixed report id, if the master reload brought it
                ' back. With zero rows the inner loops below run no iterations and no grants are
                ' written.
                Dim lrows_report_id As DataRowCollection = gf_GetDataRows("SELECT report_id FROM report where report_id = '00000118-0000-0000-0000-000000000000' ORDER BY report_id ;")
                Dim ls_Report_id As String = String.Empty
                'Setup Default Group Level Security Acccess
                If li_SRCounter = 0 Then
                    ' Every security group gets a grant, whatever its other settings.
                    Dim lrows_SecGroup As DataRowCollection = gf_GetDataRows("SELECT * FROM security_group;")
                    Dim li_sGroup As Integer = 0
                    Dim li_report As Integer = 0
                    ' One row is inserted per group per report. For example, 3 groups and 1 report
                    ' give 3 security_group_report rows, each allowed (1) with ol_client_id 1.
                    For li_sGroup = 0 To (lrows_SecGroup.Count - 1)
                        For li_report = 0 To (lrows_report_id.Count - 1)
                            'Check default value of report_id
                            If lrows_report_id IsNot Nothing AndAlso lrows_report_id.Count > 0 Then
                                ' A NULL or empty report_id falls back to Guid.Empty's text rather
                                ' than skipping the insert.
                                If lrows_report_id(li_report)("report_id") IsNot DBNull.Value AndAlso lrows_report_id(li_report)("report_id").ToString <> "" Then
                                    ls_Report_id = lrows_report_id(li_report)("report_id").ToString
                                Else
                                    ls_Report_id = Guid.Empty.ToString
                                End If
                            End If
                            'Insert default extension
                            ls_SQL = "INSERT INTO security_group_report (security_group_report_id, report_id, security_group_id, is_allowed, ol_client_id) "
                            ' Each grant gets a fresh Guid key, so running this block again adds
                            ' new rows instead of colliding with old ones. Only the zero count
                            ' check above prevents duplicates.
                            ls_SQL &= " VALUES ('" & Guid.NewGuid.ToString & "',"
                            ls_SQL &= "'" & ls_Report_id & "',"
                            ls_SQL &= "'" & lrows_SecGroup(li_sGroup)("security_group_id").ToString & "',"
                            ls_SQL &= "1,"
                            ls_SQL &= "1);"
                            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                        Next li_report
                    Next li_sGroup
                End If
                'Setup Default User Level Security Access
                ls_SQL = "SELECT COUNT(*) FROM user_security_report WHERE report_id = '00000118-0000-0000-0000-000000000000';"
                ' The user grant count is taken separately from the group count, so either set can
                ' be seeded while the other is left as it is.
                li_SRCounter = gf_ExecuteQueryScalar(ls_SQL, HttpContext.Current.Session("cnGlobal"))
                If li_SRCounter = 0 Then
                    Dim ls_User_Id As String = String.Empty
                    Dim lrows_User As DataRowCollection = gf_GetDataRows("SELECT user_id FROM user_table ORDER BY user_id;")
                    ' Every user in user_table receives one grant per report row, in user_id
                    ' order.
                    For li_User As Integer = 0 To (lrows_User.Count - 1)
                        'Check default value of USer_Id
                        If lrows_User(li_User)("user_id") IsNot DBNull.Value AndAlso lrows_User(li_User)("user_id").ToString <> "" Then
                            ls_User_Id = lrows_User(li_User)("user_id").ToString
                        Else
                            ' A blank or NULL user_id is replaced by the session's gs_user_id,
                            ' which is the user running this upgrade.
                            ls_User_Id = HttpContext.Current.Session("gs_user_id").ToString
                        End If
                        ' Users times reports rows are inserted; for example, 5 users and 1 report
                        ' give 5 user_security_report rows.
                        For li_report As Integer = 0 To (lrows_report_id.Count - 1)
                            'Check default value of report_id
                            If lrows_report_id IsNot Nothing AndAlso lrows_report_id.Count > 0 Then
                                If lrows_report_id(li_report)("report_id") IsNot DBNull.Value AndAlso lrows_report_id(li_report)("report_id").ToString <> "" Then
                                    ls_Report_id = lrows_report_id(li_report)("report_id").ToString
                                Else
                                    ls_Report_id = Guid.Empty.ToString
                                End If
                            End If
                            'Insert default extension
                            ls_SQL = "INSERT INTO user_security_report (users_security_report_id, report_id, user_id, is_allowed, ol_client_id, is_custom) "
                            ' is_custom is written as NULL, and is_allowed and ol_client_id are
                            ' both written as 1.
                            ls_SQL &= " VALUES ('" & Guid.NewGuid.ToString & "',"
                            ls_SQL &= "'" & ls_Report_id & "',"
                            ls_SQL &= "'" & ls_User_Id & "',"
                            ls_SQL &= "1,"
                            ls_SQL &= "1,"
                            ls_SQL &= "NULL);"
                            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                        Next li_report
                    Next li_User
                End If
                ' Build 10 is stamped only after both grant sets are seeded, so a failure in
                ' either loop repeats the whole block on the next call.
                fp_UpdateAppVersion(10)
            End If
            If li_curBuild < 14 Then
                ' A nullable column is added, so existing report rows need no default value.
                ls_SQL = "ALTER TABLE report ADD mreports_param11 VARCHAR(100) NULL"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                fp_UpdateAppVersion(14)
            End If
            If li_curBuild < 16 Then
                ' Unlike the blocks for 10 and 121, this delete removes every system report,
                ' including those marked IsCustom 1 or 3, before the master copy is reloaded.
                ls_SQL = "DELETE FROM report where flag_system=1;"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ' Reloads system reports from the master file so the two fixed report ids queried
                ' below can be present again.
                LoadMasterDBSettings("report")

                'Delete all existing configuration for predefined report
                ls_SQL = "DELETE FROM user_security_report WHERE report_id NOT IN (SELECT report_id from report) OR report_id IN('00000120-0000-0000-0000-000000000000' , '00000121-0000-0000-0000-000000000000'); "
                ' Clears user grants for reports gone after the reload and for both fixed report
                ' ids, so those ids start without grants.
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                'Incase of some client dont have ol_client_id column in user_security_report table
                ls_SQL = "DELETE FROM user_security_report WHERE ol_client_id IS NULL; "
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = "DELETE FROM Security_Group_Report WHERE report_id NOT IN (SELECT report_id FROM report)  OR report_id IN ('00000120-0000-0000-0000-000000000000' , '00000121-0000-0000-0000-000000000000'); "
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)

                ls_SQL = "SELECT COUNT(*) FROM security_group_report WHERE report_id IN('00000120-0000-0000-0000-000000000000','00000121-0000-0000-0000-000000000000');"
                ' One count covers both fixed ids together, so seeding happens only when neither
                ' id has any group grant.
                Dim li_SRCounter As Integer = gf_ExecuteQueryScalar(ls_SQL, HttpContext.Current.Session("cnGlobal"))
                ' Up to two rows, ordered by report_id; every group receives one grant per row
                ' found.
                Dim lrows_report_id As DataRowCollection = gf_GetDataRows("SELECT report_id FROM report where report_id IN ('00000120-0000-0000-0000-000000000000','00000121-0000-0000-0000-000000000000') ORDER BY report_id ;")
                Dim ls_Report_id As String = String.Empty
                'Setup Default Group Level Security Acccess
                If li_SRCounter = 0 Then
                    Dim lrows_SecGroup As DataRowCollection = gf_GetDataRows("SELECT * FROM security_group;")
                    For li_sGroup As Integer = 0 To (lrows_SecGroup.Count - 1)
                        ' For example, 4 groups and both reports present give 8
                        ' security_group_report rows.
                        For li_report As Integer = 0 To (lrows_report_id.Count - 1)
                            'Check default value of report_id
                            If lrows_report_id IsNot Nothing AndAlso lrows_report_id.Count > 0 Then
                                If lrows_report_id(li_report)("report_id") IsNot DBNull.Value AndAlso lrows_report_id(li_report)("report_id").ToString <> "" Then
                                    ls_Report_id = lrows_report_id(li_report)("report_id").ToString
                                Else
                                    ls_Report_id = Guid.Empty.ToString
                                End If
                            End If
                            'Insert default extension
                            ls_SQL = "INSERT INTO security_group_report (security_group_report_id, report_id, security_group_id, is_allowed, ol_client_id) "
                            ls_SQL &= " VALUES ('" & Guid.NewGuid.ToString & "',"
                            ls_SQL &= "'" & ls_Report_id & "',"
                            ls_SQL &= "'" & lrows_SecGroup(li_sGroup)("security_group_id").ToString & "',"
                            ls_SQL &= "1,"
                            ls_SQL &= "1);"
                            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                        Next li_report
                    Next li_sGroup
                End If
                'Setup Default User Level Security Access
                ls_SQL = "SELECT COUNT(*) FROM user_security_report WHERE report_id IN ('00000120-0000-0000-0000-000000000000','00000121-0000-0000-0000-000000000000');"
                ' The same rule applies to user grants: they are seeded only if neither fixed id
                ' has any, giving users times reports rows.
                li_SRCounter = gf_ExecuteQueryScalar(ls_SQL, HttpContext.Current.Session("cnGlobal"))
                If li_SRCounter = 0 Then
                    Dim ls_User_Id As String = String.Empty
                    Dim lrows_User As DataRowCollection = gf_GetDataRows("SELECT user_id FROM user_table ORDER BY user_id;")
                    For li_User As Integer = 0 To (lrows_User.Count - 1)
                        'Check default value of USer_Id
                        If lrows_User(li_User)("user_id") IsNot DBNull.Value AndAlso lrows_User(li_User)("user_id").ToString <> "" Then
                            ls_User_Id = lrows_User(li_User)("user_id").ToString
                        Else
                            ls_User_Id = HttpContext.Current.Session("gs_user_id").ToString
                        End If
                        For li_report As Integer = 0 To (lrows_report_id.Count - 1)
                            'Check default value of report_id
                            If lrows_report_id IsNot Nothing AndAlso lrows_report_id.Count > 0 Then
                                If lrows_report_id(li_report)("report_id") IsNot DBNull.Value AndAlso lrows_report_id(li_report)("report_id").ToString <> "" Then
                                    ls_Report_id = lrows_report_id(li_report)("report_id").ToString
                                Else
                                    ls_Report_id = Guid.Empty.ToString
                                End If
                            End If
                            'Insert default extension
                            ls_SQL = "INSERT INTO user_security_report (users_security_report_id, report_id, user_id, is_allowed, ol_client_id, is_custom) "
                            ls_SQL &= " VALUES ('" & Guid.NewGuid.ToString & "',"
                            ls_SQL &= "'" & ls_Report_id & "',"
                            ls_SQL &= "'" & ls_User_Id & "',"
                            ls_SQL &= "1,"
                            ls_SQL &= "1,"
                            ls_SQL &= "NULL);"
                            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                        Next li_report
                    Next li_User
                End If
                ' Build 16 is stamped only after both grant sets for the two reports are written.
                fp_UpdateAppVersion(16)
            End If
            If li_curBuild < 34 Then
                ' Replaces the stored query text of one chart series. Doubled quotes are SQL
                ' escapes for a single quote inside the string literal. The stored query unions
                ' four month lists drawn from time_expense, split by slip type and by charge or
                ' reimbursable status. Each month is labelled with the first three letters of the
                ' month name, a hyphen and the last two digits of the year, and the result is
                ' sorted by year, then month.
                ls_SQL = "UPDATE chart_series SET series_sql_query  = 'SELECT    Substring (DATENAME (M ,MAX(TE.slip_date)), 0, 4) + ''-'' + Substring "
                ls_SQL &= "(DATENAME (YYYY   ,MAX(TE.slip_date)), 3, 4) AS MyMonthName,MONTH(TE.slip_date)AS MyMonth,  YEAR(TE.slip_date)AS MyYear FROM  "
                ls_SQL &= "time_expense TE  LEFT JOIN Project P ON P.Project_ID=TE.Project_ID    WHERE  TE.ol_client_id = 1 AND   TE.slip_type_id = 1 AND "
                ls_SQL &= "TE.charge_status_id=1 AND MONTH(TE.slip_date) IS NOT NULL GROUP BY  YEAR(TE.slip_date),  MONTH(TE.slip_date) UNION SELECT   Substring (DATENAME (M ,MAX(TE.slip_date)), 0, 4) + ''-'' + "
                ls_SQL &= "Substring (DATENAME (YYYY   ,MAX(TE.slip_date)), 3, 4) AS MyMonthName,  MONTH(TE.slip_date)AS MyMonth,  YEAR(TE.slip_date)AS MyYear FROM  time_expense TE    LEFT JOIN Project P ON P.Project_ID=TE.Project_ID   "
                ls_SQL &= "WHERE  TE.ol_client_id = 1  AND TE.slip_type_id = 1 AND TE.charge_status_id=0 AND MONTH(TE.slip_date) IS NOT NULL GROUP BY  MONTH(TE.slip_date),  YEAR(TE.slip_date) UNION SELECT    Substring "
                ls_SQL &= "(DATENAME (M ,MAX(TE.slip_date)), 0, 4) + ''-'' + Substring (DATENAME (YYYY ,MAX(TE.slip_date )), 3, 4)  AS MyMonthName,  MONTH(TE.slip_date)AS MyMonth,  YEAR(TE.slip_date)AS MyYear  "
                ls_SQL &= "FROM  time_expense TE    LEFT JOIN Project P ON P.Project_ID=TE.Project_ID    WHERE  TE.ol_client_id = 1 AND  TE.slip_type_id = 2 AND  TE.flag_reimbursable = 1  AND MONTH(TE.slip_date) "
                ls_SQL &= "IS NOT NULL GROUP BY  YEAR(TE.slip_date),  MONTH(TE.slip_date) UNION SELECT   Substring (DATENAME (M ,MAX(TE.slip_date)), 0, 4) + ''-'' + Substring (DATENAME (YYYY   ,MAX(TE.slip_date)), 3, 4) AS MyMonthName,  "
                ls_SQL &= "MONTH(TE.slip_date)AS MyMonth,  YEAR(TE.slip_date)AS MyYear FROM  time_expense TE    LEFT JOIN Project P ON P.Project_ID=TE.Project_ID    WHERE  TE.ol_client_id = 1 AND  TE.slip_type_id = 2 AND  TE.flag_reimbursable = 0  "
                ls_SQL &= "AND MONTH(TE.slip_date) IS NOT NULL GROUP BY  YEAR(TE.slip_date),  MONTH(TE.slip_date)  ORDER BY  MyYear ASC,  MyMonth ASC' WHERE  series_id = '2F4D6D5B-11BF-4367-B150-7568BF7451F5' ;"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                fp_UpdateAppVersion(34)
            End If
            If li_curBuild < 37 Then
                ' Renames one privilege category, found by its fixed id; if no row has that id,
                ' nothing changes.
                ls_SQL = "UPDATE security_privilege_category SET name = 'Project Tasks' WHERE security_privilege_category_id = '00000007-0000-0000-0000-000000000000';"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                fp_UpdateAppVersion(37)
            End If
            If li_curBuild < 38 Then
                ' Adds a nullable uniqueidentifier column, so existing transaction rows keep NULL
                ' there.
                ls_SQL = "ALTER  TABLE transaction_table ADD transfer_trans_id UNIQUEIDENTIFIER NULL"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                fp_UpdateAppVersion(38)
            End If

            If li_curBuild < 64 Then
                ' Both address lines become nvarchar(55). Data that does not fit the new type
                ' makes the ALTER throw, and the whole upgrade then returns False.
                ls_SQL = "ALTER TABLE address ALTER COLUMN address1 nvarchar(55)"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = "ALTER TABLE address ALTER COLUMN address2 nvarchar(55)"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)

                ' Converts long text columns on ten tables to nvarchar(MAX), one statement each. A
                ' failure stops at that table, and earlier tables keep their new type.
                ls_SQL = "ALTER TABLE rfi ALTER COLUMN description nvarchar(MAX)"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = "ALTER TABLE note ALTER COLUMN note_comment nvarchar(MAX)"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = "ALTER TABLE drawing ALTER COLUMN comments nvarchar(MAX)"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = "ALTER TABLE submittal ALTER COLUMN comments nvarchar(MAX)"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = "ALTER TABLE project_task ALTER COLUMN task_comment nvarchar(MAX)"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = "ALTER TABLE user_hr ALTER COLUMN bio nvarchar(MAX)"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = "ALTER TABLE project_publication ALTER COLUMN description nvarchar(MAX)"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = "ALTER TABLE project_member ALTER COLUMN user_bio nvarchar(MAX)"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = "ALTER TABLE project_custom_field ALTER COLUMN field_value nvarchar(MAX)"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = "ALTER TABLE email ALTER COLUMN email_html_body nvarchar(MAX)"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = "ALTER TABLE email ALTER COLUMN email_text_body nvarchar(MAX)"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                fp_UpdateAppVersion(64)
            End If

            If li_curBuild < 73 Then
                ' Swaps a fixed company name inside the stored invoice summary label for the
                ' company_name held in ol_client. The subquery must return a single value,
                ' otherwise SQL Server raises an error.
                ls_SQL = "UPDATE pref_bill_label SET ParamValue=REPLACE(ParamValue, 'Example Design Group LLC', (SELECT Company_name FROM ol_client)) WHERE ParamName='pInvLabSumInvMsg'"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ' The threshold is 73 but the stamp is 74: a database at 73 skips this block,
                ' while one at 72 or below runs it and is recorded as 74.
                fp_UpdateAppVersion(74)
            End If
            'Uptil Here the version moved from 7.4 -> 10.109
            If li_curBuild < 109 Then
            End If
            'This line is the last done line of upgrade script from 10 -> 11
            If li_curBuild < 111 Then
                ' Adds two plain indexes on time_expense, one on hours and one on the cost_rate
                ' and hours pair.
                ls_SQL = " CREATE INDEX pk_timeExpense_hours ON time_expense(hours);"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                ls_SQL = " CREATE INDEX pk_timeExpense_costrateHours ON time_expense(cost_rate,hours);"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                fp_UpdateAppVersion(111)
            End If

            If li_curBuild < 112 Then
                ' Textual REPLACE across every chart_series row. Only queries containing the exact
                ' old text, spacing included, change. The new CASE avoids dividing by a zero
                ' MAX(TotSum): for example, 2.5 hours out of 10 gives ROUND(0.25,3)*100 = 25,
                ' while a total of 0 yields the hours times 100.
                ls_SQL = "UPDATE chart_series SET series_sql_query = REPLACE(series_sql_query, 'ROUND (SUM(TE.hours)/MAX(TotSum), 3) *100  AS EFFICIENCY',"
                ls_SQL &= "'CASE WHEN MAX(TotSum) = 0 THEN ROUND (SUM(TE.hours), 3) *100 ELSE  ROUND (SUM(TE.hours)/MAX(TotSum), 3) *100 END  AS EFFICIENCY');"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                fp_UpdateAppVersion(112)
            End If

            'Up to here the version upgrade from 9.3 -> 11.112

            If li_curBuild < 121 Then
                ' Same reload of system reports as the block for 10, keeping IsCustom 1 and 3, but
                ' without rebuilding any security grants.
                ls_SQL = "DELETE FROM report where flag_system=1 AND ISNULL(IsCustom,0) NOT IN (1, 3);"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)
                LoadMasterDBSettings("report")
                fp_UpdateAppVersion(121)
            End If
            ' Reached only when no statement threw; the last stamp written is the highest
            ' threshold that ran.
            Return True

        Catch ex As Exception
            ' The exception is swallowed, and the caller gets the same False as when the build was
            ' already current.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads, into a local DataTable, the invoice line items shown on an invoice whose phase has a
    ''' parent, joined to the phase's name.
    ''' </summary>
    Private Shared Function fp_MarkBillFlagForParents()
        Dim ldt_missingParent As New DataTable
        ' The inner join on project_phase drops line items whose phase row no longer exists.
        Dim ls_sql As String = "select invoice_lineitem_id, phase_name, il.flag_show_on_invoice, invoice_id, parent_id from invoice_lineitems IL INNER JOIN project_phase PP ON IL.project_phase_id = PP.project_phase_id WHERE parent_id IS NOT NULL  AND il.flag_show_on_invoice = 1"
        ldt_missingParent = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
    End Function

    ''' <summary>
    ''' Walks the line items of invoices with a NULL is_legacy_invoice whose phase has a parent, and
    ''' makes sure each parent phase has its own line on that invoice.
    ''' </summary>
    Private Shared Function fp_CheckMissingParents()
        Dim ldt_pids As New DataTable
        ' IL.* supplies invoice_id and project_id from the line item itself, and parent_id comes
        ' from the phase.
        Dim ls_sql As String = "Select parent_id, IL.* from project_phase PP INNER JOIN invoice_lineitems IL ON pp.project_phase_id = IL.project_phase_id WHERE invoice_id IN(select INVOICE_ID from invoice IL where is_legacy_invoice IS NULL) AND parent_id IS NOT NULL"
        ldt_pids = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
        ' Siblings repeat the same parent; the count check in fp_InsertMissingParent makes the
        ' second and later calls for a parent stop immediately.
        For Each drow As DataRow In ldt_pids.Rows
            fp_InsertMissingParent(drow.Item("parent_id").ToString, drow.Item("invoice_id").ToString, drow.Item("project_id").ToString)
        Next
    End Function
    ''' <summary>
    ''' Creates the line for phase pPhaseId on invoice pInvId by summing its child lines, then
    ''' repeats the step for that phase's own parent, climbing until a phase without a parent is
    ''' reached.
    ''' </summary>
    Private Shared Function fp_InsertMissingParent(ByVal pPhaseId As String, ByVal pInvId As String, ByVal pProject_id As String)
        Dim ldt_ids As New DataTable
        Dim lcmd_total_pInfo As New SqlCommand
        Dim lsqlreader As SqlDataReader
        Dim ls_sql As String = "SELECT count(invoice_lineitem_id) FROM invoice_lineitems WHERE project_phase_id = '" & pPhaseId & "' AND invoice_id = '" & pInvId & "'"
        ' A non-zero count means this phase already has a line on the invoice, which also ends the
        ' upward recursion.
        If gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal")) <> "0" Then
            Exit Function
        End If
        ' Sums the child lines' amounts and fees, and weights the three percentages by
        ' clc_budget_fees_fixed. For example, children with budgets 100 and 300 and bill percents
        ' 50 and 10 give (50*100+10*300)/400 = 20. A zero budget total yields 0 instead of
        ' dividing by zero. The invoiced percent is invoiced fixed fees over budget fixed fees.
        ls_sql = "Select ISNULL(SUM(ISNULL(amount, 0)), 0) AS amount, ISNULL(SUM(ISNULL(IL.clc_budget_fees_fixed,0)), 0) AS clc_budget_fees_fixed, ISNULL(SUM(ISNULL(IL.invoice_bill_fees,0)), 0) AS invoice_bill_fees, ISNULL(SUM(ISNULL(IL.clc_invoiced_fees_remaining,0)), 0) AS clc_invoiced_fees_remaining, ISNULL(SUM(ISNULL(IL.clc_invoiced_fees_fixed,0)), 0) AS clc_invoiced_fees_fixed,CASE WHEN SUM(ISNULL(IL.clc_budget_fees_fixed,0)) > 0 THEN SUM(ISNULL(IL.invoice_bill_percent, 0) * ISNULL(IL.clc_budget_fees_fixed, 0)) / SUM(ISNULL(IL.clc_budget_fees_fixed,0)) ELSE 0 END AS invoice_bill_percent, CASE WHEN SUM(ISNULL(IL.clc_budget_fees_fixed,0)) > 0 THEN SUM(ISNULL(IL.clc_budget_percent, 0) * ISNULL(IL.clc_budget_fees_fixed, 0)) / SUM(ISNULL(IL.clc_budget_fees_fixed,0)) ELSE 0 END AS clc_budget_percent, CASE WHEN SUM(ISNULL(IL.clc_budget_fees_fixed,0)) > 0 THEN SUM(ISNULL(IL.clc_actual_percent, 0) * ISNULL(IL.clc_budget_fees_fixed, 0)) / SUM(ISNULL(IL.clc_budget_fees_fixed,0)) ELSE 0 END AS clc_actual_percent, CASE WHEN SUM(ISNULL(IL.clc_budget_fees_fixed,0)) > 0 THEN SUM(ISNULL(IL.clc_invoiced_fees_fixed,0)) / SUM(ISNULL(IL.clc_budget_fees_fixed,0)) ELSE 0 END AS clc_invoiced_percent from project_phase PP INNER JOIN invoice_lineitems IL ON pp.project_phase_id = IL.project_phase_id WHERE invoice_id = '" & pInvId & "' AND parent_id = '" & pPhaseId & "'"
        lcmd_total_pInfo.CommandText = ls_sql
        lcmd_total_pInfo.Connection = HttpContext.Current.Session("cnGlobal")
        ' Aggregates without GROUP BY always return one row, so a phase without child lines still
        ' reaches the insert, with zeros throughout.
        lsqlreader = lcmd_total_pInfo.ExecuteReader()
        If lsqlreader.HasRows Then
            lsqlreader.Read()
            ' The new parent line is written with ol_client_id 1, and both
            ' node_expanded_for_billing and flag_show_on_invoice set to 1.
            ls_sql = "INSERT INTO invoice_lineitems(invoice_lineitem_id, project_id, invoice_id, ol_client_id, project_phase_id, amount, clc_budget_percent, clc_budget_fees_fixed, clc_actual_percent, clc_invoiced_percent, clc_invoiced_fees_fixed, invoice_bill_percent, invoice_bill_fees, clc_invoiced_fees_remaining, node_expanded_for_billing, flag_show_on_invoice) VALUES ('" & Guid.NewGuid.ToString & "', '" & pProject_id & "', '" & pInvId & "', 1, '" & pPhaseId & "', " & "" & lsqlreader.Item("amount") & "," & lsqlreader.Item("clc_budget_percent") & ", " & lsqlreader.Item("clc_budget_fees_fixed") & ", " & lsqlreader.Item("clc_actual_percent") & ", " & "" & lsqlreader.Item("clc_invoiced_percent") & "," & lsqlreader.Item("clc_invoiced_fees_fixed") & ", " & lsqlreader.Item("invoice_bill_percent") & ", " & lsqlreader.Item("invoice_bill_fees") & ", " & "" & lsqlreader.Item("clc_invoiced_fees_remaining") & ", 1, 1)"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)
            lsqlreader.Close()

            ' The same command object is reused to fetch this phase's own parent.
            ls_sql = "Select parent_id from project_phase PP WHERE project_phase_id = '" & pPhaseId & "'"
            lcmd_total_pInfo.CommandText = ls_sql
            ' A NULL parent_id turns into an empty string here, which ends the recursion at a root
            ' phase.
            ls_sql = lcmd_total_pInfo.ExecuteScalar.ToString
            If ls_sql <> "" Then
                fp_InsertMissingParent(ls_sql, pInvId, pProject_id)
            End If
        End If
    End Function
    ''' <summary>
    ''' Looks at three depths below phaseid, deepest first: great-grandchildren, then grandchildren,
    ''' then children. For each depth it sums the amounts of every line item on those phases and
    ''' passes the single summary row to fp_InsertData.
    ''' </summary>
    Private Shared Function fp_CorrectAmount(ByVal phaseid As String) As Boolean
        Dim ldt_ids As DataTable
        ' MAX over the converted ids picks one parent, project, invoice and phase id out of all
        ' phases at this depth. The amount is the sum across all of them.
        Dim ls_sql As String = "Select ISNULL(SUM(amount),0)  as amount, max(convert(varchar(100),pp.parent_id)) as parent_id, max(convert(varchar(100),pp.project_id)) as project_id,  max(convert(varchar(100),il.invoice_id)) as invoice_id, max(convert(varchar(100),pp.project_phase_id)) as project_phase_id  from project_phase pp  left join invoice_lineitems il on il.project_phase_id = pp.project_phase_id  where pp.project_phase_id in( SELECT project_phase_id from project_phase WHERE parent_id IN ( SELECT project_phase_id from project_phase WHERE parent_id IN(SELECT project_phase_id from project_phase WHERE parent_id ='" & phaseid & "') ))  ;"
        ldt_ids = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
        If ldt_ids IsNot Nothing AndAlso ldt_ids.Rows.Count > 0 Then
            fp_InsertData(ldt_ids.Rows(0))
        End If

        ' Depth two: the phases whose parent is a child of phaseid.
        ls_sql = "Select ISNULL(SUM(amount),0) as amount, max(convert(varchar(100),pp.parent_id)) as parent_id, max(convert(varchar(100),pp.project_id)) as project_id, " & _
                    "max(convert(varchar(100),il.invoice_id)) as invoice_id, " & _
                    "max(convert(varchar(100),pp.project_phase_id)) as project_phase_id  from project_phase pp  " & _
                    "left join invoice_lineitems il on il.project_phase_id = pp.project_phase_id  " & _
                    "where pp.project_phase_id in(  SELECT project_phase_id from project_phase WHERE parent_id IN(SELECT project_phase_id from project_phase WHERE parent_id ='" & phaseid & "')) ;"
        ldt_ids = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
        If ldt_ids IsNot Nothing AndAlso ldt_ids.Rows.Count > 0 Then
            fp_InsertData(ldt_ids.Rows(0))
        End If

        ' Depth one: the direct children of phaseid. With no children, parent_id comes back NULL
        ' and fp_InsertData does nothing.
        ls_sql = "Select ISNULL(SUM(amount),0) as amount, max(convert(varchar(100),pp.parent_id)) as parent_id, max(convert(varchar(100),pp.project_id)) as project_id,  max(convert(varchar(100),il.invoice_id)) as invoice_id, max(convert(varchar(100),pp.project_phase_id)) as project_phase_id  from project_phase pp  left join invoice_lineitems il on il.project_phase_id = pp.project_phase_id  where pp.project_phase_id in(  SELECT project_phase_id from project_phase WHERE parent_id ='" & phaseid & "')  ;"
        ldt_ids = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
        If ldt_ids IsNot Nothing AndAlso ldt_ids.Rows.Count > 0 Then
            fp_InsertData(ldt_ids.Rows(0))
        End If
    End Function

    ''' <summary>
    ''' Compares a summed child amount in pRow with the summed amount already on its parent phase,
    ''' and inserts a hidden line for the difference.
    ''' </summary>
    Private Shared Sub fp_InsertData(ByVal pRow As DataRow)
        ' Concatenating with "" turns DBNull into an empty string, so a missing parent skips all
        ' work.
        If pRow("parent_id") & "" <> "" Then
            Dim ldt_details As DataTable
            Dim ls_sql As String = "SELECT ISNULL(SUM(amount),0) amount, " & _
                    "max(convert(varchar(100),project_phase_id)) AS project_phase_id, max(convert(varchar(100),project_id)) AS  project_id, " & _
                    "max(convert(varchar(100),invoice_id)) AS invoice_id " & _
                    "FROM invoice_lineitems WHERE project_phase_id = '" & pRow("parent_id") & "';"
            ldt_details = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
            If ldt_details IsNot Nothing AndAlso ldt_details.Rows.Count > 0 Then
                ' Worked example: children total 500 and the parent holds 350, so a line of 150 is
                ' added to the parent. If the parent has no lines at all, its phase id comes back
                ' empty and pRow's parent_id is used instead.
                If pRow("amount") > ldt_details.Rows(0)("amount") Then
                    'Need to insert diff of amount
                    If ldt_details.Rows(0)("project_phase_id") & "" = "" Then
                        ' The missing-parent form makes fp_Insert_InvLineItem write the row
                        ' against pRow's parent_id instead of its phase id.
                        fp_Insert_InvLineItem(pRow, Math.Abs(ldt_details.Rows(0)("amount") - (pRow("amount"))), True)
                    Else
                        ' The parent already has lines, so the difference is written against the
                        ' parent phase id taken from the parent's own sums.
                        fp_Insert_InvLineItem(ldt_details.Rows(0), Math.Abs(pRow("amount") - ldt_details.Rows(0)("amount")))
                    End If
                ElseIf pRow("amount") < ldt_details.Rows(0)("amount") Then
                    ' When children total 300 and the parent holds 350, the 50 is written against
                    ' pRow's project_phase_id, the child phase MAX picked, not against the parent.
                    fp_Insert_InvLineItem(pRow, (Math.Abs(ldt_details.Rows(0)("amount") - (pRow("amount")))))
                Else
                    'Do nothing because amount is equal.
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Inserts a line with no invoice_id, ol_client_id 2 and flag_show_on_invoice 0. pDiff becomes
    ''' both the amount and clc_invoiced_fees_fixed.
    ''' </summary>
    Private Shared Sub fp_Insert_InvLineItem(ByVal pRow As DataRow, ByVal pDiff As Decimal, Optional isMissingParent As Boolean = False)
        Dim ls_sql As String = ""
        ' The flag selects the column that names the phase: parent_id for a parent with no lines
        ' yet, otherwise project_phase_id.
        If isMissingParent Then
            ls_sql = "INSERT INTO invoice_lineitems (invoice_lineitem_id,project_id,ol_client_id,project_phase_id,amount,clc_invoiced_fees_fixed, flag_show_on_invoice)" & _
                 "VALUES('" & Guid.NewGuid.ToString & "','" & pRow("project_id").ToString & "',2,'" & pRow("parent_id").ToString & "','" & pDiff & "','" & pDiff & "', 0);"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)
        Else
            ls_sql = "INSERT INTO invoice_lineitems (invoice_lineitem_id,project_id,ol_client_id,project_phase_id,amount,clc_invoiced_fees_fixed, flag_show_on_invoice)" & _
                 "VALUES('" & Guid.NewGuid.ToString & "','" & pRow("project_id").ToString & "',2,'" & pRow("project_phase_id").ToString & "','" & pDiff & "','" & pDiff & "', 0);"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds clc_display_phasename down a phase tree: each child becomes the parent's display
    ''' name plus ':' plus its own phase_name. For example, "Design" and "Schematic" give
    ''' "Design:Schematic".
    ''' </summary>
    Private Shared Function fp_UpdateChildren(pParentId As String)
        Dim ldt_ids As New DataTable
        Try
            ' Children with a blank display name are collected before the update, because the
            ' update below fills them and they could not be found afterwards.
            Dim ls_sql As String = "SELECT phase_name, project_phase_id FROM project_phase WHERE ISNULL(clc_display_phasename, '') = '' AND parent_id ='" & pParentId & "'"
            ldt_ids = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
            ' Every child of the parent is updated, not only the blank ones. A NULL parent display
            ' name yields NULL under SQL Server's default null concatenation.
            ls_sql = "UPDATE pp1 SET pp1.clc_display_phasename = pp2.clc_display_phasename + ':' + pp1.phase_name " & _
                        "FROM project_phase PP1 INNER JOIN project_phase PP2 ON pp1.parent_id=pp2.project_phase_id " & _
                        "WHERE pp1.parent_id ='" & pParentId & "'"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

            If ldt_ids IsNot Nothing AndAlso ldt_ids.Rows.Count > 0 Then
                For Each drow As DataRow In ldt_ids.Rows
                    ' Recursion goes only into children that were blank before the update; their
                    ' subtrees are rebuilt with the new prefix. Any exception ends the walk
                    ' silently.
                    fp_UpdateChildren(drow.Item("project_phase_id").ToString)
                Next
            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Creates date and time indexes on Project, time_expense and Invoice. Each statement first
    ''' checks sysindexes by name, so indexes already present are skipped when it runs again.
    ''' </summary>
    Private Shared Sub fp_CreateIndex()
        Dim ls As String = ""

        ' A name check on sysindexes matches an index of that name on any table, not only the one
        ' named in CREATE INDEX.
        ls = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_Project_modifydate')"
        ls += " CREATE INDEX pk_Project_modifydate ON Project(modify_date);"
        ls = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_Project_modifydate')"
        ls += " CREATE INDEX pk_Project_modifydate ON Project(modify_date);"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls)
        ls = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_Project_createdate')"
        ls += " CREATE INDEX pk_Project_createdate ON Project(create_date);"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls)
        ls = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_timeexpense_createdate')"
        ls += " CREATE INDEX pk_timeexpense_createdate ON time_expense(create_date);"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls)

        ls = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_timeExpense_starttime')"
        ls += " CREATE INDEX pk_timeExpense_starttime ON time_expense(start_time);"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls)
        ls = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_timeExpense_endtime')"
        ls += " CREATE INDEX pk_timeExpense_endtime ON time_expense(end_time);"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls)
        ls = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_timeExpense_approveddate')"
        ls += " CREATE INDEX pk_timeExpense_approveddate ON time_expense(approved_date);"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls)
        ls = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_timeExpense_startdatetime')"
        ls += " CREATE INDEX pk_timeExpense_startdatetime ON time_expense(start_datetime);"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls)
        ls = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_timeExpense_enddatetime')"
        ls += " CREATE INDEX pk_timeExpense_enddatetime ON time_expense(end_datetime);"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls)
        ls = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_timeExpense_slipdate')"
        ls += " CREATE INDEX pk_timeExpense_slipdate ON time_expense(slip_date);"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls)

        ls = "IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'pk_Invoice_invoice_date')"
        ls += " CREATE INDEX pk_Invoice_invoice_date ON Invoice(invoice_date);"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls)

    End Sub

    ''' <summary>
    ''' Records pUpdateBuild as the stored build. For example, 16 produces "UPDATE ol_client SET
    ''' minor_version = 16 WHERE id = '&lt;id&gt;';".
    ''' </summary>
    Private Shared Sub fp_UpdateAppVersion(pUpdateBuild As Integer)
        'Delcare
        Dim ls_SQL As String = String.Empty
        ' The client id is read first, so the update targets that one row of ol_client.
        Dim ls_olclientId As String = String.Empty

        'Get OL_Client ID from ol_client table
        ls_olclientId = gf_ExecuteQueryScalar("SELECT id FROM ol_client;", HttpContext.Current.Session("cnGlobal"))

        'Apply Version update
        ls_SQL = "UPDATE ol_client "
        ' The build is written unquoted, as a number, because minor_version is read back as an
        ' Integer.
        ls_SQL += "SET minor_version = " & pUpdateBuild & ""
        ls_SQL += " WHERE id = '" & ls_olclientId & "';"

        ' The stamp is written only after its block's statements have all run, which keeps the
        ' stored build from running ahead of the schema.
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQL)

    End Sub

    ''' <summary>
    ''' Copies every row of sTableName, optionally filtered, from the master Jet file into the
    ''' client database. The SQL side gives an empty table with the target schema, the master rows
    ''' are added to it by position, and one adapter Update inserts them all. It uses its own SQL
    ''' connection, not the session's.
    ''' </summary>
    Private Shared Sub LoadMasterDBSettings(ByRef sTableName As String, Optional ByVal whereClause As String = "")

        Dim cn As SqlClient.SqlConnection = Nothing
        Dim command As SqlCommand = Nothing
        Dim cnDB As OleDb.OleDbConnection = Nothing
        Dim da As SqlDataAdapter = Nothing
        Dim sqlCB As SqlClient.SqlCommandBuilder = Nothing
        Dim ds As DataSet = Nothing
        Try
            'Setting conection string
            Dim SqlNtv As New SQLNative
            ' The connection string comes from SQLNative rather than from session "cnGlobal", so
            ' these inserts run on a connection of their own.
            cn = New SqlClient.SqlConnection(SqlNtv.ConnectionString)
            command = New SqlCommand
            command.Connection = cn
            ' The session's command timeout is applied only when set. The adapter below builds its
            ' own command, so that is not what this timeout covers.
            If Not HttpContext.Current.Session("AOCommandTimeOut") Is Nothing Then
                command.CommandTimeout = HttpContext.Current.Session("AOCommandTimeOut")
            End If

            'Open connection
            cn.Open()

            ' MapPath(".") resolves against the folder of the current request, so the Setting
            ' folder must sit beside the page that triggers the upgrade.
            Dim strModelDB As String = HttpContext.Current.Server.MapPath(".") & "\Setting\" + "MasterDB.cdb"
            Dim strCnDB As String = ""
            ' Uses the Jet 4.0 OLE DB provider to read the master database file.
            strCnDB = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strModelDB & ""

            'Open Connection
            cnDB = New OleDb.OleDbConnection(strCnDB)
            cnDB.Open()

            'Fetch All data from model DB
            Dim SQL As String = ""
            ' whereClause follows the table name directly, so a caller must pass the whole clause,
            ' including the WHERE keyword.
            SQL = "SELECT * FROM " & sTableName & " " & whereClause & ";"

            ' All master rows are read into memory before any insert starts.
            Dim dtModelDBData As DataTable = gf_GetDataTableOLEDB(SQL, cnDB)
            'Fetch Empty recordset from OL client DB
            SQL = "SELECT * FROM " & sTableName & " WHERE 1=2;"
            ' WHERE 1=2 returns no rows, but fills the DataTable with the client table's columns
            ' and gives SqlCommandBuilder a SELECT from which to derive its INSERT.
            ds = New DataSet
            da = New SqlClient.SqlDataAdapter(SQL, cn)
            sqlCB = New SqlClient.SqlCommandBuilder(da)
            ' The DataTable is named after sTableName, which is how the loop and the Update find
            ' it.
            da.Fill(ds, sTableName)

            'Start looping data to insert in OL client DB
            For i As Integer = 0 To dtModelDBData.Rows.Count - 1
                ' ItemArray maps by position, so the master table must list its columns in the
                ' client table's order. An array longer than the client's column list makes
                ' Rows.Add throw.
                Dim o() As Object = dtModelDBData.Rows(i).ItemArray
                ' Every added row is in the Added state, so Update issues one INSERT per master
                ' row.
                ds.Tables(sTableName).Rows.Add(o)
                o = Nothing
            Next

            'Batch Updating
            Try
                ' A failed batch insert, such as one on a key that already exists, is raised, so
                ' the patch that called it is not stamped as done and runs again next time.
                da.Update(ds, sTableName)
            Catch ex As Exception
                Throw ex
            End Try

        Catch ex As Exception
            ' The exception is passed up to ApplySchemaPatches, whose Catch returns False and
            ' leaves that block unstamped.
            Throw ex
        Finally
            'Close DB connection
            If (Not (cnDB Is Nothing)) Then
                ' The master file connection is closed even when reading or inserting failed.
                cnDB.Close()

                'Release resource held by DB connection
                cnDB.Dispose()

            End If

            'Release resource held by sql command object
            If (Not (command Is Nothing)) Then
                command.Dispose()
            End If
            If (Not (sqlCB Is Nothing)) Then
                sqlCB.Dispose()
            End If
            If (Not (ds Is Nothing)) Then
                ds.Dispose()
            End If
            If (Not (da Is Nothing)) Then
                da.Dispose()
            End If
            ' The client connection opened here is closed last, after the adapter and builder that
            ' used it are disposed.
            If (Not (cn Is Nothing)) Then
                cn.Close()
                cn.Dispose()
            End If
        End Try
    End Sub

End Class
