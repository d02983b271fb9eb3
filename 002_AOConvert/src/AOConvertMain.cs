/*
 * Copies a database of one of three older editions, chosen by g_ConvertFrom, into a SQL Server
 * destination over OLE DB. It then repairs the copied data, rebuilds the template folder tree,
 * shares the storage folder and applies the 2013 and 2014 schema and data updates. The caller
 * fills the public fields, including the Errfile log writer, and then calls StartConversion.
 * StartConversion opens both connections, copies each listed table with the version-specific
 * transfer method, runs updateDatFile for edition 1 only and ends with ff_ApplyUpdates. Nearly
 * every step uses the shared cnDestination connection and objProgress form, so both must exist
 * first, and cancellation travels through the static gb_cancelpressed flag.
 */
using System;
using System.Diagnostics;
using System.Management;
using System.Net;
using System.Security.Principal;
using System.Security.AccessControl;
using System.IO;
using System.Collections;
using System.Data;
using System.Data.OleDb;
using System.Windows.Forms;
using AOConvert.Properties;
using System.Linq;
using System.Collections.Generic;
using AOConvert;

namespace AOConvert
{
    /// <summary>
    /// All conversion state lives in public instance fields that StartConversion and its helpers
    /// read directly instead of taking parameters, so every field must be set before
    /// StartConversion and one instance carries one run's state; only gb_cancelpressed is static
    /// and so shared across instances.
    /// </summary>
    public class AOConvertMain
    {
        /// <summary>
        /// Host of the edition-1 source engine, placed in the tcpip LINKS part of the source
        /// connection string; updateDatFile and fp_CreateFolderStructure also put two backslashes
        /// in front of it to turn a Mac storage path into a Windows UNC path.
        /// </summary>
        public String gs_ElriTecServer;
        /// <summary>
        /// Engine name passed as ENG= in the edition-1 source connection string.
        /// </summary>
        public String gs_ArchiOfficwENG;
        /// <summary>
        /// Port passed together with gs_ElriTecServer in the edition-1 LINKS clause.
        /// </summary>
        public String gs_ElriTecPort;
        /// <summary>
        /// Destination catalog, used as Initial Catalog in strConnDest.
        /// </summary>
        public String gs_SQLDB;
        /// <summary>
        /// Source catalog for editions 2 and 3, read only in the SQL-login branch of
        /// fp_ConnectToDBs, that is when gs_NetisWinAuth is false.
        /// </summary>
        public String gs_NetSQLDB;           //Net VERSION
        /// <summary>
        /// fp_ConnectToDBs treats 1 as the special case and every other value as a SQLOLEDB source;
        /// StartConversion copies tables only for 1, 2 or 3, and values above 1 or above 2 add
        /// extra tables to its list.
        /// </summary>
        public Int16 g_ConvertFrom;               // 1 HDW, 2 - Net Version, 3 - Net 2013 version
        /// <summary>
        /// User id written into user_security_report rows by ff_ApplyUpdates2013 when a user_table
        /// row returns an empty user_id.
        /// </summary>
        public String g_AdminUser;

        /// <summary>
        /// Destination SQL Server settings; gs_isWinAuth set to true switches strConnDest to
        /// integrated security, and the login name and password are then left out of the string.
        /// </summary>
        public String gs_ServerName = "";
        public String gs_LoginName = "";
        public String gs_Password = "";
        public Boolean gs_isWinAuth = false;

        /// <summary>
        /// Source server settings for editions 2 and 3; the login name and password go into the
        /// string only when gs_NetisWinAuth is false.
        /// </summary>
        public String gs_NetServerName = "";  //Net VERSION
        public String gs_NetLoginName = "";  //Net VERSION
        public String gs_NetPassword = "";   //Net VERSION
        public Boolean gs_NetisWinAuth = false;

        /// <summary>
        /// Created and opened by fp_ConnectToDBs; the transfer methods use it for the row count and
        /// the paged reads, and reopen it if they find it closed.
        /// </summary>
        public OleDbConnection cnSource = null;
        /// <summary>
        /// Every write, lookup and fill after connecting goes through this connection, including
        /// the SQL run by fp_ByPassError, fp_GetQueryScalar and gf_GetDataRows, so it must stay
        /// open for the whole run.
        /// </summary>
        public OleDbConnection cnDestination = null;
        /// <summary>
        /// Created in StartConversion after the connection succeeds; the transfer methods, update
        /// methods and row handler write to its bars and labels without null checks, so none of
        /// them can run before that point.
        /// </summary>
        public frmProgress objProgress = null;
        /// <summary>
        /// Destination connection string, kept in a field once fp_ConnectToDBs builds it.
        /// </summary>
        public String strConnDest = "";
        /// <summary>
        /// When true, storage and template paths are read from the Mac columns
        /// (doc_storage_path_mac, file_path_mac) and prefixed with two backslashes and
        /// gs_ElriTecServer to make Windows UNC paths; when false, the Windows columns are read and
        /// turned into UNC form through the mapped-drive or share lookup.
        /// </summary>
        public Boolean gb_UseMacPath = false;

        /// <summary>
        /// Full product name set by the constructor and used in log lines, message boxes and the
        /// progress form title.
        /// </summary>
        public string gs_ProductName = "";
        public string gs_ShortProductName = "";
        /// <summary>
        /// Log writer that the caller must assign before StartConversion; this class writes to it
        /// from many catch blocks but does not open, flush or close it.
        /// </summary>
        public System.IO.StreamWriter Errfile = null;

        /// <summary>
        /// isEO picks between two resource-string pairs for the product name and code; it affects
        /// only these two fields.
        /// </summary>
        public AOConvertMain(bool isEO)
        {
            if (isEO)
            {
                gs_ProductName = Resources.ProductNameFullEO;
                gs_ShortProductName = Resources.ProductCodeEO;
            }
            else
            {
                gs_ProductName = Resources.ProductNameFullAO;
                gs_ShortProductName = Resources.ProductCodeAO;
            }
        }

        #region "Connection Functions"
		/// <summary>
		/// Builds the source string from g_ConvertFrom and the destination string from
		/// gs_isWinAuth, then opens both connections. Any exception from a bad host, login or
		/// catalog is written to Errfile with an edition-specific message and turns into false, so
		/// Errfile must already be assigned. If the source opens but the destination fails, the
		/// source stays open in cnSource.
		/// </summary>
		private Boolean fp_ConnectToDBs()
		{
            try
            {
                //Connection String for 2010/2011 and Net Version
                String MyConnectionString;
                // Edition 1 source: the SAOLEDB provider reaches the engine named by
                // gs_ArchiOfficwENG over TCP/IP at gs_ElriTecServer and gs_ElriTecPort, and opens
                // the database named in DBN.
                if (g_ConvertFrom == 1)//Copy from Express 2010
                {
                    MyConnectionString = "Provider=SAOLEDB.11;UID=dba;PWD=sql;ENG=" + gs_ArchiOfficwENG + ";DBN=elritec;LINKS=tcpip(host=" + gs_ElriTecServer + ";Port=" + gs_ElriTecPort + ";DoBroadcast=Direct;Verify=Yes)";
                }
                else //Copy from Express Net 2012
                {
                    // Editions 2 and 3 read from SQL Server through SQLOLEDB, and gs_NetisWinAuth
                    // chooses between SQL login and integrated (SSPI) security. Connect
                    // Timeout=500 gives a slow server more time to answer before Open fails.
                    if (gs_NetisWinAuth == false)
                    {
                        MyConnectionString = "Provider=SQLOLEDB;Persist Security Info=True;Connect Timeout=500;Data Source=" + gs_NetServerName + ";Initial Catalog=" + gs_NetSQLDB + ";User ID=" + gs_NetLoginName + ";Password=" + gs_NetPassword + ";";
                    }
                    else
                    {
                        MyConnectionString = "Provider=SQLOLEDB;;Integrated Security=SSPI;Connect Timeout=500;Persist Security Info=False;Data Source=" + gs_ServerName + ";Initial Catalog=" + gs_SQLDB + ";";
                    }
                }

                // The destination uses the same two-way choice, keyed on gs_isWinAuth, and the
                // string is kept in strConnDest.
                if (gs_isWinAuth == false)
                {
                    strConnDest = "Provider=SQLOLEDB;Persist Security Info=True;Connect Timeout=500;Data Source=" + gs_ServerName + ";Initial Catalog=" + gs_SQLDB + ";User ID=" + gs_LoginName + ";Password=" + gs_Password + ";";
                }
                else
                {
                    strConnDest = "Provider=SQLOLEDB;;Integrated Security=SSPI;Connect Timeout=500;Persist Security Info=False;Data Source=" + gs_ServerName + ";Initial Catalog=" + gs_SQLDB + ";";
                }

                //test connection by opening it
                cnSource = new OleDbConnection(MyConnectionString);
                // Both objects exist before either one opens; if cnSource.Open throws,
                // cnDestination is never opened and the method returns false.
                cnDestination = new OleDbConnection(strConnDest);

                cnSource.Open();
                cnDestination.Open();

                return true;
            }
            catch (Exception exep)
            {
                // g_ConvertFrom values other than 1 and 2 fall into the 2013 message.
                if (g_ConvertFrom == 1)
                    Errfile.WriteLine("Unable to establish connection with " + gs_ProductName + " 2010/2011 datfile.");
                else if (g_ConvertFrom == 2)
                    Errfile.WriteLine("Unable to establish connection with " + gs_ProductName + " 2012 datfile.");
                else
                    Errfile.WriteLine("Unable to establish connection with " + gs_ProductName + " 2013 datfile.");
                // The exception text goes to the console only; Errfile receives just the generic
                // line above.
                Console.Write(exep.Message);
                return false;
            }           
		}
		#endregion      
        /// <summary>
        /// Runs the whole conversion. It returns true only when the connection succeeds, no table
        /// copy fails and ff_ApplyUpdates returns true. A table failure writes a line to Errfile
        /// and returns false at once, which leaves the tables after it uncopied and skips all later
        /// updates. An exception anywhere else also yields false.
        /// </summary>
        public Boolean StartConversion()
        {
            try
            {
                Boolean lbSuccess = true;

                //Connect to the database
                lbSuccess = fp_ConnectToDBs();

                // fp_ConnectToDBs has already logged the failure; this adds a message box for the
                // user, with the same edition-specific wording.
                if (!lbSuccess)
                {
                    if (g_ConvertFrom == 1)
                        MessageBox.Show(gs_ProductName + " " + AOConvert.Properties.Resources.Year + " was not able to connect to " + gs_ProductName + " 2010/2011 datafile.");
                    else if (g_ConvertFrom == 2)
                        MessageBox.Show(gs_ProductName + " " + AOConvert.Properties.Resources.Year + " was not able to connect to " + gs_ProductName + " 2012 datafile.");
                    else
                        MessageBox.Show(gs_ProductName + " " + AOConvert.Properties.Resources.Year + " was not able to connect to " + gs_ProductName + " 2013 datafile.");
                    return false;
                }

                //Tables to Copy
                ArrayList alTables = new ArrayList();
                // Tables are copied in list order, and each name is the source table name handed
                // to the transfer method; entries guarded by g_ConvertFrom are requested only from
                // the later editions.
                alTables.Add("account_code");
                alTables.Add("accounting");
                alTables.Add("address");
                alTables.Add("AOSTable");
                alTables.Add("calendar_category");
                if (g_ConvertFrom > 1)
                    alTables.Add("ChartFilters");
                if (g_ConvertFrom > 1)
                    alTables.Add("chart_series_param");
                alTables.Add("communications");
                alTables.Add("contact");
                alTables.Add("contact_checkbox");
                alTables.Add("contact_misc");
                alTables.Add("dev");
                alTables.Add("document");
                alTables.Add("document_access");
                alTables.Add("document_contact");
                alTables.Add("document_project");
                alTables.Add("document_security");
                alTables.Add("document_security_group");
                alTables.Add("drawing");
                alTables.Add("drawing_contact");
                alTables.Add("drawing_document");
                alTables.Add("drawing_project");
                alTables.Add("email");
                alTables.Add("email_attachment");
                alTables.Add("event");
                alTables.Add("event_attendee");
                alTables.Add("event_document");
                alTables.Add("event_recurrence");
                alTables.Add("event_type");
                alTables.Add("file_assets");
                if (g_ConvertFrom > 1)
                    alTables.Add("home");
                alTables.Add("home_elements");
                alTables.Add("home_master_items");
                alTables.Add("home_master_tabs");
                alTables.Add("import_destination");
                alTables.Add("import_source");
                alTables.Add("import_template");
                alTables.Add("invoice");
                alTables.Add("invoice_defaults");
                alTables.Add("invoice_lineitems");
                // invoice_options, and user_registry further down, are read only from edition 3
                // sources; ff_ApplyUpdates2013, when it runs, builds invoice_options rows from
                // project_bill instead.
                if (g_ConvertFrom > 2)
                    alTables.Add("invoice_options");
                alTables.Add("note");
                alTables.Add("note_contact");
                alTables.Add("note_document");
                alTables.Add("note_project");
                alTables.Add("ol_client");
                alTables.Add("pref_address_tab");
                alTables.Add("pref_bill_label");
                alTables.Add("pref_communication_types");
                alTables.Add("pref_contact_custom_checkbox");
                alTables.Add("pref_document_template");
                alTables.Add("pref_document_template_filter");
                alTables.Add("pref_document_type");
                alTables.Add("pref_job_codes");
                alTables.Add("pref_milestones");
                alTables.Add("pref_note_type");
                alTables.Add("pref_phases");
                alTables.Add("pref_phases_job_codes");
                alTables.Add("pref_project_custom_field");
                alTables.Add("pref_project_team");
                alTables.Add("pref_project_team_member");
                alTables.Add("pref_project_types");
                alTables.Add("pref_task");
                alTables.Add("pref_task_type");
                alTables.Add("pref_task_user");
                alTables.Add("preferences");
                alTables.Add("preferences_locale");
                alTables.Add("preferences_printer");
                alTables.Add("preferences_tree");
                alTables.Add("preferences_user");
                alTables.Add("preferences_user_defaults");
                alTables.Add("preferences_web");
                alTables.Add("project");
                alTables.Add("project_address");
                alTables.Add("project_award");
                alTables.Add("project_bill");
                alTables.Add("project_contact");
                alTables.Add("project_custom_field");
                alTables.Add("project_function_codes");
                alTables.Add("project_job_code");
                alTables.Add("project_member");
                alTables.Add("project_misc");
                alTables.Add("project_phase");
                alTables.Add("project_phase_job_code");
                alTables.Add("project_profile_code");
                alTables.Add("project_publication");
                alTables.Add("project_task");
                alTables.Add("project_task_contact");
                alTables.Add("project_task_type");
                alTables.Add("project_task_user");
                alTables.Add("QBProjectAccounts");
                if (g_ConvertFrom > 1)
                    alTables.Add("report");
                alTables.Add("report_category");
                alTables.Add("report_file");
                alTables.Add("report_file_join");
                alTables.Add("report_param_values");
                alTables.Add("report_params");
                alTables.Add("report_pref");
                alTables.Add("report_tab_param");
                alTables.Add("report_tabs");
                alTables.Add("rfi");
                alTables.Add("rfi_contact");
                alTables.Add("rfi_project");
                alTables.Add("search_criteria");
                alTables.Add("search_parameters");
                alTables.Add("security_group");
                alTables.Add("security_group_privilege");
                alTables.Add("security_group_report");
                alTables.Add("security_privilege");
                alTables.Add("security_privilege_category");
                alTables.Add("slider_user");
                alTables.Add("submittal");
                alTables.Add("submittal_contact");
                alTables.Add("submittal_project");
                alTables.Add("submittal_status_history");
                alTables.Add("sync_deleted_items");
                alTables.Add("tax");
                alTables.Add("temp_user_document_project_folder");
                alTables.Add("temp_user_document_project_folder_filtered");
                alTables.Add("temp_user_document_project_folder_tree");
                alTables.Add("time_expense");
                alTables.Add("tmp_time_expense_summary");
                alTables.Add("tmp_user_document_project_folder");
                alTables.Add("tmp_user_document_project_folder_filtered");
                alTables.Add("tmp_user_document_project_folder_tree");
                // Edition 1 names these tables transaction and user, and fnTransferTable maps both
                // to transaction_table and user_table on the destination; later editions already
                // use the _table names in the source.
                if (g_ConvertFrom > 1)
                    alTables.Add("transaction_table");
                else
                    alTables.Add("transaction");
                alTables.Add("transaction_items");
                if (g_ConvertFrom > 1)
                    alTables.Add("user_table");
                else
                    alTables.Add("user");
                alTables.Add("user_chart_categories");
                alTables.Add("user_contact");
                alTables.Add("user_document_filter");
                alTables.Add("user_document_filter_params");
                alTables.Add("user_home_master_items");
                alTables.Add("user_hr");
                alTables.Add("user_list_filter");
                alTables.Add("user_pref_document_template_filter");
                alTables.Add("user_security_privilege");
                alTables.Add("user_security_report");
                alTables.Add("user_stats");
                alTables.Add("user_sync_contact");
                alTables.Add("user_sync_email");
                alTables.Add("user_sync_event");
                alTables.Add("user_sync_options");
                if (g_ConvertFrom > 2)
                    alTables.Add("user_registry");
                alTables.Add("value_lists");
                alTables.Add("value_lists_values");

                //Create Progress Form Object
                objProgress = new frmProgress();

                //Assign max values
                objProgress.progTables.Maximum = alTables.Count;
                // Resources.Year supplies the target year shown in the title and in the failure
                // messages.
                objProgress.Text = gs_ProductName + " " + Resources.Year + " Conversion Tool";
                objProgress.Show();

                //Loop through each table object and perform the data upgrade
                if (g_ConvertFrom == 1)
                {
                    // i + 1 becomes the 1-based table index, which is shown as 'n of total' and
                    // used as the table progress value; the first table that returns false ends
                    // the run.
                    for (int i = 0; i <= alTables.Count - 1; i++)
                    {
                        if (!fnTransferTable(alTables[i].ToString(), i + 1, alTables.Count))
                        {
                            Errfile.WriteLine("Error occured while converting existing " + gs_ProductName + " datafile to " + gs_ProductName + Resources.Year + ".");
                            return false;
                        }
                    }
                    // Only the edition-1 path runs updateDatFile, which recomputes invoice fields,
                    // fixes document paths and builds the template folders.
                    updateDatFile();
                }
                else if (g_ConvertFrom == 2)
                {
                    // Edition 2 copies values unchanged through fnTransferTableNET, one row at a
                    // time.
                    for (int i = 0; i <= alTables.Count - 1; i++)
                    {
                        if (!fnTransferTableNET(alTables[i].ToString(), i + 1, alTables.Count))
                        {
                            Errfile.WriteLine("Error occured while converting existing " + gs_ProductName + " datafile to " + gs_ProductName + Resources.Year + ".");
                            return false;
                        }
                    }
                }
                    //Copy data from the 2013 version
                else if (g_ConvertFrom == 3)
                {
                    // Edition 3 copies page-sized batches through fnTransferTableNET2013, which
                    // first deletes destination rows that have the same key.
                    for (int i = 0; i <= alTables.Count - 1; i++)
                    {
                        if (!fnTransferTableNET2013(alTables[i].ToString(), i + 1, alTables.Count))
                        {
                            Errfile.WriteLine("Error occured while converting existing " + gs_ProductName + " datafile to " + gs_ProductName + Resources.Year + ".");
                            return false;
                        }
                    }
                }

                // Runs after every table is in place, and its result becomes the method's result;
                // a g_ConvertFrom outside 1 to 3 reaches this line with no tables copied.
                lbSuccess = ff_ApplyUpdates();

                //closing the progress dialog.
                objProgress.Close();
                return lbSuccess;
            }
            catch (Exception)
            {
                return false;
            }
        }

        #region "Populate MS-SQL Defaults"

