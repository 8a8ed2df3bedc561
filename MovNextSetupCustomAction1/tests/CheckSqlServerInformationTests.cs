/*
 * Tests the CheckSqlServerInformation custom action end to end. Each test starts the SqlServer
 * stub process with a temporary JSON configuration holding a version string and two logins. It
 * then runs the action through InstallerRun with SQL-login properties and stops the stub before
 * asserting. The outcome is read from SQL_INFORMATION, the result code and the number of ATTENTION
 * boxes closed. A login holding CREATE ANY DATABASE on the 2019 string gives 1 and no box. A login
 * without that permission, or a SQL Server 2000 version string, gives 0 and one box.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace MovNextSetupCustomAction1.Tests
{
    // Runs against the SQL Server stand-in (stubs/SqlServer, built beforehand) on 127.0.0.1:1433 and
    // UDP 1434; the test run lives in a private network namespace, so the ports are free.
    public class CheckSqlServerInformationTests
    {
        const string Sql2019 = "Microsoft SQL Server 2019 (RTM) - 15.0.2000.5 (X64) Express Edition (64-bit)";

        /// <summary>
        /// Owns the stub server process for one test. The constructor blocks until the process
        /// prints its first line, and Dispose kills it and waits for it to exit, so the next test
        /// can bind the same ports again.
        /// </summary>
        sealed class SqlStandIn : IDisposable
        {
            readonly Process proc;

            public SqlStandIn(string version)
            {
                string config = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".json");
                // Only the installer login holds CREATE ANY DATABASE; reader holds a different
                // permission, and the permission test relies on that. The version is pasted in
                // without JSON escaping, so it must not contain quotes or backslashes; the strings
                // used here contain none.
                File.WriteAllText(config, "{ \"Version\": \"" + version + "\", \"InstanceName\": \"SQLEXPRESS\", \"Logins\": [" +
                    "{ \"Name\": \"installer\", \"Password\": \"Inst@ll3r\", \"Permissions\": [ \"CREATE ANY DATABASE\" ] }," +
                    "{ \"Name\": \"reader\", \"Password\": \"R3ader!\", \"Permissions\": [ \"VIEW SERVER STATE\" ] } ] }");
                string dir = AppDomain.CurrentDomain.BaseDirectory;
                // Walks up from the test output folder until a parent holding a stubs folder is
                // found. If no such parent exists, GetDirectoryName eventually returns null and
                // Path.Combine throws.
                while (!Directory.Exists(Path.Combine(dir, "stubs")))
                    dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar));
                string dll = Path.Combine(dir, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll");
                proc = Process.Start(new ProcessStartInfo("dotnet", "\"" + dll + "\" \"" + config + "\"") { UseShellExecute = false, RedirectStandardOutput = true });
                proc.StandardOutput.ReadLine();     // "... listening ..." once both ports are bound
            }

            public void Dispose() { proc.Kill(); proc.WaitForExit(); }
        }

        static InstallerRun Check(string version, string server, string user, string password)
        {
            // The using block disposes the stub only after Run has returned, so the server stays
            // up for the whole action run.
            using (new SqlStandIn(version))
                return InstallerRun.Run("CheckSqlServerInformation",
                    "SQLSERVER_PROP=" + server, "SQLEXIST_CONTYPE=SqlLogin", "USERNAME_PROP=" + user, "PASSWORD_PROP=" + password);
        }

        [Fact]
        public void LoginHoldingCreateAnyDatabaseGives1()
        {
            var run = Check(Sql2019, "(local)", "installer", "Inst@ll3r");

            Assert.True(run.Result == 0, run.Output);
            Assert.Equal("1", run.Properties["SQL_INFORMATION"]);
            Assert.Equal(0, run.BoxesClosed);
        }

        [Fact]
        public void LoginWithoutThePermissionGives0AndAMessageBox()
        {
            var run = Check(Sql2019, "(local)", "reader", "R3ader!");

            Assert.True(run.Result == 0, run.Output);
            Assert.Equal("0", run.Properties["SQL_INFORMATION"]);
            Assert.Equal(1, run.BoxesClosed);
        }

        [Fact]
        public void VersionBefore2005Gives0AndAMessageBox()
        {
            var run = Check("Microsoft SQL Server 2000 - 8.00.2039 (Intel X86)", "(local)", "installer", "Inst@ll3r");

            Assert.True(run.Result == 0, run.Output);
            Assert.Equal("0", run.Properties["SQL_INFORMATION"]);
            Assert.Equal(1, run.BoxesClosed);
        }

        [Fact]
        public void NamedInstanceIsFoundThroughTheBrowser()
        {
            // The stub's Browser answers only for SQLEXPRESS, the configured InstanceName, and
            // points the client to TCP 1433.
            var run = Check(Sql2019, @"(local)\SQLEXPRESS", "installer", "Inst@ll3r");

            Assert.Equal("1", run.Properties["SQL_INFORMATION"]);
        }

        [Fact]
        public void WrongPasswordIsLoggedAndGives0()
        {
            var run = Check(Sql2019, "(local)", "installer", "wrong");

            Assert.True(run.Result == 0, run.Output);
            // This text is what the stub server sends back for a rejected LOGIN7, so the test
            // checks that the server's error reaches the installer output.
            Assert.Contains("Login failed for user 'installer'", run.Output);
            Assert.Equal("0", run.Properties["SQL_INFORMATION"]);
        }
    }
}
