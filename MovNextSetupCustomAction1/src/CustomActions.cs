/*
 * Two Windows Installer custom actions that prepare and check the SQL Server settings of a setup.
 * PopulateSqlServerCombo reads the local instance names from the 64-bit registry view and turns
 * them into combo box data. It pre-selects the first instance in SQLSERVER_PROP and runs the
 * PopulateComboBox action. CheckSqlServerInformation then reads SQLSERVER_PROP, the connection
 * type and the credential properties, opens a connection, and checks the server version and the
 * CREATE ANY DATABASE permission. Both return Success on their normal paths, so problems are
 * reported through the SQL_INFORMATION property, the log and message boxes rather than by failing
 * the action.
 */
using System;
using System.Windows.Forms;
using System.Text;
using System.Data.SqlClient;
using Microsoft.Win32;
using Microsoft.SqlServer;
using Microsoft.Deployment.WindowsInstaller;

namespace MovNextSetupCustomAction1
{
    public class CustomActions
    {
        [CustomAction]
        public static ActionResult PopulateSqlServerCombo(Session session)
        {
            session.Log("Begin PopulateSqlServerCombo");

            string sql_server = "";
            // The combo data starts with the property name and the "#10#10" header, and each
            // instance is appended after a "|". For example, instances MSSQLSERVER and SQLEXPRESS
            // give "SQLSERVER_PROP#10#10|(local)|(local)\SQLEXPRESS".
            string prop_value_exp = string.Format("{0}{1}{2}{3}{4}", "SQLSERVER_PROP", "#", 10, "#", 10);
            RegistryKey localMachine64View = null;
            RegistryKey key = null;
            string[] instanceNames = null;

            // A missing key or a value that is not a string array leaves instanceNames null, which
            // leads to the manual-entry message.
            try
            {
                localMachine64View = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64);
                key = localMachine64View.OpenSubKey(@"SOFTWARE\Microsoft\Microsoft SQL Server");
                instanceNames = (string[])key.GetValue("InstalledInstances");
            }
            catch (Exception) { }
            finally { key?.Dispose(); localMachine64View?.Dispose(); }

            // Starting at -1 makes the first instance count 0, which is the only one copied into
            // SQLSERVER_PROP as the default selection.
            int count = -1;
            if (instanceNames != null && instanceNames.Length > 0)
            {
                foreach (string instanceName in instanceNames)
                {
                    count++;
                    // The default instance is addressed as "(local)" alone, while a named instance
                    // becomes "(local)\name".
                    if (instanceName == "MSSQLSERVER")
                        sql_server = "(local)";
                    else
                        sql_server = string.Format(@"{0}\{1}", "(local)", instanceName);

                    prop_value_exp += "|" + sql_server;
                    if (count == 0)
                    {
                        session["SQLSERVER_PROP"] = sql_server;
                    }

                }
                // AI_COMBOBOX_DATA is set before PopulateComboBox runs, and that action is only
                // run when at least one instance was found.
                session["AI_COMBOBOX_DATA"] = prop_value_exp;
                session.DoAction("PopulateComboBox");
            }
            else
            {
                // With no instances found, SQLSERVER_PROP is left unchanged and the action still
                // returns Success.
                MessageBox.Show(string.Format("Unable to detect local SQL Server instance!{0}Please insert it manually.", Environment.NewLine),
                                    "ATTENTION",
                                    MessageBoxButtons.OK);
            }

            session.Log("End PopulateSqlServerCombo");
            return ActionResult.Success;
        }

        [CustomAction]
        public static ActionResult CheckSqlServerInformation(Session session)
        {
            session.Log("Begin CheckSqlServerInformation");

            string server_name = session["SQLSERVER_PROP"];
            string connection_type = session["SQLEXIST_CONTYPE"];
            string username = session["USERNAME_PROP"];
            string password = session["PASSWORD_PROP"];
            string conn_str;
            string version = "";
            bool create_perm_stat = false;
            int create_perm_value = 0;

            SqlConnectionStringBuilder conn_builder = new SqlConnectionStringBuilder();
            conn_builder.DataSource = server_name ?? "";
            // Only the exact value "TrustedConnection" selects Windows authentication. Any other
            // value, including empty, uses the user name and password, with null values replaced
            // by empty strings.
            if (connection_type == "TrustedConnection")
                conn_builder.IntegratedSecurity = true;
            else
            {
                conn_builder.UserID = username ?? "";
                conn_builder.Password = password ?? "";
            }
            conn_str = conn_builder.ConnectionString;

            using SqlConnection conn = new SqlConnection(conn_str);
            try
            {
                conn.Open();
            }
            catch (Exception ex)
            {
                // An unreachable server or a refused login is logged and gives SQL_INFORMATION 0.
                session.Log(ex.ToString());
                session["SQL_INFORMATION"] = "0";
                session.Log("End CheckSqlServerInformation");
                return ActionResult.Success;
            }

            using SqlCommand cmd = new SqlCommand("SELECT @@VERSION", conn);
            SqlDataReader reader = cmd.ExecuteReader();
            if (reader.Read())
            {
                version = reader.GetString(0);
            }
            else version = "";
            reader.Close();

            // This is a string comparison, not a numeric one. "Microsoft SQL Server 2019 ..."
            // sorts after the reference text and passes, while "Microsoft SQL Server 2000 ..." or
            // an empty version sorts before it and fails.
            if (String.Compare(version, "Microsoft SQL Server 2005") < 0)
            {
                MessageBox.Show(string.Format("The selected SQL Server instance version is incorrect!{0}Minimum version required is Microsoft SQL Server 2005", Environment.NewLine), "ATTENTION", MessageBoxButtons.OK);
                create_perm_value = 0;
                create_perm_stat = false;
            }
            else create_perm_stat = true;

            if (create_perm_stat)
            {
                // With NULL securable arguments, HAS_PERMS_BY_NAME checks a server-level
                // permission for the connected login and returns 1 when it is held. If no row is
                // read, the value stays 0.
                cmd.CommandText = "SELECT HAS_PERMS_BY_NAME(NULL, NULL, 'CREATE ANY DATABASE')";
                reader = cmd.ExecuteReader();
                if (reader.Read())
                {
                    create_perm_value = reader.GetInt32(0);
                }
                reader.Close();

                if (create_perm_value == 0)
                {
                    MessageBox.Show(string.Format("The current user not have permission to create a new database!{0}Please insert different account", Environment.NewLine), 
                                    "ATTENTION", 
                                    MessageBoxButtons.OK );
                }
            }

            // A failure while closing is only logged and does not change the stored result.
            try
            {
                conn.Close();
            }
            catch (Exception ex) { session.Log(ex.ToString()); }

            // SQL_INFORMATION ends as "1" only when the version check passed and the permission
            // query returned 1. Otherwise it is "0".
            session["SQL_INFORMATION"] = create_perm_value.ToString();

            session.Log("End CheckSqlServerInformation");
            return ActionResult.Success;
        }

    }


}