        private void fp_ByPassError(System.Data.OleDb.OleDbConnection objConnection, String sSQL, params object[] pValues)
        {
            try
            {
                OleDbCommand objCommand = new OleDbCommand(sSQL) { Connection = cnDestination };
                for (int lnIndex = 0; lnIndex < pValues.Length; lnIndex++)
                {
                    objCommand.Parameters.AddWithValue("@p" + lnIndex.ToString(), pValues[lnIndex]);
                }
                objCommand.ExecuteNonQuery();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Returns the first column of the first row as a string, read on cnDestination. A SQL NULL
        /// arrives as DBNull, whose ToString is an empty string. No rows gives null, which throws
        /// on ToString and is caught. Either way the caller sees "", and updateDatFile relies on
        /// this for a SUM over no rows.
        /// </summary>
        private String fp_GetQueryScalar(System.Data.OleDb.OleDbConnection objConnection, String sSQL)
        {
            try
            {
                String lsReturnValue = "";

                lsReturnValue = new OleDbCommand(sSQL) { Connection = cnDestination }.ExecuteScalar().ToString();

                return lsReturnValue;
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Post-processing that runs only after an edition-1 copy. It recomputes invoice line-item
        /// fee fields row by row, fixes signs and flags, inserts home rows, turns the document
        /// storage path into UNC form and creates the template folders. It then rewrites template
        /// and document paths with a chain of SQL updates whose order matters, because later
        /// statements read columns that earlier ones set. Every statement goes through
        /// fp_ByPassError, so one failing statement is skipped without stopping the rest; any other
        /// exception ends the method silently.
        /// </summary>
        private void updateDatFile()   
        {            
            try
            {
                //<COMMON>ADD FROM NET
                string sSQL = "UPDATE invoice_lineitems ";
                DataTable dt = null;

                // Copies each phase's fixed fee budget onto its line items so that the per-row
                // calculation below can divide by clc_budget_fees_fixed.
                sSQL = sSQL + "SET invoice_lineitems.clc_budget_fees_fixed = project_phase.clc_budget_fees_fixed";
                sSQL = sSQL + " FROM invoice_lineitems INNER JOIN project_phase  ";
                sSQL = sSQL + " ON invoice_lineitems.project_phase_id=project_phase.project_phase_id ";
                fp_ByPassError(cnDestination, sSQL);

                sSQL = "SELECT IL.invoice_lineitem_id, IL.project_phase_id, IL.invoice_id, I.invoice_date FROM invoice_lineitems IL INNER JOIN invoice I ON IL.invoice_id=I.invoice_id;";
                // GetAllRows is true, so at most maxRecords (30000) line items are read and the
                // page arguments are ignored.
                dt = gf_GetDataTable(cnDestination, sSQL, 0, 30000, 3000, true);

                int lnCounter = 0;
                string gs_GUID;
                // The maximum is one above the row count, so lnCounter, which ends at the row
                // count, stays within range.
                objProgress.progRecords.Maximum = dt.Rows.Count + 1;

                foreach (DataRow dr in dt.Rows)
                {
                    lnCounter += 1;
                    sSQL = "SELECT SUM(amount) FROM invoice_lineitems WHERE invoice_id IN ";
                    // DATEDIFF(MINUTE, this invoice's date, other invoice's date) < 0 selects
                    // invoices dated earlier than the current one at minute precision, so the sum
                    // is what had already been invoiced for the same phase before this invoice.
                    // The date is inserted as the text produced by DataRow value ToString.
                    sSQL = sSQL + "(SELECT invoice_id FROM invoice WHERE DATEDifF(MINUTE, '" + dr["invoice_date"].ToString() + "', invoice_date) < 0) ";
                    sSQL = sSQL + "AND project_phase_id= '" + dr["project_phase_id"].ToString() + "';";

                    gs_GUID = fp_GetQueryScalar(cnDestination, sSQL);

                    // An empty result, whether from no earlier invoices or a failed query, becomes
                    // 0 so that the SQL text below stays valid.
                    if (gs_GUID == "")
                        gs_GUID = "0";


                    // Worked example: budget 1000, earlier invoiced sum 250 and this line's amount
                    // 100 give clc_invoiced_fees_fixed 250, clc_invoiced_percent 0.25,
                    // invoice_bill_fees 100, invoice_bill_percent 0.1 and
                    // clc_invoiced_fees_remaining 750. With a NULL or zero budget, both percents
                    // become NULL and the remaining value is 0 - 250 = -250.
                    sSQL = "UPDATE invoice_lineitems SET clc_invoiced_fees_fixed = " + gs_GUID + ", ";
                    sSQL = sSQL + "clc_invoiced_percent = CASE WHEN ISNULL(clc_budget_fees_fixed, 0) > 0 THEN " + gs_GUID + " / clc_budget_fees_fixed ELSE NULL END, ";
                    sSQL += "invoice_bill_fees = amount, ";
                    sSQL += "invoice_bill_percent = CASE WHEN ISNULL(clc_budget_fees_fixed, 0) > 0 THEN amount / clc_budget_fees_fixed ELSE NULL END, ";
                    sSQL = sSQL + "clc_invoiced_fees_remaining = ISNULL(clc_budget_fees_fixed, 0) - " + gs_GUID;
                    sSQL = sSQL + " WHERE invoice_lineitem_id = '" + dr["invoice_lineitem_id"].ToString() + "';";

                    fp_ByPassError(cnDestination, sSQL);

                    //Update Progress Bar
                    objProgress.lblTableName.Text = "Upgrading Table invoice_lineitems";
                    // The record counter shows progress through this single table's line items.
                    objProgress.txtProg.Text = lnCounter.ToString() + "/" + dt.Rows.Count.ToString();

                    objProgress.progTables.Value = 140;
                    objProgress.progRecords.Value = lnCounter;
                    // DoEvents lets the progress form repaint and handle clicks between rows,
                    // because this loop blocks the thread that owns the form.
                    System.Windows.Forms.Application.DoEvents();
                }

                // Every synced contact, and in the next statement every synced event, is flagged
                // for search.
                sSQL = "UPDATE user_sync_contact SET flag_for_search=1;";
                fp_ByPassError(cnDestination, sSQL);

                sSQL = "UPDATE user_sync_event SET flag_for_search=1;";
                fp_ByPassError(cnDestination, sSQL);

                // These four statements turn negative payment, retainer, credit and refund amounts
                // positive; rows already at zero or above are left alone, so running them again
                // changes nothing.
                sSQL = "UPDATE invoice SET payment_received=payment_received*-1 WHERE payment_received<0;";
                fp_ByPassError(cnDestination, sSQL);

                sSQL = "UPDATE invoice SET retainer_payment_from=retainer_payment_from*-1 WHERE retainer_payment_from<0;";
                fp_ByPassError(cnDestination, sSQL);

                sSQL = "UPDATE invoice SET credit_payment=credit_payment*-1 WHERE credit_payment<0;";
                fp_ByPassError(cnDestination, sSQL);

                sSQL = "UPDATE invoice SET refund_amount=refund_amount*-1 WHERE refund_amount<0;";
                fp_ByPassError(cnDestination, sSQL);

                // Empties the sync deletion log in the destination.
                sSQL = "DELETE FROM sync_deleted_items;";
                fp_ByPassError(cnDestination, sSQL);

                // Fills the text event_type from the linked event_type row only where the text is
                // NULL or empty, so existing text is left untouched.
                sSQL = "UPDATE E Set E.event_type = ET.name FROM event E INNER JOIN event_type ET ON E.event_type_id=ET.event_type_id WHERE E.event_type IS NULL OR E.event_type = '';";
                fp_ByPassError(cnDestination, sSQL);

                // Copies clc_duration into duration wherever clc_duration is not NULL.
                sSQL = "UPDATE Event set duration=clc_duration WHERE clc_duration is not Null;";
                fp_ByPassError(cnDestination, sSQL);

                // Adds home rows for every pairing of user and home_master entry; see
                // fp_InsertHomeRecords for the flag_system rule.
                fp_InsertHomeRecords();
                
                string gs_UNCPath = "";
                         
                // MAX reduces the preferences table to one value, so the rest of the method works
                // with a single storage path even if preferences has several rows.
                if (gb_UseMacPath)
                    gs_UNCPath = "SELECT MAX(doc_storage_path_mac) FROM preferences;";
                else
                    gs_UNCPath = "SELECT MAX(doc_storage_path_win) FROM preferences;";
                gs_UNCPath = fp_GetQueryScalar(cnDestination, gs_UNCPath);
                // A Windows path that is not already UNC goes through two fallbacks.
                // GetUniversalName maps a mapped drive letter to its remote name, so X:\Docs on a
                // mapped drive becomes the share name followed by \Docs. If the result still does
                // not start with two backslashes, ConvertLocalFilePathsToUNCPath shares the local
                // folder as AO2012_Docs and returns \\ plus the machine's IPv4 address plus
                // \AO2012_Docs.
                if (!gb_UseMacPath)
                {
                    if (!(gs_UNCPath.StartsWith(@"\\")))
                    {
                        //IF LOCAL UPDATE FROM FILE & PRINTER SHARING,
                        gs_UNCPath = GetUniversalName(gs_UNCPath);
                        if (!(gs_UNCPath.StartsWith(@"\\")))
                        {
                            gs_UNCPath = ConvertLocalFilePathsToUNCPath(gs_UNCPath);
                        }
                    }
                }

                // In Mac mode the Mac path is prefixed with two backslashes and the server name,
                // so /Docs becomes \\server/Docs; the slash replacement after
                // fp_CreateFolderStructure then turns this into \\server\Docs. The prefix is
                // passed as the value for the ? marker.
                if (gb_UseMacPath)
                {
                    sSQL = "UPDATE preferences SET doc_storage_path_win=?+doc_storage_path_mac;";
                    fp_ByPassError(cnDestination, sSQL, @"\\" + gs_ElriTecServer);
                }
                else
                {
                    // In Windows mode the UNC path computed above is stored.
                    sSQL = "UPDATE preferences SET doc_storage_path_win=?;";
                    fp_ByPassError(cnDestination, sSQL, gs_UNCPath);
                }
                // In Mac mode link paths get the same server prefix; in Windows mode they are set
                // equal to the storage path further down.
                if (gb_UseMacPath)
                {
                    sSQL = "UPDATE preferences SET doc_link_path_win=?+doc_link_path_mac;";
                    fp_ByPassError(cnDestination, sSQL, @"\\" + gs_ElriTecServer);
                }

                // Must run after the storage path is written, because fp_CreateFolderStructure
                // reads it back from preferences to build its folder and copy targets.
                fp_CreateFolderStructure();
                // Changes the forward slashes left by the Mac prefixing into backslashes.
                sSQL = @"UPDATE preferences SET doc_storage_path_win=replace(doc_storage_path_win,'/','\')";
                fp_ByPassError(cnDestination, sSQL);

                if (!gb_UseMacPath)
                {
                    // The Windows link path is copied from the storage path, which has now been
                    // normalised.
                    sSQL = @"UPDATE preferences SET doc_link_path_win=doc_storage_path_win";
			              fp_ByPassError(cnDestination, sSQL);
                }
                // These two rows get file names that match the names fp_CreateFolderStructure
                // copies to, so the template paths built below point at the copied files.
                sSQL=@"UPDATE pref_document_template set file_name ='4F LienWavier.rtf' where file_title='4F. Lien Waiver';"; 
                fp_ByPassError(cnDestination, sSQL);

                sSQL=@"UPDATE pref_document_template set file_name ='4F SwornStatement.rtf' where file_title='4F. Sworn Statement';";
                fp_ByPassError(cnDestination, sSQL);

                // Fills file_unc_path only for templates that fp_CreateFolderStructure did not
                // set. The value is the storage path + /Templates2012/ + file_path_pc with the
                // title removed + file_name, or file_title when file_name is empty. Example:
                // storage path S, file_path_pc 'Letters/Memo', title 'Memo' and file name
                // 'Memo.rtf' give S/Templates2012/Letters/Memo.rtf.
                if (gb_UseMacPath)
                    sSQL = @"UPDATE pref_document_template SET file_unc_path= (select preferences.doc_storage_path_win from preferences)+ '/Templates2012/'+replace(file_path_pc,file_title,'') + '' + CASE WHEN ISNULL(FILE_NAME,'')='' THEN file_title ELSE   FILE_NAME END WHERE file_unc_path is NULL;";
                else
                    sSQL = @"UPDATE pref_document_template SET file_unc_path=(select preferences.doc_storage_path_win from preferences)+ '/Templates2012/'+replace(file_path_pc,file_title,'') + '' + CASE WHEN ISNULL(FILE_NAME,'')='' THEN file_title ELSE   FILE_NAME END WHERE file_unc_path is NULL;";
                fp_ByPassError(cnDestination, sSQL);

                // Collapses a backslash followed by a slash into one backslash before the general
                // slash replacement, so a path joined as S\ + /x does not keep two separators.
                sSQL = @"UPDATE pref_document_template SET file_unc_path=replace(file_unc_path,'\/','\')";
                fp_ByPassError(cnDestination, sSQL);

                sSQL = @"UPDATE pref_document_template SET file_unc_path=replace(file_unc_path,'/','\')";
                fp_ByPassError(cnDestination, sSQL);

                // These four statements remove one leading '/' and then one leading '\' from
                // file_path_pc and from file_unc_path; SUBSTRING from position 2 drops exactly the
                // first character.
                sSQL = @"UPDATE pref_document_template set file_path_pc=case when Left(file_path_pc,1)='/' THEN substring(file_path_pc,2,len(file_path_pc)) else file_path_pc end;";
                fp_ByPassError(cnDestination, sSQL);

                sSQL = @"UPDATE pref_document_template set file_path_pc=case when Left(file_path_pc,1)='\' THEN substring(file_path_pc,2,len(file_path_pc)) else file_path_pc end;";
                fp_ByPassError(cnDestination, sSQL);

                sSQL = @"UPDATE pref_document_template set file_unc_path=case when Left(file_unc_path,1)='/' THEN substring(file_unc_path,2,len(file_unc_path)) else file_unc_path end;";
                fp_ByPassError(cnDestination, sSQL);

                sSQL = @"UPDATE pref_document_template set file_unc_path=case when Left(file_unc_path,1)='\' THEN substring(file_unc_path,2,len(file_unc_path)) else file_unc_path end;";
                fp_ByPassError(cnDestination, sSQL);

                if (!gb_UseMacPath)
                {
                    // Windows only: a trailing dot is removed from file names, and a trailing './'
                    // in the storage structure becomes '/', because Windows does not keep trailing
                    // dots on file or folder names.
                    sSQL = @"update document set file_name= substring(file_name, 1, (len(file_name) - 1)) from document where right(file_name,1)='.';";
                    fp_ByPassError(cnDestination, sSQL);

                    sSQL = @"update document set file_storage_structure= substring(file_storage_structure, 1, (len(file_storage_structure) - 2))+'/' from document where right(file_storage_structure,2)='./';";
                    fp_ByPassError(cnDestination, sSQL);
                }

                // These three statements remove the file name from the storage structure: first
                // with a trailing '\', then with a trailing '/', then the bare name, so that
                // file_storage_structure holds only the folder part. Removing the bare name first
                // would leave the separator behind. Example: 'Proj/Spec.pdf/' with file_name
                // 'Spec.pdf' becomes 'Proj/'.
                sSQL = @"update document set file_storage_structure=replace(file_storage_structure,file_name+'\','') WHERE file_name is not NULL;";
                fp_ByPassError(cnDestination, sSQL);
										
                sSQL = @"update document set file_storage_structure=replace(file_storage_structure,file_name+'/','') WHERE file_name is not NULL;";
                fp_ByPassError(cnDestination, sSQL);
                
                sSQL = @"update document set file_storage_structure=replace(file_storage_structure,file_name,'') WHERE file_name is not NULL;";
                fp_ByPassError(cnDestination, sSQL);

                //-----------------------------------------
                sSQL = @"UPDATE document SET file_unc_path=(select preferences.doc_storage_path_win from preferences)+'\' + file_storage_structure + file_name WHERE file_name is not NULL AND is_link is null;";
                // Non-link documents get storage path + '\' + folder structure + file name;
                // is_link IS NULL leaves links for the statements that follow.
                fp_ByPassError(cnDestination, sSQL);

                if (!gb_UseMacPath)
                {
                    // On Windows a link keeps its stored folder structure plus its file name as
                    // the full path, and a link folder whose structure ends in '/' loses that last
                    // character.
                    sSQL = @"UPDATE document SET file_unc_path= file_storage_structure + file_name WHERE file_name is not NULL AND is_link =1;";
                    fp_ByPassError(cnDestination, sSQL);

                    sSQL = @"UPDATE document SET file_unc_path= substring(file_storage_structure,1,(len(file_storage_structure) - 1)) WHERE (right(file_storage_structure,1)='/') AND (is_link =1 AND is_Folder=1);";
                    fp_ByPassError(cnDestination, sSQL);
                }
                else
                {
                    // Mac links get the \\server prefix in front of their structure, passed as the
                    // ? parameter.
                    sSQL = "UPDATE document SET file_unc_path= ? + file_storage_structure + file_name WHERE file_name is not NULL AND is_link =1;";
                    fp_ByPassError(cnDestination, sSQL, @"\\" + gs_ElriTecServer);

                    sSQL = "UPDATE document SET file_unc_path=  ? + file_storage_structure WHERE is_link =1 AND is_Folder=1;";
                    fp_ByPassError(cnDestination, sSQL, @"\\" + gs_ElriTecServer);
                }
                // Children still without a path take their parent's path plus '\' and their own
                // file name. This runs once, so it fills one level only, and a child whose parent
                // path is NULL stays NULL, because concatenation with NULL yields NULL under SQL
                // Server's default setting.
                sSQL = @"UPDATE e SET e.file_unc_path =d.file_unc_path  + '\'+ e.file_name  from document d, document e WHERE d.document_id=e.parent_id and e.file_unc_path is null;";
                fp_ByPassError(cnDestination, sSQL);

                // Folders without a file name fall back to storage path + structure + title, and
                // the next statement gives anything still without a path and without a file name
                // storage path + structure.
                sSQL = @"update document set file_unc_path=(select preferences.doc_storage_path_win from preferences)+'\' + file_storage_structure + title WHERE (file_unc_path is NULL and file_name is NULL) and (is_folder=1 and title is not null);";
                fp_ByPassError(cnDestination, sSQL);
                
                sSQL = @"update document set file_unc_path=(select preferences.doc_storage_path_win from preferences)+'\' + file_storage_structure  WHERE file_unc_path is NULL and file_name is NULL;";
                fp_ByPassError(cnDestination, sSQL);

                // The final pass turns every forward slash in document paths into a backslash.
                sSQL = @"UPDATE document set file_unc_path=replace(file_unc_path,'/','\');";
                fp_ByPassError(cnDestination, sSQL);

                //<NET>
                sSQL = "UPDATE project_phase SET clc_tasks_percent = ( clc_t_bdgt_hrs_compl_tsks / clc_tasks_budget_hours);";
                // The task percent is completed-task budget hours divided by total task budget
                // hours, both already stored on the phase.
                fp_ByPassError(cnDestination, sSQL);

                // These two statements fill whichever of pref_document_type_id and
                // clc_file_type_id is NULL from the other one, so both match wherever one of them
                // was set.
                sSQL = "UPDATE pref_document_template SET PREF_DOCUMENT_TYPE_ID=clc_file_type_id where PREF_DOCUMENT_TYPE_ID IS null;";
                fp_ByPassError(cnDestination, sSQL);
                sSQL = "UPDATE pref_document_template SET clc_file_type_id=PREF_DOCUMENT_TYPE_ID where clc_file_type_id IS null;";
                fp_ByPassError(cnDestination, sSQL);

                // '<MSSQL defaults>
                sSQL = "UPDATE C Set C.system_type_id=PC.system_type_id FROM communications C INNER JOIN Pref_Communication_Types PC on PC.Communication_type_id=C.communication_type_id  WHERE C.system_type_id is null;";
                // Communications without a system type take it from their communication type.
                fp_ByPassError(cnDestination, sSQL);

                // Display formats switch from angle-bracket placeholders to braces, so '<first>
                // <last>' becomes '{first} {last}'.
                sSQL = "UPDATE preferences_locale set contact_name_display_format=replace(replace(contact_name_display_format,'<','{'),'>','}'),user_name_display_format=replace(replace(user_name_display_format,'<','{'),'>','}') ;";
                fp_ByPassError(cnDestination, sSQL);

                // Every copied invoice is flagged as legacy.
                sSQL = "UPDATE invoice set is_legacy_invoice=1;";
                fp_ByPassError(cnDestination, sSQL);

                // Estimated task completion per phase: completed tasks count their full budget
                // hours, other tasks count budget hours times percent_complete_estimated, and the
                // total is divided by all budget hours and rounded to two places. Example: a
                // completed 10-hour task and a 30-hour task at 0.5 give (10 + 15) / 40 = 0.625,
                // stored as 0.63. HAVING SUM(budget_hours) > 0 keeps phases without budget out of
                // the division.
                sSQL = "UPDATE pp SET pp.clc_tasks_percent_estimated = PT.clc_percent_estimate FROM project_phase pp INNER JOIN  ";
                sSQL = sSQL + " (SELECT phase_id, ROUND((SUM(CASE WHEN status = 'Completed' THEN ISNULL(budget_hours, 0) ELSE 0 END) + SUM(CASE WHEN status <> 'Completed' THEN ISNULL(budget_hours,0) * ";
                sSQL = sSQL + " ISNULL(percent_complete_estimated,0) ELSE 0 END)) / SUM(ISNULL(budget_hours,0)),2) AS clc_percent_estimate FROM project_task GROUP BY phase_id HAVING SUM(budget_hours) > 0) PT ON pp.project_phase_id = PT.phase_id";
                fp_ByPassError(cnDestination, sSQL);             

                // Removes invoice templates that are not system files, except the one titled
                // 'Invoices'.
                sSQL = "DELETE FROM  pref_document_template WHERE is_invoice = 1 AND (is_system_file = 0 OR is_system_file IS NULL) AND file_title <> 'Invoices';";
                fp_ByPassError(cnDestination, sSQL);   
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// This method is used to create the folders for the document manager hierarchy
        /// </summary>
        private void fp_CreateFolderStructure()
        {
            // Reads the storage path and then walks every template row. Rows without a file name
            // are folders and get a directory under Templates2012. Rows with a file name get their
            // folder created and the file copied there from the Templates folder. File rows record
            // the target path in file_unc_path even when the copy fails, because the update sits
            // outside the copy's try. Each row has its own try, so one bad row does not stop the
            // rest.
            try
            {
                String gs_UNCPath = "";
                String sSQL = "";

                //Find the UNC path where document should be stored
                if (gb_UseMacPath)
                    sSQL = "SELECT doc_storage_path_mac FROM preferences;";
                else
                    sSQL = "SELECT doc_storage_path_win FROM preferences;";

                // With several preferences rows this takes the first value returned; an empty
                // result, from NULL or a failed query, ends the method before any folder is made.
                gs_UNCPath = fp_GetQueryScalar(cnDestination, sSQL);

                if (gs_UNCPath == "") return;

                string gs_location;
                string templatelocation;
                // Mac mode turns the Mac path into a UNC root under \\server, and every path built
                // in the loop starts from that root.
                if (gb_UseMacPath)
                {
                    gs_location = @"\\" + gs_ElriTecServer + gs_UNCPath + @"\Storage";
                    templatelocation = @"\\" + gs_ElriTecServer + gs_UNCPath + @"\Templates 2012\Storage";

                    gs_location = gs_location.Replace("/", "\\");
                    templatelocation = templatelocation.Replace("/", "\\");
                    gs_UNCPath = @"\\" + gs_ElriTecServer + gs_UNCPath;
                }              

                //Get All Templates
                DataTable oDbDataTable = null;
                int intCount = 0;
                sSQL = "SELECT pref_document_template_id,pref_document_type_id,file_path_pc,file_path_mac,file_name,file_title,parent_id FROM pref_document_template;";
                // Reads at most 30000 template rows, with GetAllRows true.
                oDbDataTable = gf_GetDataTable(cnDestination, sSQL, 0, 30000, 3000, true);

                //loop through all the templates
                string lsfile_path = "";
                string lsfile_name = "";
                string templateSourelocation = "";
                string templateTargeloaction = "";
                string templatefoldPath = "";
                for (intCount = 0; intCount < oDbDataTable.Rows.Count; intCount++)
                {
                    DataRow aRow = oDbDataTable.Rows[intCount];
                    if (gb_UseMacPath)
                    {
                        // Mac rows use file_path_mac without one leading '/', and fall back to
                        // file_path_pc when the Mac path is empty.
                        lsfile_path = aRow["file_path_mac"].ToString();
                        if (lsfile_path.Length > 0)
                        {
                            if (lsfile_path.Substring(0, 1) == "/")
                            {
                                lsfile_path = lsfile_path.Substring(1);
                            }
                        }
                        if (lsfile_path == "") lsfile_path = aRow["file_path_pc"].ToString();
                    }
                    else
                        lsfile_path = aRow["file_path_pc"].ToString();

                    lsfile_name = aRow["file_name"].ToString();
                  
                    // The two invoice type rows are skipped entirely: no folder, no copy and no
                    // path update.
                    if (lsfile_name == "Invoice Type A" || lsfile_name == "Invoice Type B")//<<<COMMON>>>
                    {
                        continue;
                    }
                    else
                    {
                        // An empty file_name marks a folder row.
                        if (lsfile_name == "")
                        {
                            try
                            {
                                if (!gb_UseMacPath)
                                {
                                    // On Windows a trailing dot is removed, matching the dot
                                    // removal that updateDatFile applies to documents.
                                    if (lsfile_path.EndsWith("."))
                                    {
                                        lsfile_path = lsfile_path.Substring(0, lsfile_path.Length - 1);
                                    }
                                }
                                // The 'Invoices' folder row is neither created nor updated.
                                if (lsfile_path != "Invoices")
                                {
                                    // Example: storage root R and path 'Letters' create
                                    // R\Templates2012\Letters, grant the folder permissions and
                                    // store that path as the row's file_unc_path.
                                    templateSourelocation = gs_UNCPath + @"\Templates2012\" + lsfile_path;
                                    System.IO.Directory.CreateDirectory(templateSourelocation);
                                    System.IO.DirectoryInfo dInfo = new System.IO.DirectoryInfo(templateSourelocation);
                                    gp_ApplyFolderPermission(dInfo);

                                    // The row id goes into the SQL text, while the path is passed
                                    // through the ? parameter.
                                    sSQL = @"UPDATE pref_document_template set file_unc_path=? WHERE pref_document_template_id='" + oDbDataTable.Rows[intCount]["pref_document_template_id"].ToString() + "'";
                                    fp_ByPassError(cnDestination, sSQL, templateSourelocation);
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }
                        else
                        {
                            try
                            {
                                // The title is cut out of the path and 'Gerneral' is corrected to
                                // 'General'. If the row has a parent, the parent's file_path_pc
                                // replaces the path completely, so the file is placed in its
                                // parent folder's directory.
                                lsfile_path = lsfile_path.Replace(oDbDataTable.Rows[intCount]["file_title"].ToString(), "");
                                lsfile_path = lsfile_path.Replace("Gerneral", "General"); 
                                templatefoldPath = oDbDataTable.Rows[intCount]["parent_id"].ToString();
                                if (templatefoldPath != "")
                                {
                                    if (gb_UseMacPath)
                                        sSQL = @"SELECT file_path_pc FROM pref_document_template WHERE pref_document_template_id='" + templatefoldPath + "';";
                                    else
                                        sSQL = "SELECT file_path_pc FROM pref_document_template WHERE pref_document_template_id='" + templatefoldPath + "';";

                                    // An empty parent lookup leaves lsfile_path empty, which puts
                                    // the file directly under Templates2012.
                                    templatefoldPath = fp_GetQueryScalar(cnDestination, sSQL);
                                    lsfile_path = templatefoldPath;
                                }
                                // Same leading-slash and trailing-dot cleanup as in the folder
                                // branch.
                                if (lsfile_path.Length > 0)
                                {
                                    if (lsfile_path.Substring(0, 1) == "/")
                                    {
                                        lsfile_path = lsfile_path.Substring(1);
                                    }
                                }
								if (!gb_UseMacPath)
								{
									if (lsfile_path.EndsWith(".") == true)
									{
										lsfile_path = lsfile_path.Substring(0, lsfile_path.Length - 1);
									}
								}
                                // These two names are changed to the file names that updateDatFile
                                // later assigns to the matching rows.
                                if (lsfile_name == "4F Sworn Statement.rtf") 
                                {
                                    lsfile_name = "4F SwornStatement.rtf";
                                
                                }
                                if (lsfile_name == "4F Lien Wavier.rtf")
                                {
                                    lsfile_name = "4F LienWavier.rtf";
                                }
                                // Example: root R, path 'Letters' and file 'Memo.rtf' copy
                                // R\Templates\Memo.rtf to R\Templates2012\Letters\Memo.rtf, after
                                // R\Templates2012\Letters has been created.
                                templateSourelocation=gs_UNCPath + @"\Templates\" + lsfile_name;
                                templateTargeloaction = gs_UNCPath + @"\Templates2012\" + lsfile_path + @"\" + lsfile_name;
                                templatefoldPath=gs_UNCPath + @"\Templates2012\" + lsfile_path;

                                // Mac paths can carry forward slashes from the stored path, so all
                                // three are changed to backslashes.
                                if (gb_UseMacPath)
                                {
                                    templateSourelocation = templateSourelocation.Replace("/", "\\");
                                    templateTargeloaction = templateTargeloaction.Replace("/", "\\");
                                    templatefoldPath = templatefoldPath.Replace("/", "\\");
                                }
                                try
                                {
                                    // CreateDirectory does nothing when the folder already exists,
                                    // so rows that share a folder do not fail here; the
                                    // permissions are added again each time.
                                    System.IO.Directory.CreateDirectory(templatefoldPath);
                                    System.IO.DirectoryInfo dInfo = new System.IO.DirectoryInfo(templatefoldPath);
                                    gp_ApplyFolderPermission(dInfo);
                                }
                                catch (Exception)
                                {

                                }
                                // Names without a dot are not copied.
                                if (lsfile_name.Contains("."))
                                {
                                    try
                                    {
                                        // File.Copy without overwrite throws when the target
                                        // exists, so a second run keeps the existing copy and
                                        // skips its permission step; the catch lets the row go on.
                                        System.IO.File.Copy(templateSourelocation, templateTargeloaction);
                                        gp_ApplyFolderFilePermission(templateTargeloaction);
                                    }
                                    catch (Exception)
                                    { }                                  
                                    // The target path is stored whether or not the copy succeeded.
                                    sSQL = @"UPDATE pref_document_template set file_unc_path=? WHERE pref_document_template_id='" + oDbDataTable.Rows[intCount]["pref_document_template_id"].ToString() + "'";
                                    fp_ByPassError(cnDestination, sSQL, templateTargeloaction);
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }
                    }                   

                }
            }
            catch (Exception)
            {
            }
       
        }

        /// <summary>
        /// This method is used to copy the folder selected
        /// </summary>
        /// <param name="source"></param>
        /// <param name="target"></param>
        public static void CopyFolder(DirectoryInfo source, DirectoryInfo target)//<<NET>> To MsSql port
        {
            // Recurses depth first: each subfolder is created under target and filled before the
            // files at this level are copied. A failure stops the remaining items at the level
            // where it happened, and because deeper calls have their own try, their failures do
            // not stop the caller. FileInfo.CopyTo does not overwrite, so a file that already
            // exists throws.
            try
            {
                foreach (DirectoryInfo dir in source.GetDirectories())
                    CopyFolder(dir, target.CreateSubdirectory(dir.Name));
                foreach (FileInfo file in source.GetFiles())
                    file.CopyTo(Path.Combine(target.FullName, file.Name));
            }
            catch (Exception)
            {
            }
        }


        /// <summary>
        /// This method is used to insert the home records in database 
        /// </summary>
        private void fp_InsertHomeRecords()//<<NET>> To MsSql port
        {
            // Inserts one home row for every pairing of user_table user and home_master entry,
            // with a new GUID, ol_client_id 1 and the form name as home_name. It does not look for
            // existing rows, so calling it twice adds duplicates. fp_AddHomeSettings, which runs
            // later from ff_ApplyUpdates2013, does check and skips pairs that already exist.
            try
            {
                String sSQL = "";
                DataTable dtUser = null;
                DataTable dtHomemaster = null;
                OleDbCommand objCommand = null;

                sSQL = "SELECT user_id FROM user_table;";
                dtUser = gf_GetDataTable(cnDestination, sSQL, 0, 30000, 3000, true);

                sSQL = "SELECT * FROM home_master;";
                dtHomemaster = gf_GetDataTable(cnDestination, sSQL, 0, 30000, 3000, true);
                int i = 0, j = 0;
                // The number of inserts is users times master entries; for example, 5 users and 8
                // master items give 40 rows.
                for (i = 0; i < dtUser.Rows.Count; i++)
                {
                    for (j = 0; j < dtHomemaster.Rows.Count; j++)
                    {
                        sSQL = "INSERT INTO home(home_id,home_name,ol_client_id,user_id,home_master_id,flag_system) VALUES('";
                        sSQL += System.Guid.NewGuid().ToString();
                        sSQL += "',?,1,'";
                        sSQL += dtUser.Rows[i]["user_id"].ToString();
                        sSQL += "','";
                        sSQL += dtHomemaster.Rows[j]["home_master_id"].ToString();
                        // Contacts, Projects, Realization and AccountsRecievable get flag_system 0
                        // and every other form gets 1, which differs from fp_AddHomeSettings,
                        // where only its listed defaults get 1.
                        if ((dtHomemaster.Rows[j]["form_name"].ToString() == "Contacts")
                        || (dtHomemaster.Rows[j]["form_name"].ToString() == "Projects")
                        || (dtHomemaster.Rows[j]["form_name"].ToString() == "Realization")
                        || (dtHomemaster.Rows[j]["form_name"].ToString() == "AccountsRecievable"))
                            sSQL += "',0";
                        else sSQL += "',1";
                        sSQL += ");";

                        objCommand = new OleDbCommand(sSQL);
                        objCommand.Connection = cnDestination;
                        // Only home_name travels as a parameter, bound to the single ? in the
                        // VALUES list; the ids are written into the SQL text.
                        objCommand.Parameters.AddWithValue("@home_name", dtHomemaster.Rows[j]["form_name"].ToString());
                        objCommand.ExecuteNonQuery();
                    }
                }

                objCommand.Dispose();
            }
            catch (Exception)
            {
            }
        }


        #endregion "Populate MS-SQL Defaults"    

        #region "CopyTable Routine"

        /// <summary>
        /// Copies one table from the edition-1 source into the destination row by row and converts
        /// values on the way. Dates older than SQL Server's datetime range become NULL, numeric ids
        /// become GUIDs through gf_NumbertoGUID, image markers become colours or relative paths,
        /// and unusable numeric text is dropped. Each row is inserted with its own adapter Update,
        /// so a rejected row is logged and skipped while the rest continue. Returns false on
        /// cancellation or on an exception outside the per-row handling.
        /// </summary>
        private Boolean fnTransferTable(String ls_TableName, int nIndex, int totalTables)
        {
            try
            {
                string sSQL;
                // Most tables are read with SELECT *; project_member and document list their
                // columns, so any other source columns of those tables are not read.
                sSQL = "SELECT * FROM [" + ls_TableName + "];";
                if (ls_TableName == "project_member")
                {
                    sSQL = "SELECT [project_member_id],[project_team_id],[role_id],[ol_client_id],[shuffle],[sort_order],[bill_rate],[flag_active],[flag_approve_slips]";
                    sSQL += ",[flag_use_for_proposal],[user_bio],[user_id],[project_id],[clc_total_amount_time],[clc_total_hours_time] ,[clc_total_amount_expense]";
                    sSQL += " ,[clc_total_hours_expense] ,[create_date],[modify_date],[created_by_id],[modified_by_id],[member_role],[qblinkid] FROM [project_member];";
                }
                if (ls_TableName == "document")
                {
                    sSQL = "SELECT [document_id],[create_date],[modify_date],[document_date],[pref_document_type_id],[pref_document_template_id],[description],[title],";
                    sSQL += "[record_type],[parent_id],[sort_order],[ol_client_id],[sequence_nr],[last_viewed_by_id],[source],[proposal_use_flag],[last_viewed_date],";
                    sSQL += "[default_contact_id],[clc_file_type_id],[clc_file_type],[created_by_id],[zip_password],[modified_by_id],[clc_project_number],[clc_project_name],";
                    sSQL += "[clc_contact_name],[clc_project_id],[clc_file_ext],[clc_file_size],[clc_project_name_full],[shuffle],[document_status],[doc_path],[is_folder],";
                    sSQL += "[is_link],[create_key],[file_name],[is_email],[use_v9filepath],[is_attachment],[clc_project_folder],[lock_status],[file_storage_structure],";
                    sSQL += "[flag_use],[temp_internal] FROM document";
                }

                DataTable dtSource = null;

                DataTable dtDestination = new DataTable();
                OleDbDataAdapter objDataAdapter = null;
                OleDbCommandBuilder objCommandBuilder = null;
                String TabName;
                Boolean allowError;
                TabName = ls_TableName;
                // TabName is the destination name, while ls_TableName stays the source name for
                // the count and read queries.
                if (ls_TableName == "transaction" || ls_TableName == "user")
                {
                    TabName = ls_TableName + "_table";
                }

                Errfile.WriteLine("Start Converting Table : " + ls_TableName);
                // WHERE 1=2 returns no rows, only the schema, which gives an empty table whose
                // columns and types describe the destination; the command builder derives its
                // INSERT from this query.
                objDataAdapter = new OleDbDataAdapter("SELECT * FROM [" + TabName + "] WHERE 1=2;", cnDestination);
                objDataAdapter.Fill(dtDestination);

                objCommandBuilder = new OleDbCommandBuilder(objDataAdapter);
                allowError = false;
                objCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges;

                // The count query runs on the source under the source name.
                string sqlCount = "SELECT COUNT(*) FROM [" + ls_TableName + "] ;";
                OleDbCommand cmd = new OleDbCommand(sqlCount, cnSource);
                if (cmd.Connection.State == ConnectionState.Closed)
                {
                    cmd.Connection.Open();
                }
                double total = Convert.ToDouble(cmd.ExecuteScalar());
                int limit;
                // Page size is the row count capped at 50000. Example: 120000 rows give a limit of
                // 50000 and pages starting at 0, 50000 and 100000; 300 rows give one page of 300.
                // With 0 rows the loop body does not run, so the table counts as converted with
                // nothing copied.
                if (total > 50000)
                    limit = 50000;
                else
                    limit = (int)total;

                int addedTotCount = 0;

                Int16 lnPage = 0;
                for (int offset = 0; offset < total; offset += limit)
                {
                    // lnPage selects the page, and gf_GetDataTable starts the fill at lnPage ×
                    // limit. A fill with a start record still runs the whole query and drops the
                    // leading rows on the client, so the later pages of a large table take longer
                    // to read.
                    dtSource = gf_GetDataTable(cnSource, sSQL, lnPage, limit, 500000, false);
                    objProgress.progRecords.Maximum = (int)total;
                    foreach (DataRow drSource in dtSource.Rows)
                    {
                        // addedTotCount counts the rows attempted, including rows the insert
                        // rejects, and drives the progress display.
                        addedTotCount += 1;
                        DataRow drDestination = dtDestination.NewRow();
                        foreach (DataColumn dCol in dtSource.Columns)
                        {
                            try
                            {
                                // Source dates below the lowest value SQL Server's datetime type
                                // accepts would be rejected on insert, so they become NULL.
                                if (dCol.DataType.FullName == "System.DateTime")
                                {
                                    if (drSource[dCol].ToString().Trim() != "")
                                    {
                                        if (Convert.ToDateTime(drSource[dCol]) < new DateTime(1753, 01, 01))
                                        {
                                            drDestination[dCol.ColumnName] = DBNull.Value;
                                            continue;
                                        }
                                    }
                                }
                                // When submitted_by goes into a GUID column, an integer value
                                // becomes a GUID and anything else, such as text or an empty
                                // value, becomes Guid.Empty.
                                if (dtDestination.Columns[dCol.ColumnName].DataType.FullName == "System.Guid"
                                && dCol.ColumnName == "submitted_by")
                                {
                                    try
                                    {
                                        long lNumber;
                                        if (Int64.TryParse(drSource[dCol].ToString(), out lNumber))
                                        {
                                            drDestination[dCol.ColumnName] = gf_NumbertoGUID(long.Parse(drSource[dCol].ToString()));
                                        }
                                        else
                                        {
                                            drDestination[dCol.ColumnName] = Guid.Empty;
                                        }
                                    }
                                    catch (Exception)
                                    {
                                        drDestination[dCol.ColumnName] = Guid.Empty;
                                    }
                                    continue;
                                }

                                // Other GUID destination columns are converted when the source
                                // column is not text; payment_terms is converted even when it is
                                // text.
                                if (dtDestination.Columns[dCol.ColumnName].DataType.FullName == "System.Guid" && (dCol.DataType.FullName != "System.String" || dCol.ColumnName == "payment_terms"))
                                {
                                    if (dCol.ColumnName == "payment_terms" && TabName == "invoice")
                                    {
                                        // invoice.payment_terms is cut at its first '.', so
                                        // '30.00' gives 30 and then
                                        // {0000001E-0000-0000-0000-000000000000}; an empty value
                                        // leaves the column unset.
                                        string[] values = drSource[dCol].ToString().Split(".".ToCharArray());
                                        if (values[0] != "")
                                        {
                                            values[0] = int.Parse(values[0]).ToString();
                                            drDestination[dCol.ColumnName] = gf_NumbertoGUID(long.Parse(values[0]));
                                        }
                                    }
                                    else
                                    {
                                        // A zero or negative id sets allowError when the column is
                                        // the destination table's primary key, found with
                                        // sp_pkeys. If this row's insert then fails, allowError
                                        // suppresses the message box, but the failure is still
                                        // logged.
                                        if ((drSource[dCol].ToString().Trim() != "") &&  (long.Parse(drSource[dCol].ToString()) <= 0))
                                        {
                                            int intSource = (int)(drSource[dCol]);
                                            String primaryKeySourceColumnName = GetprimaryKey(TabName, cnDestination);

                                            if (dCol.Caption == primaryKeySourceColumnName)
                                            {
                                                allowError = true;
                                            }
                                        }

                                        // Positive ids become GUIDs. Zero is converted the same
                                        // way only for the six listed tables; elsewhere, zero or
                                        // negative ids leave the column unset.
                                        if ((drSource[dCol].ToString().Trim() != "") && (long.Parse(drSource[dCol].ToString()) > 0))
                                        {
                                            drDestination[dCol.ColumnName] = gf_NumbertoGUID(long.Parse(drSource[dCol].ToString()));
                                        }
                                        else if ((drSource[dCol].ToString().Trim() != "") && (long.Parse(drSource[dCol].ToString()) >= 0) && ((ls_TableName == "tmp_user_document_project_folder_filtered") || (ls_TableName == "tmp_user_document_project_folder_tree") || (ls_TableName == "invoice_lineitems") || (ls_TableName == "temp_user_document_project_folder_filtered") || (ls_TableName == "temp_user_document_project_folder_tree") || (ls_TableName == "project_custom_field")))
                                            drDestination[dCol.ColumnName] = gf_NumbertoGUID(long.Parse(drSource[dCol].ToString()));
                                    }
                                }
                                else
                                {
                                    // Binary source columns are skipped unless the table name
                                    // equals the one tested below.
                                    if (dCol.DataType.FullName == "System.Byte[]")
                                    {
                                        if (ls_TableName == "ol_Client")
                                        {
                                            drDestination[dCol.ColumnName] = drSource[dCol];
                                        }
                                        else
                                        {
                                            continue;
                                        }
                                    }
                                    // SQL Server cannot store 'Infinity' or 'NaN' as a number, so
                                    // such columns are left unset.
                                    if (drSource[dCol].ToString() == "Infinity" || drSource[dCol].ToString().ToUpper() == "NAN")//To fix nan data validation 
                                    {
                                      continue;
                                    }
                                    // Empty decimal values are skipped, so the column stays NULL
                                    // and the row goes on without a conversion error.
                                    if (dCol.DataType.FullName == "System.Decimal" && drSource[dCol].ToString().Trim() == "")//Skip empty decimal amounts
                                    {
                                        continue;
                                    }

                                    if (ls_TableName == "contact" && dCol.Caption == "clc_flag_billing")
                                    {
                                        if (drSource[dCol].ToString().Contains("media:///checkbox_checked.gif"))
                                            drDestination[dCol.ColumnName] = (drSource[dCol].ToString()).Replace("media:///checkbox_checked.gif", "yellow");
                                        if (drSource[dCol].ToString().Contains("media:///checkbox_unchecked.gif"))
                                            drDestination[dCol.ColumnName] = (drSource[dCol].ToString()).Replace("media:///checkbox_unchecked.gif", "white");
                                        if (drSource[dCol].ToString().Contains("media:///bill_flag_red.gif"))
                                            drDestination[dCol.ColumnName] = (drSource[dCol].ToString()).Replace("media:///bill_flag_red.gif", "red");
                                        if (drSource[dCol].ToString().Contains("media:///bill_flag_green.gif"))
                                            drDestination[dCol.ColumnName] = (drSource[dCol].ToString()).Replace("media:///bill_flag_green.gif", "green");
                                    }
                                    else if (ls_TableName == "time_expense" && (dCol.Caption == "completion_image" || dCol.Caption == "clc_completion_image"))//Added to fix completion_image path issue
                                        drDestination[dCol.ColumnName] = (drSource[dCol].ToString()).Replace("media:///", "../AO_Images/");
                                    else
                                        drDestination[dCol.ColumnName] = drSource[dCol];
                                }

                                // The edition-1 transaction trans_id is also written as an integer
                                // into trans_no; an empty trans_id leaves trans_no unset.
                                if (TabName == "transaction_table" && dCol.ColumnName == "trans_id")
                                {
									// Null value error occurs while connecting to 2010/2011 File
                                    if (!string.IsNullOrEmpty(drSource[dCol].ToString()))
                                    {
                                        drDestination["trans_no"] = int.Parse(drSource[dCol].ToString());
                                    }
                                }

                            }
                            catch (Exception exc)
                            {
                                // A conversion error on one column shows its message, and the row
                                // goes on without that column.
                                MessageBox.Show(exc.Message);
                            }
                        }
                        try
                        {
                            // Add, Update and AcceptChanges run for each row: the adapter sends
                            // one INSERT for the single Added row, and AcceptChanges marks it
                            // Unchanged so that the next Update does not send it again.
                            dtDestination.Rows.Add(drDestination);
                            objDataAdapter.Update(dtDestination);
                            dtDestination.AcceptChanges();

                        }
                        catch (Exception ex)
                        {
                            // Failures in invoice_lineitems and pref_document_type are neither
                            // shown nor logged; for other tables the message is logged, and it is
                            // shown unless allowError was set.
                            if (ls_TableName != "invoice_lineitems" && ls_TableName != "pref_document_type")
                            {
                                if (!allowError)
                                MessageBox.Show(ex.Message);
                                Errfile.WriteLine("Error occured : " + ex.Message);
                            }
                            // RejectChanges removes the failed Added row from dtDestination so
                            // that it is not retried with the next row's Update, and allowError is
                            // reset for the next row.
                            dtDestination.RejectChanges();
                            allowError = false;
                        }
                        try
                        {
                            // Cancellation is checked once per row, after its insert; returning
                            // false makes StartConversion stop the run.
                            if (gb_cancelpressed)
                            {
                                return false;
                            }

                            objProgress.lblTableName.Text = "Upgrading Table " + ls_TableName + " (" + nIndex.ToString() + " of " + totalTables.ToString() + ")";
                            objProgress.txtProg.Text = addedTotCount.ToString() + "/" + total;

                            // nIndex is the table's position in the list, which matches the
                            // progTables maximum set from the list count.
                            objProgress.progTables.Value = nIndex;
                            objProgress.progRecords.Value = addedTotCount;
                            System.Windows.Forms.Application.DoEvents();
                        }
                        catch (Exception exc)
                        {
                            MessageBox.Show(exc.StackTrace + "\n\r" + exc.Message);
                            Errfile.WriteLine("Error occured : " + exc.Message);
                        }
                    }
                    lnPage = (Int16)(lnPage + 1);
                }
                // The record bar is reset for the next table.
                objProgress.progRecords.Value = 0;
                Errfile.WriteLine("Sucessfully Converted Table : " + ls_TableName);
                return true;
            }
            catch (Exception ex)
            {
                Errfile.WriteLine("Error occured : " + ex.Message);
                MessageBox.Show(ex.Message + "\n\r" + ex.StackTrace);
                return false;
            }

        }
		
        /// <summary>
        /// Edition-2 version of fnTransferTable, with the same paging, per-row insert and error
        /// handling, but values are copied as they are, apart from out-of-range dates and
        /// submitted_by. report rows are limited to isCustom 1 or 3, so the other reports are left
        /// to the update steps that reload reports from the master database.
        /// </summary>
        private Boolean fnTransferTableNET(String ls_TableName, int nIndex, int totalTables)
        {
            try
            {
                string sSQL;
                sSQL = "SELECT * FROM [" + ls_TableName + "]";
                if (ls_TableName == "report")
                {
                    sSQL += " WHERE isCustom = 1 OR isCustom = 3;";
                }


                DataTable dtSource = null;
                DataTable dtDestination = new DataTable();
                OleDbDataAdapter objDataAdapter = null;
                OleDbCommandBuilder objCommandBuilder = null;

                Errfile.WriteLine("Start Converting Table : " + ls_TableName);
                // Source and destination share the table name here, so no _table mapping is
                // needed.
                objDataAdapter = new OleDbDataAdapter("SELECT * FROM [" + ls_TableName + "] WHERE 1=2;", cnDestination);
                objDataAdapter.Fill(dtDestination);

                objCommandBuilder = new OleDbCommandBuilder(objDataAdapter);

                Boolean allowError = false;
                objCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges;
                double total = 0;
                string sqlCount = "SELECT COUNT(*) FROM [" + ls_TableName + "] ;";
                OleDbCommand cmd = new OleDbCommand(sqlCount, cnSource);
                if (cmd.Connection.State == ConnectionState.Closed)
                {
                    cmd.Connection.Open();
                }

                // The count is retried once with a 500-second timeout only when the error text, in
                // upper case, is exactly 'QUERY TIMEOUT EXPIRED'. Any other error leaves total at
                // 0, so no rows are copied and the table still counts as converted.
                try
                {
                    total = Convert.ToDouble(cmd.ExecuteScalar());
                }
                catch (Exception ex)
                {
                    if (ex.Message.ToUpper() == "QUERY TIMEOUT EXPIRED")
                    {
                        cmd.CommandTimeout = 500;
                        total = Convert.ToDouble(cmd.ExecuteScalar());
                    }
                }

                int limit;
                // Same paging as fnTransferTable: the count capped at 50000 per page, and no pages
                // for an empty table.
                if (total > 50000)
                    limit = 50000;
                else
                    limit = (int)total;

                int addedTotCount = 0;

                Int16 lnPage = 0;
                for (int offset = 0; offset < total; offset += limit)
                {
                    dtSource = gf_GetDataTable(cnSource, sSQL, lnPage, limit, 500000, false);
                    objProgress.progRecords.Maximum = (int)total;
                    foreach (DataRow drSource in dtSource.Rows)
                    {
                        addedTotCount += 1;
                        DataRow drDestination = dtDestination.NewRow();
                        foreach (DataColumn dCol in dtSource.Columns)
                        {
                            try
                            {
                                if (dCol.DataType.FullName == "System.DateTime")
                                {
                                    if (drSource[dCol].ToString().Trim() != "")
                                    {
                                        if (Convert.ToDateTime(drSource[dCol]) < new DateTime(1753, 01, 01))
                                        {
                                            drDestination[dCol.ColumnName] = DBNull.Value;
                                            continue;
                                        }
                                    }
                                }

                                // submitted_by is converted only when the source column is not
                                // already a GUID.
                                if (dtDestination.Columns[dCol.ColumnName].DataType.FullName == "System.Guid" && dtSource.Columns[dCol.ColumnName].DataType.FullName != "System.Guid"
                                && dCol.ColumnName == "submitted_by")
                                {
                                    try
                                    {
                                        long lNumber;
                                        if (Int64.TryParse(drSource[dCol].ToString(), out lNumber))
                                        {
                                            drDestination[dCol.ColumnName] = gf_NumbertoGUID(long.Parse(drSource[dCol].ToString()));
                                        }
                                        else
                                        {
                                            drDestination[dCol.ColumnName] = Guid.Empty;
                                        }
                                    }
                                    catch (Exception)
                                    {
                                        drDestination[dCol.ColumnName] = Guid.Empty;
                                    }
                                    continue;
                                }

                                // Every other column is copied unchanged by name; a source column
                                // that is missing from the destination throws here and is reported
                                // by the catch.
                                drDestination[dCol.ColumnName] = drSource[dCol];
                            }
                            catch (Exception exc)
                            {
                                MessageBox.Show(exc.Message);
                            }
                        }
                        try
                        {
                            dtDestination.Rows.Add(drDestination);
                            // One INSERT per row, then AcceptChanges so the next Update sends only
                            // the next row.
                            objDataAdapter.Update(dtDestination);
                            dtDestination.AcceptChanges();

                        }
                        catch (Exception ex)
                        {
                            if (ls_TableName != "invoice_lineitems" && ls_TableName != "pref_document_type")
                            {
                                if (!allowError)
                                    MessageBox.Show(ex.Message);
                                Errfile.WriteLine("Error occured : " + ex.Message);
                            }
                            // The failed row is removed so that the next row's Update does not
                            // send it again.
                            dtDestination.RejectChanges();
                            allowError = false;
                        }

                        try
                        {
                            // The cancel flag is checked after each row.
                            if (gb_cancelpressed)
                            {
                                return false;
                            }

                            objProgress.lblTableName.Text = "Upgrading Table " + ls_TableName + " (" + nIndex.ToString() + " of " + totalTables.ToString() + ")";
                            objProgress.txtProg.Text = addedTotCount.ToString() + "/" + total;
                            objProgress.progTables.Value = nIndex;
                            objProgress.progRecords.Value = addedTotCount;
                            System.Windows.Forms.Application.DoEvents();
                        }
                        catch (Exception exc)
                        {
                            MessageBox.Show(exc.StackTrace + "\n\r" + exc.Message);
                            Errfile.WriteLine("Error occured : " + exc.Message);
                        }
                    }
                    lnPage = (Int16)(lnPage + 1);
                }
                objProgress.progRecords.Value = 0;
                Errfile.WriteLine("Sucessfully Converted Table : " + ls_TableName);
                return true;
            }
            catch (Exception ex)
            {
                Errfile.WriteLine("Error occured : " + ex.Message);
                MessageBox.Show(ex.Message + "\n\r" + ex.StackTrace);
                return false;
            }
        }

        #endregion

        #region 2014 - updated code

        /// <summary>
        /// Runs sp_pkeys on the destination and returns field 3 (COLUMN_NAME in the sp_pkeys
        /// output) of the last row read, so for a composite key it returns the last key column
        /// listed. A table without a key gives an empty string. fnTransferTable calls this for each
        /// zero or negative id value.
        /// </summary>
        public String GetprimaryKey(String tableName, System.Data.OleDb.OleDbConnection cnDestination)//destination connetion obj is used for checking MSSQL server
        {
            string primaryKeyColumn = "";

            using (OleDbCommand cmd = new OleDbCommand("sp_pkeys", cnDestination))
            {
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.Parameters.AddWithValue("@table_name", System.Data.SqlDbType.NVarChar).Value = tableName;
                OleDbDataReader dr = cmd.ExecuteReader();
                while (dr.Read())
                {
                    primaryKeyColumn = dr[3].ToString();
                }

            }
            return primaryKeyColumn;
        }

        /// <summary>
        /// Writes the number as upper-case hex, pads it on the left with zeros to eight digits and
        /// places it as the first GUID group, with all other groups zero, inside braces. Example:
        /// 255 gives 'FF', then '000000FF', then {000000FF-0000-0000-0000-000000000000}. Values
        /// outside 0 to 0xFFFFFFFF give more than eight hex digits, and Remove then throws.
        /// </summary>
        public String gf_NumbertoGUID(long lNumber)
        {
            string lszGUIDLast8 = "-0000-0000-0000-000000000000}";
            string lszGUIDFirst8 = lNumber.ToString("X");
            lszGUIDFirst8 = "00000000".Remove(0, lszGUIDFirst8.Length) + lszGUIDFirst8;
            return ("{") + lszGUIDFirst8 + lszGUIDLast8;
        }

        /// <summary>
        /// Route in data from the database server
        /// </summary>
        /// <returns>A Data Table</returns>
        public DataTable gf_GetDataTable(OleDbConnection pcnGlobal, String SQL, short pCurrentPage, int pPageSize, int maxRecords, Boolean GetAllRows)
        {
            // With GetAllRows, the first maxRecords rows are read and the page arguments are
            // ignored. Otherwise up to pPageSize rows are read starting at pCurrentPage ×
            // pPageSize, so page 2 with size 50000 reads rows 100000 to 149999. Any exception
            // gives null.
            OleDbDataAdapter objDataAdapter = new OleDbDataAdapter(SQL, pcnGlobal);
            DataSet objDataSet = new DataSet();
            DataTable objDataTable = new DataTable();

            int lnStart = 0;
            lnStart = pCurrentPage * pPageSize;

            try
            {
                if (GetAllRows)
                {
                    objDataAdapter.Fill(objDataSet, 0, maxRecords, "TC");
                    objDataTable = objDataSet.Tables["TC"];
                    return objDataTable;
                }
                else
                {
                    objDataAdapter.Fill(objDataSet, lnStart, pPageSize, "TC");
                    objDataTable = objDataSet.Tables["TC"];
                    return objDataTable;
                }
            }
            catch (Exception)
            {
                return null;
            }
            finally
            {
                objDataTable.Dispose();
                objDataSet.Dispose();
                objDataAdapter.Dispose();
            }
        }

        /// <summary>
        /// Turns a mapped-drive path into the remote path by asking WMI's Win32_NetworkConnection
        /// for the drive's RemoteName and appending the rest of the path. Example: 'X:\Docs' with
        /// X: mapped to a share returns that share name followed by '\Docs'. Empty paths and paths
        /// with a ':' after index 1 are returned as they are, a path starting with '\' is passed
        /// through System.Uri, and an unmapped drive or any error returns the input.
        /// </summary>
        public static String GetUniversalName(String sFilePath)
        {
            try
            {
                if (sFilePath == String.Empty || sFilePath.IndexOf(":") > 1)
                    return sFilePath;
                else if (sFilePath.StartsWith(@"\"))
                {
                    return new Uri(sFilePath).ToString();
                }

                // The first two characters, the drive such as 'X:', form the WMI filter, and
                // backslashes and quotes are escaped for the WQL string literal.
                ManagementObjectSearcher mos = new ManagementObjectSearcher(String.Format(@"SELECT RemoteName FROM win32_NetworkConnection WHERE LocalName = '{0}'", sFilePath.Substring(0, 2).Replace("\\", "\\\\").Replace("'", "\\'")));
                
                foreach (ManagementObject mo in mos.Get())
                {
                    // The first matching connection decides the result.
                    String sRemoteName = mo["RemoteName"] as String;
                    sRemoteName += sFilePath.Substring(2);
                    return sRemoteName;
                }                
                return sFilePath;
            }
            catch (Exception )
            {
                return sFilePath;
            }
        }        
        #region "Sharing Folder"

        /// <summary>
        /// Removes the share with the given name through WMI Win32_Share.Delete and returns that
        /// method's ReturnValue; an exception, for example when no share of that name exists,
        /// yields 0.
        /// </summary>
        private static int DeleteShare(string shareName)
        {
            try
            {

                using (ManagementObject share = new ManagementObject(@"root\cimv2",
                                         "Win32_Share.Name='" + shareName + "'",
                                         null))
                {
                    ManagementBaseObject outParams = share.InvokeMethod("delete", null, null);

                    return (int)(uint)outParams.Properties["ReturnValue"].Value;
                }
            }
            catch (Exception)
            {
                return 0;
            }

        }

        /// <summary>
        /// This routine shares a folder programmatically in windows operating machine. This routine takes 3 parameters namely absolute path,Share Name, Share Description.
        /// </summary>
        /// <param name="pFolderPath"></param>
        /// <param name="pShareName"></param>
        /// <param name="pDescription"></param>
        /// <returns>A int value 1 if the operation is successful 0 if not.</returns>
        private static int ff_ShareFolder(string pFolderPath, string pShareName, string pDescription)
        {
            // Creates a disk share for pFolderPath through WMI Win32_Share.Create, and a non-zero
            // ReturnValue returns 0 before any permissions are set. On success it grants share
            // access to EVERYONE, adds NTFS rules to the folder and returns 1.
            try
            {
                ManagementClass managementClass = new ManagementClass("Win32_Share");
                ManagementBaseObject inputArgs = managementClass.GetMethodParameters("Create");
                inputArgs["Description"] = pDescription;
                inputArgs["Name"] = pShareName;
                inputArgs["Path"] = pFolderPath;
                inputArgs["Type"] = 0x0; // Disk Drive
                inputArgs["MaximumAllowed"] = null;
                inputArgs["Password"] = null;
                inputArgs["Access"] = null;
                ManagementBaseObject outParams = managementClass.InvokeMethod("Create", inputArgs, null);
                if ((uint)outParams.Properties["ReturnValue"].Value != 0)
                {
                    return 0;
                }
                //Set the permissions on the shared folder so that users are able open and save the files.
                fp_SetSharedFolderPermissions(pShareName, pDescription, "EVERYONE");

                //Set folder permission 
                DirectoryInfo dInfo = new DirectoryInfo(pFolderPath);
                gp_ApplyFolderPermission(dInfo);

                return 1;
            }
            catch (Exception)
            {
                return 0;
            }
        }

        /// <summary>
        /// This methos sets the required permissions on a shared folder.
        /// Default permissions can be changed as per the requirement.
        /// </summary>
        /// <param name="pShareName"></param>
        /// <param name="pDescription"></param>
        /// <param name="pSharePermissionName"></param>
        /// <returns></returns>
        public static string fp_SetSharedFolderPermissions(string pShareName, string pDescription, string pSharePermissionName)
        {
            // Builds a WMI security descriptor whose DACL holds a single allow ACE for the named
            // account, which is resolved to its SID, with container and object inheritance. It
            // applies the descriptor to the share with SetShareInfo, passing int.MaxValue as the
            // maximum-connections argument. Returns '1' when no exception occurs and '0'
            // otherwise.
            try
            {
                ManagementClass managementClass = new ManagementClass("Win32_Share");
                NTAccount ntAcc = new NTAccount(pSharePermissionName);
                // Translate throws for an account name that cannot be resolved, which leads to the
                // '0' result.
                SecurityIdentifier sid = (SecurityIdentifier)ntAcc.Translate(typeof(SecurityIdentifier));
                byte[] sidArray = new byte[sid.BinaryLength];
                sid.GetBinaryForm(sidArray, 0);
                ManagementObject Trustee = new ManagementClass(new ManagementPath("Win32_Trustee"), null);
                Trustee["Name"] = pSharePermissionName;
                Trustee["SID"] = sidArray;              // passing the user account SID
                ManagementObject ACE = new ManagementClass(new ManagementPath("Win32_Ace"), null);
                ACE["AccessMask"] = 2032127;            // Full control access
                ACE["AceFlags"] = AceFlags.ObjectInherit | AceFlags.ContainerInherit;
                ACE["AceType"] = AceType.AccessAllowed;
                ACE["Trustee"] = Trustee;
                ManagementObject security = new ManagementClass(new ManagementPath("Win32_SecurityDescriptor"), null);
                security["ControlFlags"] = 4; // SE_DACL_PRESENT - specifies the relative format
                security["DACL"] = new object[] { ACE };
                ManagementObject share = new ManagementObject(managementClass.Path + ".Name='" + pShareName + "'");
                share.InvokeMethod("SetShareInfo", new object[] { int.MaxValue, pDescription, security });
                return "1";
            }
            catch (Exception)
            {
                return "0";
            }
        }
  
        /// <summary>
        /// This method gets the equivalent UNC path for a local file path.
        /// If the local share directory does not exists, method shares the directory and returns the UNC share path.
        /// </summary>
        /// <param name="sharedFolderpath">This is the path which user wants to share. e.g. c:\temp\share.</param>
        /// <returns>Local share UNC path if share happens successfully or returns the passed local share path.</returns>
        public static string ConvertLocalFilePathsToUNCPath(string sharedFolderpath)
        {
            // Replaces any share named AO2012_Docs with one on sharedFolderpath, then looks up the
            // share by its path and returns \\ plus the first IPv4 address plus \AO2012_Docs. If
            // creating the share fails, the lookup may find another share on the same path or
            // none; with none, the result is an empty string.
            try
            {
                //Delete the existing share on this name.
                DeleteShare("AO2012_Docs");
                ff_ShareFolder(sharedFolderpath, "AO2012_Docs", "");
                string sConvertedLocalSharePath = ConvertLocalFolderPathToIPBasedUNCPath(sharedFolderpath);
                return sConvertedLocalSharePath;
            }
            catch (Exception)
            {
                return sharedFolderpath;
            }
        }

        /// <summary>
        /// This methods returns the UNC path of the machine. If machine is shared using this routine.
        /// </summary>
        /// <param name="localFolderName"></param>
        /// <returns></returns>
        public static string ConvertLocalFolderPathToIPBasedUNCPath(string localFolderName)
        {
            // Queries Win32_Share for shares whose path equals the folder and returns \\ + this
            // machine's IPv4 address + \ + the first share's name. No matching share gives an
            // empty string, and an exception, including the one for a missing IPv4 address, gives
            // the folder path back.
            try
            {
                string sconvertToUNC = string.Empty;
                ManagementObjectSearcher mos = new ManagementObjectSearcher(
                "SELECT Name FROM Win32_share WHERE path ='" + localFolderName.Replace("\\", "\\\\").Replace("'", "\\'") + "'");
                ManagementObjectCollection moc = mos.Get();

                if (moc.Count != 0)
                {
                    foreach (ManagementObject mo in moc)
                    {
                        string machineAddress = ReturnMachineIP().ToString();
                        sconvertToUNC = mo["Name"] as string;
                        sconvertToUNC = @"\\" + machineAddress + @"\" + sconvertToUNC;
                        return sconvertToUNC;
                    }
                }
                return sconvertToUNC;
            }
            catch (Exception)
            {
                return localFolderName;
            }
        }

        /// <summary>
        /// This function getsIP address of the machine.This is required to make hidden share visible.
        /// Hidden shares are not visible.
        /// </summary>
        /// <returns>String value of IP</returns>
        private static IPAddress ReturnMachineIP()
        {

            // Resolves the local host name and returns the first IPv4 address in the list,
            // throwing ApplicationException when there is none; on a machine with several IPv4
            // addresses, the result depends on the order the resolver returns them in.
            string hostName = Dns.GetHostName();
            IPHostEntry ipEntry = Dns.GetHostEntry(hostName);

            //get host IP addresses
            IPAddress[] addrList = ipEntry.AddressList;

            //get the one which is IP version number 4
            IPAddress serverAddr = null;
            foreach (IPAddress addr in addrList)
            {
                if (addr.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                {
                    serverAddr = addr;
                    break;
                }
            }

            //IPv4 address can not be found
            if (serverAddr == null)
            {
                throw new ApplicationException("You have no IP of Version 4.Server can not run witout it");
            }
            return serverAddr;
        }

        #endregion

        #region "Folder Permissions"
        /// <summary>
        /// Adds full-control allow rules for four accounts in turn, each as a pair: one rule for
        /// the folder itself and one inherit-only rule for its subfolders and files. The ACL is
        /// written after each pair. Each account has its own try, so an exception for one account
        /// is swallowed and the next one is still tried. GetAccessControl runs outside the tries,
        /// so an unreadable folder throws to the caller.
        /// </summary>
        public static void gp_ApplyFolderPermission(DirectoryInfo pdInfo)
        {
            DirectorySecurity dSecurity = pdInfo.GetAccessControl();
            try
            {
                dSecurity.AddAccessRule(new FileSystemAccessRule(System.Environment.MachineName.ToString() + "\\ASPNET", FileSystemRights.FullControl, AccessControlType.Allow));
                dSecurity.AddAccessRule(new FileSystemAccessRule(System.Environment.MachineName.ToString() + "\\ASPNET", FileSystemRights.FullControl, InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow));
                pdInfo.SetAccessControl(dSecurity);
            }
            catch (Exception)
            { }

            try
            {
                dSecurity.AddAccessRule(new FileSystemAccessRule("NETWORK SERVICE", FileSystemRights.FullControl, AccessControlType.Allow));
                dSecurity.AddAccessRule(new FileSystemAccessRule("NETWORK SERVICE", FileSystemRights.FullControl, InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow));
                pdInfo.SetAccessControl(dSecurity);
            }
            catch (Exception)
            { }

            try
            {
                dSecurity.AddAccessRule(new FileSystemAccessRule("IUSR", FileSystemRights.FullControl, AccessControlType.Allow));
                dSecurity.AddAccessRule(new FileSystemAccessRule("IUSR", FileSystemRights.FullControl, InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow));
                pdInfo.SetAccessControl(dSecurity);
            }
            catch (Exception)
            { }

            try
            {
                dSecurity.AddAccessRule(new FileSystemAccessRule("IIS_IUSRS", FileSystemRights.FullControl, AccessControlType.Allow));
                dSecurity.AddAccessRule(new FileSystemAccessRule("IIS_IUSRS", FileSystemRights.FullControl, InheritanceFlags.None, PropagationFlags.InheritOnly, AccessControlType.Allow));
                pdInfo.SetAccessControl(dSecurity);
            }
            catch (Exception)
            { }
        }

        /// <summary>
        /// Following Routine set all permissions for all users to the File
        /// Incomimg parameters-path to the file.                         
        /// Return : void 
        /// </summary>
        /// <param name="pstrFilePathAndName"></param>
        public static void gp_ApplyFolderFilePermission(string pstrFilePathAndName)
        {
            // Grants full control on one file to NETWORK SERVICE and to the machine-local ASPNET,
            // IUSR and IIS_IUSRS accounts. It rereads the file's ACL before each account, so a
            // failure for one account does not carry into the next, and every failure is
            // swallowed.
            FileSecurity oFileSecurity;
            FileSystemAccessRule oDirectoryRule;
            try
            {
                oFileSecurity = null;
                oFileSecurity = File.GetAccessControl(pstrFilePathAndName);

                oDirectoryRule = new FileSystemAccessRule("NETWORK SERVICE", FileSystemRights.FullControl, AccessControlType.Allow);
                oFileSecurity.AddAccessRule(oDirectoryRule);
                File.SetAccessControl(pstrFilePathAndName, oFileSecurity);

            }
            catch (Exception)
            { }

            try
            {
                oFileSecurity = null;
                oFileSecurity = File.GetAccessControl(pstrFilePathAndName);
                Environment.MachineName.ToString();
                oDirectoryRule = new FileSystemAccessRule(System.Environment.MachineName.ToString() + "\\ASPNET", FileSystemRights.FullControl, AccessControlType.Allow);
                oFileSecurity.AddAccessRule(oDirectoryRule);
                File.SetAccessControl(pstrFilePathAndName, oFileSecurity);
            }
            catch (Exception)
            { }

            try
            {
                oFileSecurity = null;
                oFileSecurity = File.GetAccessControl(pstrFilePathAndName);
                Environment.MachineName.ToString();
                oDirectoryRule = new FileSystemAccessRule(System.Environment.MachineName.ToString() + "\\IUSR", FileSystemRights.FullControl, AccessControlType.Allow);
                oFileSecurity.AddAccessRule(oDirectoryRule);
                File.SetAccessControl(pstrFilePathAndName, oFileSecurity);
            }
            catch (Exception)
            { }

            try
            {
                oFileSecurity = null;
                oFileSecurity = File.GetAccessControl(pstrFilePathAndName);
                Environment.MachineName.ToString();
                oDirectoryRule = new FileSystemAccessRule(System.Environment.MachineName.ToString() + "\\IIS_IUSRS", FileSystemRights.FullControl, AccessControlType.Allow);
                oFileSecurity.AddAccessRule(oDirectoryRule);
                File.SetAccessControl(pstrFilePathAndName, oFileSecurity);
            }
            catch (Exception)
            { }
        }

        #endregion
        /// <summary>
        /// Reads ol_client.major_version from the destination: below 2013 it runs the 2013 updates
        /// and then the 2014 updates, otherwise only the 2014 updates. Returns true unless reading
        /// or parsing the version, or one of the update calls, throws.
        /// </summary>
        private Boolean ff_ApplyUpdates()//General changes for MsSQL NET
        {
            try
            {
                //Get the current build number from the database
                string lsSQL = "SELECT major_version FROM ol_client";
                OleDbCommand objCommand = new OleDbCommand() { Connection = cnDestination, CommandText = lsSQL };
                string lnCurrentMajorBuildNum = objCommand.ExecuteScalar().ToString();
                if (int.Parse(lnCurrentMajorBuildNum) < 2013)
                {
                    ff_ApplyUpdates2013();
					ff_ApplyUpdates2014();
				}
                else
                {
					ff_ApplyUpdates2014();
                }

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
        #endregion 

        /// <summary>
        /// Brings a destination to the 2013 schema level. It rebuilds event from event_temp, sets
        /// major_version to 2013, re-licenses one administrator and runs each numbered
        /// minor-version block whose threshold is above the stored minor_version, each recording
        /// its number through fp_UpdateAppVersion. Then, with no version check, it creates
        /// invoice_options from project_bill, reloads system reports, seeds report security,
        /// renames rate privileges, adds new privileges and home rows, and resets minor_version to
        /// 1. A missing script file returns false at once; other exceptions are logged and return
        /// false.
        /// </summary>
        private Boolean ff_ApplyUpdates2013()
        {
            objProgress.progRecords.Maximum = 1;
            objProgress.progTables.Value = 140;
            objProgress.lblTableName.Text = "Applying 2013 Updates..";
            objProgress.txtProg.Text = "Applying 2013 Updates..";
            objProgress.progRecords.Value = 1;
            // The progress form is updated before the try, so a missing objProgress throws to
            // ff_ApplyUpdates.
            System.Windows.Forms.Application.DoEvents();
            OleDbCommand cmd = new OleDbCommand();
            int lnCurrentMinorBuildNum;

            try
            {
                cmd.Connection = cnDestination;

                //Set the Id in Event Temp Table
                cmd.CommandText = "SET IDENTITY_INSERT event_temp ON";
                // IDENTITY_INSERT ON lets the copy supply explicit values for event_temp's
                // identity column, so the copied key values are kept; it is switched OFF again
                // right after, because SQL Server allows it on only one table per session.
                cmd.ExecuteNonQuery();

                //Copy the existing data into the Temp Table. 

                cmd.CommandText = "INSERT INTO event_temp(";
                cmd.CommandText += "[ol_client_id],[create_date],[all_day_event],[event_id],[csi_id],[duration],[end_time],[event_date],[description],[name],[user_ids]";
                cmd.CommandText += ",[start_time],[start_datetime],[submittal_id],[task_id],[modify_date],[project_id],[event_type_id],[end_datetime],[created_by_id],[modified_by_id],[rfi_id],[clc_duration]";
                cmd.CommandText += ",[clc_project_name_full],[clc_user],[clc_project_name],[clc_project_number],[clc_assigned_user],[clc_assigned_contact],[flag_repeating_event],[flag_all_day_event],[flag_progress_done]";
                cmd.CommandText += ",[clc_flag_outlook],[clc_eventstatus],[event_type],[pref_milestone_id],[event_recurrence_id],[progress_done_date],[clc_event_conflict],[csi_description],[sort_order],[comments],[GUIDevent_id]";
                cmd.CommandText += ") SELECT ";
                cmd.CommandText += "[ol_client_id],[create_date],[all_day_event],[event_id],[csi_id],[duration],[end_time],[event_date],[description],[name],[user_ids]";
                cmd.CommandText += ",[start_time],[start_datetime],[submittal_id],[task_id],[modify_date],[project_id],[event_type_id],[end_datetime],[created_by_id],[modified_by_id],[rfi_id],[clc_duration]";
                cmd.CommandText += ",[clc_project_name_full],[clc_user],[clc_project_name],[clc_project_number],[clc_assigned_user],[clc_assigned_contact],[flag_repeating_event],[flag_all_day_event],[flag_progress_done]";
                cmd.CommandText += ",[clc_flag_outlook],[clc_eventstatus],[event_type],[pref_milestone_id],[event_recurrence_id],[progress_done_date],[clc_event_conflict],[csi_description],[sort_order],[comments],[GUIDevent_id]";
                // TABLOCKX with HOLDLOCK takes an exclusive lock on event while it is read, so no
                // other writer changes it during the copy.
                cmd.CommandText += " FROM event WITH (HOLDLOCK TABLOCKX)";

                cmd.ExecuteNonQuery();

                cmd.CommandText = "SET IDENTITY_INSERT event_temp OFF";
                cmd.ExecuteNonQuery();

                //Delete the event Table
                cmd.CommandText = "DROP TABLE event";
                // The old table is dropped only after the copy succeeded, because an exception in
                // the copy jumps to the catch; sp_rename then gives event_temp the name event.
                cmd.ExecuteNonQuery();

                //Rename the event_temp Table to event
                cmd.CommandText = "EXECUTE sp_rename N'dbo.event_temp', N'event', 'OBJECT';";
                cmd.ExecuteNonQuery();

               

                //Update the app version
                cmd.CommandText = "UPDATE ol_client SET  major_version = 2013;";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "SELECT minor_version FROM ol_client";
                // Read once: every gate below compares against this starting value, not against
                // the numbers fp_UpdateAppVersion writes as blocks finish.
                lnCurrentMinorBuildNum = int.Parse(cmd.ExecuteScalar().ToString());                
                
                
                //Fetch Admin User
                String lsAdminUserId = "";                

                // Picks one user whose privilege rows are all allowed, who has no deleted row, and
                // whose highest status and is_licensed are 'Active' and 1. The next two statements
                // make that user the only licensed one. With no matching user, ExecuteScalar
                // returns null and the method ends in its catch.
                cmd.CommandText = "SELECT TOP 1 U.USER_ID FROM user_table U INNER JOIN user_security_privilege USP ON U.user_id = USP.user_id group by ";
                cmd.CommandText +="U.user_id HAVING MIN(ISNULL(is_allowed, 0))=1  AND MAX(ISNULL(is_deleted, 0)) = 0  AND MAX(Status)='Active' And MAX(is_licensed)=1 ";
                                lsAdminUserId = cmd.ExecuteScalar().ToString();

                cmd.CommandText = "UPDATE user_table set is_licensed=0;";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "UPDATE user_table set is_active=1,is_deleted=null,is_licensed=1 where user_id='" + lsAdminUserId + "';";
                cmd.ExecuteNonQuery();


                // Each block runs only when the starting minor version is below its number, and
                // then records that number; for example, a starting value of 220 skips 217 and 218
                // and runs from 223 on.
                if (lnCurrentMinorBuildNum < 217)
                {
                    cmd.CommandText = "UPDATE pref_document_template SET pref_document_type_id = '00000000-0000-0000-0000-000000000000' WHERE pref_document_type_id IS NULL;";
                    cmd.ExecuteNonQuery();
                    fp_UpdateAppVersion(217);
                }

                // Top-level phases with an empty display name are listed first, then given their
                // own name, and fp_UpdateChildren walks each one's subtree to build 'parent:child'
                // names. The list must be read before the UPDATE, because the UPDATE takes those
                // rows out of the filter.
                if (lnCurrentMinorBuildNum < 218)
                {
                    DataTable dtPhase = new DataTable();
                    OleDbDataAdapter objDA = new OleDbDataAdapter();

                    cmd.CommandText = "SELECT phase_name, project_phase_id FROM project_phase WHERE ISNULL(clc_display_phasename, '') = '' AND parent_id IS NULL";
                    objDA.SelectCommand = cmd;

                    objDA.Fill(dtPhase);

                    //Update Parent Record
                    cmd.CommandText = "UPDATE project_phase SET clc_display_phasename = phase_name WHERE ISNULL(clc_display_phasename, '') = '' AND parent_id IS NULL";
                    cmd.ExecuteNonQuery();

                    //Udpate Children Records
                    if (dtPhase != null)
                    {
                        if (dtPhase.Rows.Count > 0)
                        {
                            foreach (DataRow lvDr in dtPhase.Rows)
                            {
                                fp_UpdateChildren(lvDr["project_phase_id"].ToString());
                            }
                        }
                    }
                    fp_UpdateAppVersion(218);
                }

                if (lnCurrentMinorBuildNum < 223)
                {
                    cmd.CommandText = "UPDATE time_expense SET flag_employee_reimbursable  = 0 WHERE flag_employee_reimbursable IS NULL;";
                    cmd.ExecuteNonQuery();
                    fp_UpdateAppVersion(223);
                }

                if (lnCurrentMinorBuildNum < 224)
                {
                    cmd.CommandText = "UPDATE invoice_lineitems SET flag_show_on_invoice  = 1;";
                    cmd.ExecuteNonQuery();
                    fp_UpdateAppVersion(224);
                }

                if (lnCurrentMinorBuildNum < 226)
                {
                    // DATEADD(D, 0, DATEDIFF(D, 0, slip_date)) removes the time part, so a slip
                    // with a time of day becomes midnight of the same day.
                    cmd.CommandText = "UPDATE time_expense SET slip_date=DATEADD(D, 0, DATEDifF(D, 0, slip_date));";
                    cmd.ExecuteNonQuery();
                    fp_UpdateAppVersion(226);
                }

                if (lnCurrentMinorBuildNum < 246)
                {
                    // Fills NULL billing settings in project_bill with fixed defaults and keeps
                    // existing values.
                    cmd.CommandText = "UPDATE project_bill SET invoice_summarize_by = 0 WHERE invoice_summarize_by IS NULL";
                    cmd.ExecuteNonQuery();

                    cmd.CommandText = "UPDATE project_bill SET flag_invoice_time = 1 WHERE flag_invoice_time IS NULL";
                    cmd.ExecuteNonQuery();

                    cmd.CommandText = "UPDATE project_bill SET invoice_time_method = 0 WHERE invoice_time_method IS NULL";
                    cmd.ExecuteNonQuery();

                    cmd.CommandText = "UPDATE project_bill SET flag_invoice_time_showhrs = 1 WHERE flag_invoice_time_showhrs IS NULL";
                    cmd.ExecuteNonQuery();

                    cmd.CommandText = "UPDATE project_bill SET flag_invoice_time_showrate = 1 WHERE flag_invoice_time_showrate IS NULL";
                    cmd.ExecuteNonQuery();

                    cmd.CommandText = "UPDATE project_bill SET flag_invoice_exp = 1 WHERE flag_invoice_exp IS NULL";
                    cmd.ExecuteNonQuery();

                    cmd.CommandText = "UPDATE project_bill SET invoice_exp_method = 0 WHERE invoice_exp_method IS NULL";
                    cmd.ExecuteNonQuery();

                    cmd.CommandText = "UPDATE project_bill SET flag_invoice_exp_qtyrate = 0 WHERE flag_invoice_exp_qtyrate IS NULL";
                    cmd.ExecuteNonQuery();

                    cmd.CommandText = "UPDATE project_bill SET invoice_balance_due = 1 WHERE invoice_balance_due IS NULL";
                    cmd.ExecuteNonQuery();

                    cmd.CommandText = "UPDATE project_bill SET invoice_method = 'Hourly Rate' WHERE invoice_method IS NULL";
                    cmd.ExecuteNonQuery();

                    fp_UpdateAppVersion(246);
                }

                // Script-based blocks read a .sql file from the Script folder under the
                // application start-up path, run it to create the procedure, then call the
                // procedure with a 600-second timeout. A missing file writes to Errfile and
                // returns false at once, so this block and all later ones are not applied and
                // minor_version stays at the last recorded number.
                if (lnCurrentMinorBuildNum < 248)
                {
                    //Create SP_INVOICE_SORT_ORDER Stored procedure
                    if (!System.IO.File.Exists(System.Windows.Forms.Application.StartupPath + "\\Script\\SP_INVOICE_SORT_ORDER.sql"))
                    {
                        Errfile.WriteLine("Error in ff_ApplyUpdates2013: Update 248, File not found: " + System.Windows.Forms.Application.StartupPath + "\\Script\\SP_INVOICE_SORT_ORDER.sql");
                        return false;
                    }

                    cmd.Connection = cnDestination;
                    cmd.CommandText = gf_ReadTextStreams(System.Windows.Forms.Application.StartupPath + "\\Script\\SP_INVOICE_SORT_ORDER.sql");

                    try
                    {
                        cmd.ExecuteNonQuery();

                        // CommandType stays StoredProcedure after this block; the 256 and 276
                        // blocks set it back to Text before running text.
                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.CommandTimeout = 600;
                        cmd.CommandText = "SETINVSORT";
                        cmd.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        // A failure in the script or the procedure is logged, and the block's
                        // number is still recorded.
                        Errfile.WriteLine("Error in ff_ApplyUpdates2013 - Update 248: Cause: " + ex.InnerException.ToString());
                    }

                    fp_UpdateAppVersion(248);
                }

                if (lnCurrentMinorBuildNum < 256)
                {
                    cmd.Connection = cnDestination;
                    cmd.CommandType = CommandType.Text;
                    // Removes single quotes from project names; '''' in SQL is one quote
                    // character.
                    cmd.CommandText = "UPDATE project SET project_name = REPLACE(project_name, '''', '');";
                    cmd.ExecuteNonQuery();
                    fp_UpdateAppVersion(256);
                }

                if (lnCurrentMinorBuildNum < 274)
                {
                    //Create SP_SETTASKSORT Stored procedure 
                    if (!System.IO.File.Exists(System.Windows.Forms.Application.StartupPath + "\\Script\\SP_SETTASKSORT.sql"))
                    {
                        Errfile.WriteLine("Error in ff_ApplyUpdates2013: Update 248, File not found: " + System.Windows.Forms.Application.StartupPath + "\\Script\\SP_SETTASKSORT.sql");
                        return false;
                    }

                    cmd.Connection = cnDestination;
                    cmd.CommandText = gf_ReadTextStreams(System.Windows.Forms.Application.StartupPath + "\\Script\\SP_SETTASKSORT.sql");

                    try
                    {
                        cmd.ExecuteNonQuery();

                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.CommandTimeout = 600;
                        cmd.CommandText = "SETTASKSORT";
                        cmd.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        Errfile.WriteLine("Error in ff_ApplyUpdates2013: Update 274, Cause: " + ex.InnerException.ToString());
                    }

                    fp_UpdateAppVersion(274);
                }

                if (lnCurrentMinorBuildNum < 276)
                {
                    //Correct Task Sort For Task Less Than 100
                    if (!System.IO.File.Exists(System.Windows.Forms.Application.StartupPath + "\\Script\\SP_CORRECTTASKSORT.sql"))
                    {
                        Errfile.WriteLine("Error in ff_ApplyUpdates2013: Update 248, File not found: " + System.Windows.Forms.Application.StartupPath + "\\Script\\SP_CORRECTTASKSORT.sql");
                        return false;
                    }

                    // CommandType is set to Text first, because the previous block may have left
                    // it as StoredProcedure.
                    cmd.Connection = cnDestination;
                    cmd.CommandType = CommandType.Text;
                    cmd.CommandText = gf_ReadTextStreams(System.Windows.Forms.Application.StartupPath + "\\Script\\SP_CORRECTTASKSORT.sql");

                    try
                    {
                        cmd.ExecuteNonQuery();

                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.CommandTimeout = 600;
                        cmd.CommandText = "SP_CORRECTTASKSORT";
                        cmd.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        Errfile.WriteLine("Error in ff_ApplyUpdates2013: Update 276, Cause: " + ex.InnerException.ToString());
                    }

                    fp_UpdateAppVersion(276);
                }


                if (lnCurrentMinorBuildNum < 277)
                {
                    int iTotalRecords;
                    DataRowCollection drcReport;
                    DataRowCollection drcSuers;
                    Guid gs_GUID;
                    string lsReportId = "";

                    cmd.Connection = cnDestination;
                    cmd.CommandType = CommandType.Text;

                    //An issue found in the copy utilty which was deleting the custom report
                    cmd.CommandText = "DELETE FROM user_security_report WHERE report_id NOT IN (SELECT report_id from report) OR report_id >= '00000099-0000-0000-0000-000000000000'; ";
                    // Report security rows that point at missing reports, or whose report_id
                    // compares at or above the listed GUID, are removed before new ones are
                    // seeded.
                    cmd.ExecuteNonQuery();

                    //Delete record into user_security_report which is missing ol_client_id
                    cmd.CommandText = "DELETE FROM user_security_report WHERE ol_client_id IS NULL; ";
                    cmd.ExecuteNonQuery();

                    cmd.CommandText = "DELETE FROM Security_Group_Report WHERE report_id NOT IN (SELECT report_id FROM report)  OR report_id >= '00000099-0000-0000-0000-000000000000'; ";
                    cmd.ExecuteNonQuery();

                    // Seeding happens only when no security group holds any of the three listed
                    // reports, so existing grants are not duplicated.
                    cmd.CommandText = "SELECT COUNT(*) FROM security_group_report WHERE report_id IN('00000099-0000-0000-0000-000000000000',   '00000100-0000-0000-0000-000000000000', '00000101-0000-0000-0000-000000000000');";
                    iTotalRecords = int.Parse(cmd.ExecuteScalar().ToString());

                    //Added the code for pdf 2014 version Custom Report copy from 2013 version
                    drcReport = gf_GetDataRows("SELECT report_id FROM report where report_id IN ('00000099-0000-0000-0000-000000000000',   '00000100-0000-0000-0000-000000000000', '00000101-0000-0000-0000-000000000000') ORDER BY report_id ;");
                    lsReportId = "";

                    // Inserts one allowed security_group_report row per security group and per
                    // listed report, so 4 groups and 3 reports give 12 rows; iTotalRecords is
                    // reused as the group index.
                    if (iTotalRecords == 0)
                    {

                        // Add Missing Data 
                        drcSuers = gf_GetDataRows("SELECT * FROM security_group;");

                        //Insert the missing records of each security group for every custom report.
                        for (iTotalRecords = 0; iTotalRecords < drcSuers.Count; iTotalRecords++)
                        {
                            for (int i = 0; i < drcReport.Count; i++)
                            {
                                if (drcReport != null)
                                {
                                    if (drcReport.Count > 0)
                                    {
                                        if (drcReport[i]["report_id"] != null && drcReport[i]["report_id"].ToString() != "")
                                        {
                                            lsReportId = drcReport[i]["report_id"].ToString();
                                        }
                                        else
                                        {
                                            gs_GUID = Guid.Empty;
                                            lsReportId = gs_GUID.ToString();
                                        }
                                    }
                                }

                                cmd.CommandText = "INSERT INTO security_group_report (security_group_report_id, report_id, security_group_id, is_allowed, ol_client_id) ";
                                cmd.CommandText += " VALUES ('" + Guid.NewGuid().ToString() + "',";
                                cmd.CommandText += "'" + lsReportId + "',";
                                cmd.CommandText += "'" + drcSuers[iTotalRecords]["security_group_id"].ToString() + "',";
                                cmd.CommandText += "1,";
                                cmd.CommandText += "1);";
                                cmd.ExecuteNonQuery();
                            }
                        }                    
                    }


                    cmd.CommandText = "SELECT COUNT(*) FROM user_security_report WHERE report_id IN('00000099-0000-0000-0000-000000000000',   '00000100-0000-0000-0000-000000000000', '00000101-0000-0000-0000-000000000000');";
                    iTotalRecords = int.Parse(cmd.ExecuteScalar().ToString());
                    // User rows: one allowed user_security_report row per user and report, with
                    // is_custom NULL; a user row with an empty id falls back to g_AdminUser.
                    if (iTotalRecords == 0)
                    {
                        // Add Missing Data 
                        String lsUserID = string.Empty;
                        drcSuers = gf_GetDataRows("SELECT user_id FROM user_table ORDER BY user_id;");

                        for (int i = 0; i < drcSuers.Count; i++)
                        {
                            if (drcSuers[i]["user_id"] != null && drcSuers[i]["user_id"].ToString() != "")
                            {
                                lsUserID = drcSuers[i]["user_id"].ToString();
                            }
                            else
                            {
                                lsUserID = g_AdminUser;
                            }

                            //Insert the missing records of each user for every custom report.
                            for (int j = 0; j < drcReport.Count; j++)
                            {
                                if (drcReport != null)
                                {
                                    if (drcReport.Count > 0)
                                    {
                                        if (drcReport[j]["report_id"] != null && drcReport[j]["report_id"].ToString() != "")
                                            lsReportId = drcReport[j]["report_id"].ToString();
                                        else
                                        {
                                            gs_GUID = Guid.Empty;
                                            lsReportId = gs_GUID.ToString();
                                        }
                                    }
                                }

                                cmd.CommandText = "INSERT INTO user_security_report (users_security_report_id, report_id, user_id, is_allowed, ol_client_id, is_custom) ";
                                cmd.CommandText += " VALUES ('" + Guid.NewGuid().ToString() + "',";
                                cmd.CommandText += "'" + lsReportId + "',";
                                cmd.CommandText += "'" + lsUserID + "',";
                                cmd.CommandText += "1,";
                                cmd.CommandText += "1,";
                                cmd.CommandText += "NULL);";
                                cmd.ExecuteNonQuery();
                            }
                        }
                    }


                    // Copies each project's invoice title onto its invoices; the 288 block repeats
                    // this statement.
                    cmd.CommandText = "UPDATE invoice SET INVOICE_TITLE = PB.INVOICE_TITLE FROM project_bill PB INNER JOIN invoice I ON PB.project_id = I.project_id";
                    cmd.ExecuteNonQuery();

                    fp_UpdateAppVersion(277);
                }

                if (lnCurrentMinorBuildNum < 288)
                {
                    cmd.Connection = cnDestination;
                    cmd.CommandText = "UPDATE invoice SET INVOICE_TITLE = PB.INVOICE_TITLE FROM project_bill PB INNER JOIN invoice I ON PB.project_id = I.project_id";
                    cmd.ExecuteNonQuery();

                    //Required hours default to zero
                    cmd.Connection = cnDestination;
                    // Sets every NULL among the seven req_hours columns to 0.
                    cmd.CommandText = "UPDATE user_hr SET req_hours1 = ISNULL( req_hours1,0), req_hours2 = ISNULL(req_hours2,0), ";
                    cmd.CommandText += "req_hours3 = ISNULL(req_hours3,0), req_hours4 = ISNULL(req_hours4,0), req_hours5 = ISNULL(req_hours5,0), req_hours6 = ISNULL(req_hours6,0), req_hours7 = ISNULL(req_hours7,0);";
                    cmd.ExecuteNonQuery();

                    fp_UpdateAppVersion(288);
                }

                //Create the invoice options of every invoice from the billing settings of its project
                DataTable dtProjectBill = new DataTable();
                DataTable dtInvoiceOptions = new DataTable();
                OleDbDataAdapter objDAOptions = new OleDbDataAdapter();
                int lnCounter = 0;

                cmd.Connection = cnDestination;
                // One row per invoice, joined to its project's billing settings; an invoice whose
                // project has no project_bill row gets no options row.
                cmd.CommandText = "SELECT I.invoice_id, PB.* FROM project_bill PB INNER JOIN invoice I on PB.project_id = I.project_id";
                objDAOptions.SelectCommand = cmd;
                objDAOptions.Fill(dtProjectBill);

                // WHERE 1=2 loads only the invoice_options schema, and the command builder
                // attached here generates the INSERT used by Update.
                cmd.CommandText = "SELECT * FROM invoice_options WHERE 1=2";
                objDAOptions.SelectCommand = cmd;
                OleDbCommandBuilder objOptionsBuilder = new OleDbCommandBuilder(objDAOptions);
                objDAOptions.Fill(dtInvoiceOptions);

                // Columns copied by name from the joined project_bill row; each must exist both in
                // the query result and in invoice_options, or the assignment throws and ends the
                // method through the catch.
                string[] lsOptionColumns = { "invoice_id", "project_id", "ol_client_id", "charge_status", "flag_compound_interest", "interest_rate",
                    "interest_terms", "last_invoice_amount", "last_invoice_date", "last_invoice_no", "payment_terms", "previous_balance",
                    "project_balance_adjustment", "invoice_method", "flag_cap", "hourly_cap_amount", "adjustment_type", "adjustment_by",
                    "adjustment_amount", "adjustment_apply_to", "adjustment_description", "expense_markup_by", "expense_markup_amount",
                    "show_optional_report", "flag_include_statement", "flag_show_retainer", "invoice_report", "invoice_message", "invoice_title",
                    "flag_invoice_msg_top", "tax_rate1", "tax_rate2", "unit_cost_size", "unit_cost_rate", "unit_cost_units", "tax_method",
                    "tax_rate_time", "tax_rate_exp", "flag_invoice_time", "flag_invoice_time_showrate", "flag_invoice_exp",
                    "flag_invoice_time_showhrs", "invoice_time_method", "invoice_exp_method", "invoice_summarize_by", "flag_invoice_exp_qtyrate",
                    "flag_show_fee_calc", "invoice_balance_due", "dsedpe_rate", "dsedpe_type", "poc_value", "poc_percent", "poc_fees_clc",
                    "invoice_output" };

                objProgress.lblTableName.Text = "Upgrading Table invoice_options..";
                objProgress.Show();
                objProgress.progRecords.Maximum = dtProjectBill.Rows.Count + 1;

                foreach (DataRow drBill in dtProjectBill.Rows)
                {
                    // Each options row gets a new GUID and is inserted by itself, with
                    // AcceptChanges so the next Update sends only the next row.
                    DataRow drOptions = dtInvoiceOptions.NewRow();
                    drOptions["invoice_options_id"] = Guid.NewGuid();
                    foreach (string lsColumn in lsOptionColumns)
                    {
                        drOptions[lsColumn] = drBill[lsColumn];
                    }
                    dtInvoiceOptions.Rows.Add(drOptions);
                    objDAOptions.Update(dtInvoiceOptions);
                    dtInvoiceOptions.AcceptChanges();

                    lnCounter++;
                    objProgress.txtProg.Text = lnCounter.ToString() + "/" + dtProjectBill.Rows.Count;
                    objProgress.progTables.Value = 100;
                    objProgress.progRecords.Value = lnCounter;
                    System.Windows.Forms.Application.DoEvents();
                }

                //Reload the system reports from the master database
                cmd.Connection = cnDestination;
                cmd.CommandType = CommandType.Text;
                // System reports other than IsCustom 3 are deleted and reloaded from the master
                // database.
                cmd.CommandText = "DELETE FROM [report] WHERE [flag_system]=1 AND ISNULL([IsCustom], 0) <> 3;";
                cmd.ExecuteNonQuery();
                LoadMasterDBSettings("report");

                cmd.CommandText = "DELETE FROM user_security_report WHERE ol_client_id IS NULL; ";
                cmd.ExecuteNonQuery();

                // Nine report ids that get the same group and user seeding as the three above,
                // again only when no row for any of them exists yet.
                string lsNewReportIds = "'00000102-0000-0000-0000-000000000000', '00000103-0000-0000-0000-000000000000', '00000104-0000-0000-0000-000000000000', "
                    + "'00000105-0000-0000-0000-000000000000', '00000112-0000-0000-0000-000000000000', '00000113-0000-0000-0000-000000000000', "
                    + "'00000114-0000-0000-0000-000000000000', '00000115-0000-0000-0000-000000000000', '00000116-0000-0000-0000-000000000000'";

                cmd.CommandText = "SELECT COUNT(*) FROM security_group_report WHERE report_id IN(" + lsNewReportIds + ");";
                int lnNewReportCount = int.Parse(cmd.ExecuteScalar().ToString());

                DataRowCollection drcNewReports = gf_GetDataRows("SELECT report_id FROM report where report_id IN (" + lsNewReportIds + ") ORDER BY report_id ;");
                string lsNewReportId = "";

                if (lnNewReportCount == 0)
                {
                    // Add Missing Data 
                    DataRowCollection drcGroups = gf_GetDataRows("SELECT * FROM security_group;");

                    for (int i = 0; i < drcGroups.Count; i++)
                    {
                        for (int j = 0; j < drcNewReports.Count; j++)
                        {
                            if (drcNewReports != null && drcNewReports.Count > 0)
                            {
                                if (drcNewReports[j]["report_id"] != null && drcNewReports[j]["report_id"].ToString() != "")
                                    lsNewReportId = drcNewReports[j]["report_id"].ToString();
                                else
                                    lsNewReportId = Guid.Empty.ToString();
                            }

                            cmd.CommandText = "INSERT INTO security_group_report (security_group_report_id, report_id, security_group_id, is_allowed, ol_client_id) ";
                            cmd.CommandText += " VALUES ('" + Guid.NewGuid().ToString() + "',";
                            cmd.CommandText += "'" + lsNewReportId + "',";
                            cmd.CommandText += "'" + drcGroups[i]["security_group_id"].ToString() + "',";
                            cmd.CommandText += "1,";
                            cmd.CommandText += "1);";
                            cmd.ExecuteNonQuery();
                        }
                    }
                }

                cmd.CommandText = "SELECT COUNT(*) FROM user_security_report WHERE report_id IN(" + lsNewReportIds + ");";
                lnNewReportCount = int.Parse(cmd.ExecuteScalar().ToString());
                if (lnNewReportCount == 0)
                {
                    // Add Missing Data 
                    String lsNewUserID = string.Empty;
                    DataRowCollection drcUsers = gf_GetDataRows("SELECT user_id FROM user_table ORDER BY user_id;");

                    for (int i = 0; i < drcUsers.Count; i++)
                    {
                        if (drcUsers[i]["user_id"] != null && drcUsers[i]["user_id"].ToString() != "")
                            lsNewUserID = drcUsers[i]["user_id"].ToString();
                        else
                            lsNewUserID = g_AdminUser;

                        for (int j = 0; j < drcNewReports.Count; j++)
                        {
                            if (drcNewReports != null && drcNewReports.Count > 0)
                            {
                                if (drcNewReports[j]["report_id"] != null && drcNewReports[j]["report_id"].ToString() != "")
                                    lsNewReportId = drcNewReports[j]["report_id"].ToString();
                                else
                                    lsNewReportId = Guid.Empty.ToString();
                            }

                            cmd.CommandText = "INSERT INTO user_security_report (users_security_report_id, report_id, user_id, is_allowed, ol_client_id, is_custom) ";
                            cmd.CommandText += " VALUES ('" + Guid.NewGuid().ToString() + "',";
                            cmd.CommandText += "'" + lsNewReportId + "',";
                            cmd.CommandText += "'" + lsNewUserID + "',";
                            cmd.CommandText += "1,";
                            cmd.CommandText += "1,";
                            cmd.CommandText += "NULL);";
                            cmd.ExecuteNonQuery();
                        }
                    }
                }

                // Renames the old rate privileges to their time-slip names; fp_AddNewSecurities
                // looks them up by the new names, so this must run first.
                cmd.CommandText = "UPDATE security_privilege SET name ='Edit Time Slip(s) Bill Rate', code='edit_time_rate' where code='edit_rate'";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "UPDATE security_privilege SET name ='Edit Time Slip(s) Cost Rate', code='edit_time_cost' where code='edit_cost'";
                cmd.ExecuteNonQuery();

                // In C#, '\\Templates2012' is a single backslash, so SQL appends '\Templates2012'
                // unless the path already ends with 'Templates2012'.
                cmd.CommandText = "UPDATE preferences SET doc_storage_path_win=doc_storage_path_win + '\\Templates2012' WHERE doc_storage_path_win NOT LIKE '%Templates2012'";
                cmd.ExecuteNonQuery();

                // Adds the new expense and reimbursement privileges, then home rows for any user
                // and master item pair that is still missing.
                fp_AddNewSecurities();
                fp_AddHomeSettings();

                // Resetting minor_version to 1 means that ff_ApplyUpdates2014, which runs next,
                // reads 1 and enters every one of its minor-version blocks.
                fp_UpdateAppVersion(1);
                return true;
            }
            catch (Exception ex)
            {
                Errfile.WriteLine("Error in ff_ApplyUpdates2013: Cause: " + ex.InnerException.ToString());
                return false;
            }
        }

        /// <summary>
        /// Writes pUpdateBuild into minor_version of the ol_client row whose id comes back first
        /// from SELECT id; with several rows, only that one changes. The new value matters the next
        /// time minor_version is read, not for gates already evaluated.
        /// </summary>
        private void fp_UpdateAppVersion(int pUpdateBuild)
        {
            OleDbCommand cmd = new OleDbCommand();

            string sSQL=string.Empty,sqlGetAppId=string.Empty;
            cmd.Connection = cnDestination;
            cmd.CommandText = "SELECT id FROM ol_client;";
            sqlGetAppId = cmd.ExecuteScalar().ToString();

            //Updates the current build.
            sSQL = "UPDATE ol_client ";
            sSQL = sSQL + "SET minor_version = " + pUpdateBuild.ToString();
            sSQL = sSQL + " WHERE id = '" + sqlGetAppId.ToString() + "';";

            cmd.CommandText = sSQL; 
            cmd.ExecuteNonQuery();
        }
        /// <summary>
        /// Returns the whole file as one string. The FileStream opens before the try, so a missing
        /// or locked file throws to the caller, while a read error after opening is swallowed and
        /// gives an empty string; the callers check File.Exists first.
        /// </summary>
        string gf_ReadTextStreams(string pFilePath)
        {
            //Declaring objects
            FileStream loFileStream = new FileStream(pFilePath, FileMode.Open, FileAccess.Read);
            StreamReader loStreamReader = new StreamReader(loFileStream);
            string lsReadTextStreams = "";

            try
            {
                //Moves the read position at the start of the file so'll be able to read all the lines from it
                loStreamReader.BaseStream.Seek(0, System.IO.SeekOrigin.Begin);

                lsReadTextStreams = loStreamReader.ReadToEnd();                
            }
            catch (Exception )
            {
            }
            finally
            {
                loStreamReader.Close();
                loFileStream.Close();
            }
            return lsReadTextStreams;
        }

        /// <summary>
        /// Fills a table from SQL on cnDestination and returns its rows, or null when there are
        /// none; query errors are not caught here.
        /// </summary>
        public DataRowCollection gf_GetDataRows(string SQL)
        {
            OleDbDataAdapter objDataAdapter = new OleDbDataAdapter();
            OleDbCommand cmdCommand = new OleDbCommand();
            cmdCommand.Connection = cnDestination;
            cmdCommand.CommandText = SQL;
            objDataAdapter.SelectCommand = cmdCommand;
            DataTable objDataTable = new DataTable();
            objDataAdapter.Fill(objDataTable);
            if (objDataTable != null && objDataTable.Rows.Count > 0)
                return objDataTable.Rows;
            else
                return null;
        }

        /// <summary>
        /// Recursive function used update the display phase name led by parent
        /// </summary>
        private void fp_UpdateChildren(string pParentId)
        {
            // For one parent, lists the children whose display name is empty, sets every child's
            // display name to the parent's display name + ':' + its own phase_name, then recurses
            // into the listed children. The update must come before the recursion, because each
            // child's new name is the parent value its own children read. Example: Design,
            // Schematic, Review gives 'Design:Schematic' and 'Design:Schematic:Review'. An error
            // is swallowed and stops that branch only.
            OleDbDataAdapter objDA = new OleDbDataAdapter();
            OleDbCommand lvCmd = new OleDbCommand();
            DataTable lvDT = new DataTable();

            try
            {
                String lsSql;

                lsSql = "SELECT phase_name, project_phase_id FROM project_phase WHERE ISNULL(clc_display_phasename, '') = '' AND parent_id ='" + pParentId + "'";
                lvCmd.Connection = cnDestination;
                lvCmd.CommandText = lsSql;
                objDA.SelectCommand = lvCmd;
                objDA.Fill(lvDT);

                lsSql = @"UPDATE pp1 SET pp1.clc_display_phasename = pp2.clc_display_phasename + ':' + pp1.phase_name FROM project_phase PP1 INNER JOIN project_phase PP2 ";
                lsSql += "ON pp1.parent_id=pp2.project_phase_id WHERE pp1.parent_id ='" + pParentId + "'";

                lvCmd.CommandText = lsSql;
                lvCmd.ExecuteNonQuery();

                if (lvDT != null)
                {
                    if (lvDT.Rows.Count > 0)
                    {
                        foreach (DataRow lvDr in lvDT.Rows)
                        {
                            fp_UpdateChildren(lvDr["project_phase_id"].ToString());
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// This method loads the master database settings.
        /// </summary>
        /// <param name="sTableName">TableName to Sync</param>
        /// <param name="whereClause">WhereClause if any</param>
        private void LoadMasterDBSettings(string sTableName, string whereClause="")
        {
            // Opens the Jet database Script\MasterDB.cdb under the start-up path and reads every
            // row of sTableName, plus any whereClause. Each row's values are added to an empty
            // destination table by position through ItemArray, so the master table's column order
            // must match the destination's. One Update inserts them all. Any exception, including
            // a duplicate key, is stored in a local and not reported, so the caller cannot see a
            // failure.
            Exception mobjException;
            try
            {
                OleDbDataAdapter objDataAdapter = new OleDbDataAdapter();
                OleDbCommand MyCommand = new OleDbCommand();
                MyCommand.Connection = cnDestination; ;

                // Connection string for the master database
                string strFilePath = System.Windows.Forms.Application.StartupPath;
                strFilePath = strFilePath + "\\Script\\MasterDB.cdb";
                string MyConnString = "";
                MyConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + strFilePath;
                OleDbConnection myOLEDBConnection = new OleDbConnection(MyConnString);

                //Open the connection
                myOLEDBConnection.Open();

                //Define a Query
                string TSQL = "";
                // whereClause is appended as written, so when given it must start with WHERE.
                TSQL = "SELECT * FROM " + sTableName + " "+whereClause+";";

                //pase the connection string for the SQLComand Object

                DataTable dtSource = new DataTable();
                MyCommand.Connection = myOLEDBConnection;
                MyCommand.CommandText = TSQL;
                objDataAdapter.SelectCommand = MyCommand;
                objDataAdapter.Fill(dtSource);

                TSQL = "SELECT * FROM " + sTableName + " WHERE 1=2;";
                DataSet dsDestination = new DataSet();
                OleDbDataAdapter objDataAdapterDestination = new OleDbDataAdapter(TSQL, cnDestination);
                OleDbCommandBuilder objCommandBuilder = new OleDbCommandBuilder(objDataAdapterDestination);
                MyCommand.Connection = cnDestination;
                objDataAdapterDestination.Fill(dsDestination, sTableName);

                //Copy the data from the source table to destination table
                for (int lnIndex = 0; lnIndex < dtSource.Rows.Count; lnIndex++)
                {
                    DataRow drDestination = dsDestination.Tables[sTableName].NewRow();
                    drDestination.BeginEdit();
                    drDestination = dtSource.Rows[lnIndex];
                    drDestination.EndEdit();
                    dsDestination.Tables[sTableName].Rows.Add(drDestination.ItemArray);
                }

                try
                {
                    //Update the dataset destination table
                    objDataAdapterDestination.Update(dsDestination, sTableName);
                    dsDestination.Tables[sTableName].AcceptChanges();
                }
                catch (Exception e)
                {
                    mobjException = e;
                }

                //Clean up!
                dsDestination.Dispose();

                MyCommand.Dispose();
                myOLEDBConnection.Close();
                objDataAdapterDestination.Dispose();
            }
            catch (Exception e)
            {
                mobjException = e;
            }
        }

        /// <summary>
        /// Adds three expense and charge privileges, then copies each user's is_allowed from the
        /// time-slip bill and cost rate privileges onto the matching new expense privileges and
        /// marks them custom, and finally adds two reimbursement privileges. The copy must follow
        /// the inserts, because its target rows are the user_security_privilege rows that
        /// fp_AddSecurityIntegrity has just created. Returns false on the first exception, and any
        /// privileges after it are not added.
        /// </summary>
        private Boolean fp_AddNewSecurities()
        {
            try
            {
                fp_AddSecurityIntegrity("Edit Slip(s) Charge Status", "edit_charge_status");
                fp_AddSecurityIntegrity("Edit Expense Slip(s) Bill Rate", "edit_expense_rate");
                fp_AddSecurityIntegrity("Edit Expense Slip(s) Cost Rate", "edit_expense_cost");

                OleDbCommand lvCmd = new OleDbCommand();
                lvCmd.Connection = cnDestination;

                // Example: a user allowed 'Edit Time Slip(s) Bill Rate' gets is_allowed 1 on 'Edit
                // Expense Slip(s) Bill Rate', and a user denied it gets 0.
                lvCmd.CommandText = "UPDATE user_security_privilege SET is_allowed = TBL.is_allowed, is_custom = 1 "
                    + "FROM (SELECT is_allowed, user_id FROM user_security_privilege USP INNER JOIN security_privilege SP ON USP.security_privilege_id = SP.security_privilege_id "
                    + "WHERE name ='Edit Time Slip(s) Bill Rate') TBL INNER JOIN user_security_privilege ON user_security_privilege.user_id = TBL.user_id "
                    + "WHERE user_security_privilege.security_privilege_id = (SELECT security_privilege_id FROM security_privilege WHERE name ='Edit Expense Slip(s) Bill Rate')";
                lvCmd.ExecuteNonQuery();

                lvCmd.CommandText = "UPDATE user_security_privilege SET is_allowed = TBL.is_allowed, is_custom = 1 "
                    + "FROM (SELECT is_allowed, user_id FROM user_security_privilege USP INNER JOIN security_privilege SP ON USP.security_privilege_id = SP.security_privilege_id "
                    + "WHERE name ='Edit Time Slip(s) Cost Rate') TBL INNER JOIN user_security_privilege ON user_security_privilege.user_id = TBL.user_id "
                    + "WHERE user_security_privilege.security_privilege_id = (SELECT security_privilege_id FROM security_privilege WHERE name ='Edit Expense Slip(s) Cost Rate')";
                lvCmd.ExecuteNonQuery();

                fp_AddSecurityIntegrity("Mark Slip(s) as Emp Reimb After Approval/Billed", "mark_reimbursable_after_AB");
                fp_AddSecurityIntegrity("Mark Slip(s) as Emp Paid Out After Approval/Billed", "mark_paid_out_after_AB");

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        // Function will add the securities in the security_privilege_category table.
        private Boolean fp_AddSecurityIntegrity(string pName, string pCode)
        {
            // Inserts one security_privilege row under the fixed category id in the statement,
            // then grants it to every security group and to every user. The INSERTs give no column
            // list, so the values must follow each table's column order. There is no check for an
            // existing privilege with the same code, so each call adds a new one. Exceptions are
            // not caught here and pass up to fp_AddNewSecurities.
            string sSql;
            DataTable dt = new DataTable();
            OleDbCommand lvCmd = new OleDbCommand();
            OleDbDataAdapter objDA = new OleDbDataAdapter("SELECT security_group_id FROM [security_group]", cnDestination);
            objDA.Fill(dt);

            lvCmd.Connection = cnDestination;

            String gvSecpId = System.Guid.NewGuid().ToString();
            sSql = "INSERT INTO security_privilege VALUES ('" + gvSecpId + "', '0000000A-0000-0000-0000-000000000000', '" + pName + "', '" + pCode + "');";
            lvCmd.CommandText = sSql;
            lvCmd.ExecuteNonQuery();

            foreach (DataRow lvDr in dt.Rows)
            {
                sSql = "INSERT INTO security_group_privilege VALUES ('" + System.Guid.NewGuid().ToString() + "', '" + lvDr["security_group_id"].ToString() + "', ";
                sSql += "'" + gvSecpId + "', '1', 1);";
                lvCmd.CommandText = sSql;
                lvCmd.ExecuteNonQuery();
            }

            dt = new DataTable();
            // The same adapter is reused with new SQL to list the users.
            objDA.SelectCommand.CommandText = "SELECT user_id FROM user_table";
            objDA.Fill(dt);

            foreach (DataRow lvDr in dt.Rows)
            {
                sSql = "INSERT INTO user_security_privilege VALUES ('" + System.Guid.NewGuid().ToString() + "', '" + gvSecpId + "', ";
                sSql += "1, '" + lvDr["user_id"].ToString() + "', 1, null);";
                lvCmd.CommandText = sSql;
                lvCmd.ExecuteNonQuery();
            }
            return true;
        }

        // Adds the Home Settings into the home table.
        private Boolean fp_AddHomeSettings()
        {
            // For every pairing of user and home_master entry, counts the existing home rows and
            // inserts one only when the count is 0, so it can follow fp_InsertHomeRecords without
            // adding duplicates. flag_system is 1 when the upper-cased form name is in lvDef and 0
            // otherwise. The name goes in as the ? parameter, which is cleared after each insert
            // so the next command has exactly one.
            string sSql;
            DataTable dtUsers = new DataTable();
            DataTable dtMaster = new DataTable();
            OleDbDataAdapter objDA = new OleDbDataAdapter("", cnDestination);

            try
            {
                sSql = "SELECT User_id FROM User_table";
                objDA.SelectCommand.CommandText = sSql;
                objDA.Fill(dtUsers);

                sSql = "SELECT * FROM home_master";
                objDA.SelectCommand.CommandText = sSql;
                objDA.Fill(dtMaster);

                OleDbCommand lvCmd = cnDestination.CreateCommand();
                int iTotalRecords = 0;

                List<String> lvDef = new List<string>() { "NEWS", "TIMEEXPENSE", "APPOINTMENTS", "TODO", "INVOICING", "PROFITABILITY" };

                foreach (DataRow dr in dtUsers.Rows)
                {
                    foreach (DataRow drMast in dtMaster.Rows)
                    {
                        lvCmd.CommandText = "SELECT isnull(count(*),0) from home where user_id='" + dr["User_id"].ToString() + "' AND home_master_id='" + drMast["home_master_id"].ToString() + "'";
                        iTotalRecords = int.Parse(lvCmd.ExecuteScalar().ToString());
                        if (iTotalRecords == 0)
                        {
                            lvCmd.CommandText = "INSERT INTO home(home_id, home_name, home_master_id, user_id, flag_system, ol_client_id)" + "VALUES(newid(), ?, '" + drMast["home_master_id"].ToString() + "', '" + dr["User_id"].ToString() + "', ";
                            // flag_system is 1 for the default home items, else 0.
                            if (lvDef.Contains(drMast["form_name"].ToString().ToUpper()))
                                lvCmd.CommandText += "1";
                            else
                                lvCmd.CommandText += "0";

                            lvCmd.CommandText += ", 1);";
                            lvCmd.Parameters.AddWithValue("@home_name", drMast["form_name"].ToString());
                            iTotalRecords = lvCmd.ExecuteNonQuery();
                            lvCmd.Parameters.Clear();
                        }
                    }
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
		 #region 2014 - updated code

        /// <summary>
        /// Brings the destination to the 2014 level. It tries the same event_temp rebuild as the
        /// 2013 step, sets major_version to 2014, re-licenses one administrator and runs the
        /// minor-version blocks below 21, 38, 57, 75, 85 and 90. It then resets minor_version to 1
        /// and runs column additions and data fixes with no version check. Any exception after the
        /// event block is logged and returns false, skipping the remaining statements.
        /// </summary>
        private Boolean ff_ApplyUpdates2014()
        {

            objProgress.progRecords.Maximum = 1;
            objProgress.progTables.Value = 140;
            objProgress.lblTableName.Text = "Applying 2014 Updates..";
            objProgress.txtProg.Text = "Applying 2014 Updates..";
            objProgress.progRecords.Value = 1;
            System.Windows.Forms.Application.DoEvents();


            OleDbCommand cmd = new OleDbCommand();
            int lnCurrentMinorBuildNum;
            try
            {
                cmd.Connection = cnDestination;

                cmd.Connection = cnDestination;

                #region " EVENT TABLE "
                // A failed rebuild is swallowed. When ff_ApplyUpdates2013 has just renamed
                // event_temp to event, event_temp no longer exists, so the first statement fails
                // and the rebuild is skipped.
                try
                {
                    //Set the Id in Event Temp Table
                    cmd.CommandText = "SET IDENTITY_INSERT event_temp ON";
                    cmd.ExecuteNonQuery();
                    //Copy the existing data into the Temp Table.                
                    cmd.CommandText = "INSERT INTO event_temp(";
                    cmd.CommandText += "[ol_client_id],[create_date],[all_day_event],[event_id],[csi_id],[duration],[end_time],[event_date],[description],[name],[user_ids]";
                    cmd.CommandText += ",[start_time],[start_datetime],[submittal_id],[task_id],[modify_date],[project_id],[event_type_id],[end_datetime],[created_by_id],[modified_by_id],[rfi_id],[clc_duration]";
                    cmd.CommandText += ",[clc_project_name_full],[clc_user],[clc_project_name],[clc_project_number],[clc_assigned_user],[clc_assigned_contact],[flag_repeating_event],[flag_all_day_event],[flag_progress_done]";
                    cmd.CommandText += ",[clc_flag_outlook],[clc_eventstatus],[event_type],[pref_milestone_id],[event_recurrence_id],[progress_done_date],[clc_event_conflict],[csi_description],[sort_order],[comments],[GUIDevent_id]";
                    cmd.CommandText += ") SELECT ";
                    cmd.CommandText += "[ol_client_id],[create_date],[all_day_event],[event_id],[csi_id],[duration],[end_time],[event_date],[description],[name],[user_ids]";
                    cmd.CommandText += ",[start_time],[start_datetime],[submittal_id],[task_id],[modify_date],[project_id],[event_type_id],[end_datetime],[created_by_id],[modified_by_id],[rfi_id],[clc_duration]";
                    cmd.CommandText += ",[clc_project_name_full],[clc_user],[clc_project_name],[clc_project_number],[clc_assigned_user],[clc_assigned_contact],[flag_repeating_event],[flag_all_day_event],[flag_progress_done]";
                    cmd.CommandText += ",[clc_flag_outlook],[clc_eventstatus],[event_type],[pref_milestone_id],[event_recurrence_id],[progress_done_date],[clc_event_conflict],[csi_description],[sort_order],[comments],[GUIDevent_id]";
                    cmd.CommandText += " FROM event WITH (HOLDLOCK TABLOCKX)";
                    cmd.ExecuteNonQuery();

                    cmd.CommandText = "SET IDENTITY_INSERT event_temp OFF";
                    cmd.ExecuteNonQuery();

                    //Delete the event Table
                    cmd.CommandText = "DROP TABLE event";
                    cmd.ExecuteNonQuery();

                    //Rename the event_temp Table to event
                    cmd.CommandText = "EXECUTE sp_rename N'dbo.event_temp', N'event', 'OBJECT';";
                    cmd.ExecuteNonQuery();
                }

                catch (Exception)
                {
                }
                #endregion " EVENT TABLE "

                //Update the app Version
                cmd.Connection = cnDestination;
                cmd.CommandText = "UPDATE ol_client SET  major_version = 2014;";
                cmd.ExecuteNonQuery();

                String lsAdminUserId = "";
                cmd.CommandText = "SELECT TOP 1 U.USER_ID FROM user_table U INNER JOIN user_security_privilege USP ON U.user_id = USP.user_id group by ";
                cmd.CommandText += "U.user_id HAVING MIN(ISNULL(is_allowed, 0))=1  AND MAX(ISNULL(is_deleted, 0)) = 0  AND MAX(Status)='Active' And MAX(is_licensed)=1 ";
                // Same administrator choice as in the 2013 step; the two updates below leave only
                // that user licensed.
                lsAdminUserId = cmd.ExecuteScalar().ToString();

                cmd.CommandText = "UPDATE user_table set is_licensed=0;";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "UPDATE user_table set is_active=1,is_deleted=null,is_licensed=1 where user_id='" + lsAdminUserId + "';";
                cmd.ExecuteNonQuery();

                //Get the current build number from the database
                cmd.CommandText = "SELECT minor_version FROM ol_client";
                lnCurrentMinorBuildNum = int.Parse(cmd.ExecuteScalar().ToString());

                // None of these blocks records its own number; they are gated only on the value
                // read above, which is 1 after a 2013 pass.
                if (lnCurrentMinorBuildNum < 21)
                {
                    cmd.CommandText = "UPDATE contact_checkbox SET is_selected = 0 WHERE is_selected IS NULL";
                    cmd.ExecuteNonQuery();
                }
                if (lnCurrentMinorBuildNum < 38)
                {
                    cmd.CommandText = "UPDATE time_expense SET task_id = NULL WHERE task_id = '00000000-0000-0000-0000-000000000000'";
                    cmd.ExecuteNonQuery();
                }
                if (lnCurrentMinorBuildNum < 57)
                {
                    // Makes negative retainer_payment_from values positive before the batch below
                    // recomputes them for self-applied invoices.
                    cmd.CommandText = "UPDATE invoice SET retainer_payment_from = ISNULL(retainer_payment_from,0) * -1 WHERE ISNULL(retainer_payment_from,0) < 0";
                    cmd.ExecuteNonQuery();

                    //Changed as per the MSSQL Sql changes.
                    cmd.CommandText = "DECLARE @INVID uniqueidentifier " +
                        "SELECT invoice_id INTO TEMP " +
                        "FROM transaction_items " +
                        "WHERE invoice_id = invoice_id_on " +
                        "WHILE ((SELECT COUNT(invoice_id) FROM TEMP) <> 0) " +
                        "BEGIN " +
                        "SELECT TOP 1 @INVID = invoice_id FROM temp " +
                        "UPDATE invoice SET retainer_payment_from =  (SELECT SUM(ISNULL(amount, 0)) FROM transaction_items WHERE invoice_id = @INVID OR invoice_id_on = @invid) " +
                        "WHERE invoice_id = @INVID " +
                        "DELETE FROM temp WHERE invoice_id = @INVID " +
                        "End " +
                        "DROP table TEMP";
                    // The batch copies the ids of items applied to their own invoice into a table
                    // named TEMP. It then repeatedly takes one id, sets that invoice's
                    // retainer_payment_from to the sum of the amounts of items on or applied to
                    // it, and deletes that id, until TEMP is empty, and finally drops TEMP. SELECT
                    // INTO fails if a table named TEMP already exists.
                    cmd.ExecuteNonQuery();
                }

                if (lnCurrentMinorBuildNum < 75)
                {
                    // Recomputes actual hours from time slips (slip_type_id 1), and the next
                    // statement recomputes expenses as bill_rate × hours from expense slips
                    // (slip_type_id 2). A phase with no matching slips gets NULL, because SUM over
                    // no rows is NULL.
                    cmd.CommandText = "UPDATE project_phase SET clc_actual_hours = (SELECT SUM(hours) FROM time_expense WHERE slip_type_id = 1 AND project_phase.project_phase_id = time_expense.phase_id);";
                    cmd.ExecuteNonQuery();

                    cmd.CommandText = "UPDATE project_phase SET clc_expenses= (SELECT SUM(bill_rate * hours) FROM time_expense WHERE slip_type_id = 2 AND project_phase.project_phase_id = time_expense.phase_id) ;";
                    cmd.ExecuteNonQuery();
                }

                if (lnCurrentMinorBuildNum < 85)
                {
                    //WPF Copy Files - Delete the copied custom reports.
                    cmd.CommandText = "DELETE FROM report where flag_system=1 AND ISNULL(IsCustom,0) NOT IN (1, 3);";
                    // System reports other than custom types 1 and 3 were deleted just above and
                    // are reloaded from the master database here.
                    cmd.ExecuteNonQuery();
                    LoadMasterDBSettings("report");
                }

                if (lnCurrentMinorBuildNum < 90)
                {
                    //Creates the flag_auto_sync_emails column in user_sync_options if it doesn't exists else shows exception.					
                    try
                    {
                        // ALTER fails when the column already exists, and the catch lets the
                        // method continue.
                        cmd.CommandText = "ALTER TABLE user_sync_options ADD flag_auto_sync_emails INT NOT NULL DEFAULT(1);";
                        cmd.ExecuteNonQuery();
                    }
                    catch (Exception)
                    {

                    }
                }

                //Changed values of column completion_image in time_expense table.
                fp_UpdateAppVersion(1);
                // Matches completion images by substring, so the '../AO_Images/' form written by
                // fnTransferTable is caught too; no-charge slips (charge_status_id 0) get
                // slip_nocharge.png.
                cmd.CommandText = "UPDATE time_expense SET completion_image = '../AO_Images/slip_nocharge.png' WHERE charge_status_id = 0 AND completion_image like '%slip_complete.png%'";
                cmd.ExecuteNonQuery();

                //Added new column mreports_param10 to the report table.
                cmd.CommandText = "ALTER TABLE report ADD mreports_param10 VARCHAR(100) NULL;";
                // These ALTER TABLE statements are not wrapped in a try like the 90 block, so each
                // must succeed for the statements after it to run, and an exception goes straight
                // to the catch.
                cmd.ExecuteNonQuery();

                cmd.CommandText = "ALTER TABLE invoice_options ADD Flag_Show_Task INT NULL;";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "ALTER TABLE Project_Bill ADD Flag_Show_Task INT NULL;";
                cmd.ExecuteNonQuery();

                // Both new Flag_Show_Task columns are filled from the project's
                // flag_use_tasks_for_time; the ALTERs above must have run first for the columns to
                // exist.
                cmd.CommandText = "UPDATE invoice_options SET flag_Show_Task = (SELECT flag_use_tasks_for_time FROM project WHERE project.project_id=invoice_options.project_id);";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "UPDATE Project_Bill SET flag_Show_Task = (SELECT flag_use_tasks_for_time FROM project WHERE project.project_id=Project_Bill.project_id);";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "ALTER TABLE report ADD mreports_param11 VARCHAR(100) NULL;";
                cmd.ExecuteNonQuery();

                // Retainer transactions whose items have no invoice, are retainer items and are
                // not payments to a retainer get flag_payment_from_retainer 2 and a negated
                // amount; the next statement negates the matching items' amounts using the same
                // filter.
                cmd.CommandText = "UPDATE transaction_table SET flag_payment_from_retainer = 2, transaction_table.amount = transaction_table.amount * -1 FROM transaction_table INNER JOIN transaction_items TI ON transaction_table.trans_id = TI.trans_id WHERE TI.invoice_id IS NULL AND ISNULL(TI.flag_retainer, 0) = 1 AND ISNULL(TI.flag_retainer_payment_to, 0) = 0 ;";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "UPDATE transaction_items SET  transaction_items.amount = TI.amount * -1 FROM transaction_items TI INNER JOIN transaction_table TT ON TT.trans_id = TI.trans_id WHERE TI.invoice_id IS NULL AND ISNULL(TI.flag_retainer, 0) = 1 AND  ISNULL(TI.flag_retainer_payment_to, 0) = 0 ;";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "UPDATE security_privilege_category SET name = 'Project Tasks' WHERE security_privilege_category_id = '00000007-0000-0000-0000-000000000000';";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "ALTER  TABLE transaction_table ADD transfer_trans_id UNIQUEIDENTIFIER NULL;";
                cmd.ExecuteNonQuery();

                return true;
            }
            catch (Exception ex)
            {
                Errfile.WriteLine("Error in ff_ApplyUpdates2014: Cause: " + ex.InnerException.ToString());
                return false;
            }
        }
        #endregion 2014 - updated code
		 /// <summary>
		 /// Edition-3 copy in page-sized batches. It loads the whole destination table with its
		 /// key, deletes destination rows whose key matches a row in the current source page, then
		 /// inserts the page in one adapter Update, so re-running a table replaces rows with
		 /// matching keys. The RowUpdated handler advances progress and turns a confirmed cancel
		 /// into an exception, which ends this method with false.
		 /// </summary>
		 private Boolean fnTransferTableNET2013(String ls_TableName, int nIndex, int totalTables)
        {
            String lsPK = "";           
            bool allowError = false;
            string sSQL;

            try
            {
                sSQL = "SELECT * FROM [" + ls_TableName + "]";
                // progTables goes up by one per call, separately from nIndex.
                objProgress.progTables.Value = objProgress.progTables.Value + 1;
                objProgress.progRecords.Value = 0;
                if (ls_TableName == "report")
                {
                    sSQL += " WHERE isCustom = 1 OR isCustom = 3;";//Added code for custom report pdf31 to copy two dropdown entry in custom report category
                }

                DataTable drSource = null;
                DataTable dtDestination = new DataTable();
                DataTable dtPk = new DataTable();
                OleDbDataAdapter objDataAdapter = null;
                OleDbDataAdapter objDataAdapterPk = null;
                OleDbCommandBuilder objCommandBuilder = null;
                OleDbCommandBuilder objCommandBuilderPk = null;
                String strTabName;
                strTabName = ls_TableName;

                // AddWithKey loads primary key information, so dtPk.PrimaryKey names the key
                // column; every destination row is read into memory, and a composite key
                // contributes only its first column.
                objDataAdapterPk = new OleDbDataAdapter("SELECT * FROM [" + strTabName + "];", cnDestination);
                objDataAdapterPk.MissingSchemaAction = MissingSchemaAction.AddWithKey;
                objDataAdapterPk.Fill(dtPk);

                if (dtPk.PrimaryKey.Length > 0)
                    lsPK = dtPk.PrimaryKey[0].ColumnName;
                      

                Errfile.WriteLine("Start Converting Table : " + ls_TableName);
                // Empty schema query for the command builder that generates the INSERT.
                objDataAdapter = new OleDbDataAdapter("SELECT * FROM [" + strTabName + "] WHERE 1=2;", cnDestination);
                objDataAdapter.Fill(dtDestination);

                objCommandBuilder = new OleDbCommandBuilder(objDataAdapter);
                objCommandBuilderPk = new OleDbCommandBuilder(objDataAdapterPk);

                allowError = false;
                objCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges;
                // The handler runs once for each row sent by this adapter's Update; a new adapter
                // is created on every call, so handlers do not pile up across tables.
                objDataAdapter.RowUpdated += new OleDbRowUpdatedEventHandler(OnRowUpdated);

                double total = 0;
                string sqlCount = "SELECT COUNT(*) FROM [" + ls_TableName + "] ;";
                OleDbCommand cmd = new OleDbCommand(sqlCount, cnSource);
                if (cmd.Connection.State == ConnectionState.Closed)
                {
                    cmd.Connection.Open();
                }
                try
                {
                    total = Convert.ToDouble(cmd.ExecuteScalar());
                }
                catch (Exception ex)
                {
                    if (ex.Message.ToUpper() == "QUERY TIMEOUT EXPIRED")
                    {
                        cmd.CommandTimeout = 500;
                        total = Convert.ToDouble(cmd.ExecuteScalar());
                    }
                }

                int limit;
                // Same paging as the other transfers: the count capped at 50000 per page, and no
                // pages for an empty table.
                if (total > 50000)
                    limit = 50000;
                else
                    limit = (int)total;

                Int16 lnPage = 0;
                for (int offset = 0; offset < total; offset += limit)
                {
                    drSource = gf_GetDataTable(cnSource, sSQL, lnPage, limit, 500000, false);

                    //added the below code to add column if it doesnt exists
                    if (ls_TableName.ToUpper() == "USER_SYNC_OPTIONS")
                    {
                        // Sources without flag_auto_sync_emails get an empty Int32 column added to
                        // the page before it is copied.
                        if (!drSource.Columns.Contains("flag_auto_sync_emails"))
                        {
                            drSource.Columns.Add("flag_auto_sync_emails", System.Type.GetType("System.Int32"));
                        }

                    }
                    
                   

                    // The match reads the key with Field<Guid>, so the key must be a non-null GUID
                    // in both tables, or the cast throws and the table fails. The join compares
                    // every destination row with every row of the page, so the time taken grows
                    // with their product.
                    if (dtPk.Rows.Count > 0)
                    {
                        //Delete the existing destination rows which are copied again from the source
                        var deleteSource = from exist in dtPk.AsEnumerable()
                                           from delData in drSource.AsEnumerable()
                                           where exist.Field<Guid>(lsPK) == delData.Field<Guid>(lsPK)
                                           select exist;

                        // Matching rows are deleted in memory, sent as DELETEs through the command
                        // builder on objDataAdapterPk, and then accepted.
                        deleteSource.ToList().ForEach(a => a.Delete());
                        objDataAdapterPk.Update(dtPk);
                        dtPk.AcceptChanges();
                    }
                    // The page is copied into dtDestination. Rows filled from the source are
                    // Unchanged, and Update would skip them, so each one is marked Added below to
                    // turn it into an INSERT.
                    dtDestination = drSource.Copy();                   
                    objProgress.lblTableName.Text = "Upgrading Table " + ls_TableName + " (" + nIndex.ToString() + " of " + totalTables.ToString() + ")";
                    objProgress.progRecords.Maximum = (int)total;

                    foreach (DataRow r in dtDestination.AsEnumerable().Select(_dr => _dr).ToList())
                    {

                        r.SetAdded();
                    }

                    try
                    {
                        // One Update sends every row of the page; if a row fails, the rows sent
                        // before it stay inserted and the rest of the page is not sent.
                        objDataAdapter.Update(dtDestination);
                        dtDestination.AcceptChanges();
                        dtDestination.Clear();
                        System.Windows.Forms.Application.DoEvents();
                    }
                    catch (Exception ex)
                    {
                        //Custom Exception(User pressed cancel button)
                        if (ex.Message == "Cancel Pressed")
                        {
                            // The CancelException thrown from OnRowUpdated arrives here, and its
                            // message tells a user cancel apart from a data error.
                            dtDestination.RejectChanges();
                            Errfile.WriteLine("Cancel was pressed by the user.");
                            return false;
                        }
                        // As in the other transfers, failures in these two tables are neither
                        // shown nor logged.
                        if (ls_TableName != "invoice_lineitems" && ls_TableName != "pref_document_type")
                        {
                            if (!allowError)
                                MessageBox.Show(ex.Message);
                            Errfile.WriteLine("Error occured : " + ex.Message);
                        }
                        dtDestination.RejectChanges();
                        allowError = false;
                    }
                    lnPage = (Int16)(lnPage + 1);
                }
                objProgress.progRecords.Value = 0;
                Errfile.WriteLine("Sucessfully Converted Table : " + ls_TableName);
                return true;
            }
            catch (Exception ex)
            {
                Errfile.WriteLine("Error occured : " + ex.Message);
                MessageBox.Show(ex.Message + "\n\r" + ex.StackTrace);
                return false;
            }

        }
        //Progress bar update after each copied row
        protected void OnRowUpdated(object sender, OleDbRowUpdatedEventArgs args)
        {
            // Runs once per row that the batch Update sends. When gb_cancelpressed is set, it asks
            // for confirmation: Yes throws CancelException to stop the Update, and No clears the
            // flag so the copy goes on without asking again until the flag is set anew.
            objProgress.progRecords.Value += 1;
            objProgress.txtProg.Text = objProgress.progRecords.Value.ToString() + "/" + objProgress.progRecords.Maximum.ToString();
            if (gb_cancelpressed == true)
            {
                if (MessageBox.Show("Are you sure, you want to cancel?", gs_ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    throw new CancelException("Cancel Pressed");
                }
                else
                {
                    gb_cancelpressed = false;
                }
            }
            System.Windows.Forms.Application.DoEvents();
        }

        /// <summary>
        /// Static cancel flag shared by every instance; the row-by-row transfers read it after each
        /// row, and OnRowUpdated reads it after each batched row. Inside this class it is only ever
        /// cleared, in OnRowUpdated.
        /// </summary>
        public static Boolean gb_cancelpressed = false;
    }

}
