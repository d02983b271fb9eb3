using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace AOConvert
{
    static class Program
    {
        // The public fields of AOConvertMain that a run is given, each as name=value.
        static readonly string[] Settings = {
            "g_ConvertFrom", "gs_ElriTecServer", "gs_ElriTecPort", "gs_ArchiOfficwENG",
            "gs_NetServerName", "gs_NetSQLDB", "gs_NetLoginName", "gs_NetPassword", "gs_NetisWinAuth",
            "gs_ServerName", "gs_SQLDB", "gs_LoginName", "gs_Password", "gs_isWinAuth",
            "gb_UseMacPath", "g_AdminUser" };

        const string Usage =
            "AOConvert.exe g_ConvertFrom=1|2|3 gs_ServerName=<server> gs_SQLDB=<database> [name=value ...]\n\n" +
            "g_ConvertFrom: 1 = 2010/2011 datafile, 2 = 2012 datafile, 3 = 2013 datafile.\n" +
            "Destination: gs_ServerName, gs_SQLDB, gs_LoginName, gs_Password, gs_isWinAuth.\n" +
            "2010/2011 source: gs_ElriTecServer, gs_ElriTecPort, gs_ArchiOfficwENG.\n" +
            "2012/2013 source: gs_NetServerName, gs_NetSQLDB, gs_NetLoginName, gs_NetPassword, gs_NetisWinAuth.\n" +
            "Other: g_AdminUser, gb_UseMacPath, isEO=true|false, Errfile=<log file> (default AOConvert.log beside the program).";

        /// <summary>
        /// Starts one conversion from the command line: sets the given fields on a new AOConvertMain,
        /// opens its error log, shows the progress window and runs StartConversion.
        /// </summary>
        [STAThread]
        static int Main(string[] args)
        {
            Application.EnableVisualStyles();

            bool isEO = false;
            string logPath = Path.Combine(Application.StartupPath, "AOConvert.log");
            Dictionary<FieldInfo, object> values = new Dictionary<FieldInfo, object>();
            try
            {
                foreach (string arg in args)
                {
                    int eq = arg.IndexOf('=');
                    string name = eq > 0 ? arg.Substring(0, eq) : arg;
                    string value = eq > 0 ? arg.Substring(eq + 1) : "";
                    if (name == "isEO")
                        isEO = Boolean.Parse(value);
                    else if (name == "Errfile")
                        logPath = value;
                    else if (eq > 0 && Array.IndexOf(Settings, name) >= 0)
                    {
                        FieldInfo field = typeof(AOConvertMain).GetField(name);
                        values[field] = Convert.ChangeType(value, field.FieldType);
                    }
                    else
                        throw new ArgumentException("Unknown argument: " + arg);
                }
                foreach (string name in new[] { "g_ConvertFrom", "gs_ServerName", "gs_SQLDB" })
                {
                    if (!values.ContainsKey(typeof(AOConvertMain).GetField(name)))
                        throw new ArgumentException("Missing argument: " + name);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message + "\n\n" + Usage, "Conversion Tool");
                return 1;
            }

            AOConvertMain conversion = new AOConvertMain(isEO);
            foreach (KeyValuePair<FieldInfo, object> setting in values)
                setting.Key.SetValue(conversion, setting.Value);

            conversion.Errfile = new StreamWriter(logPath, true);
            conversion.Errfile.AutoFlush = true;

            frmProgress progress = new frmProgress();
            conversion.objProgress = progress;
            progress.Show();
            Application.DoEvents();

            bool converted = conversion.StartConversion();

            progress.Close();
            conversion.Errfile.Close();
            return converted ? 0 : 1;
        }
    }
}
