/*
 * Tests the PopulateSqlServerCombo custom action. Each test hands it a Mono file-registry folder
 * holding an InstalledInstances list, then checks the properties and actions the action leaves.
 * The default instance MSSQLSERVER shows as (local) and any other instance as (local)\NAME.
 * Entries appear in registry order, and the first one is preselected into SQLSERVER_PROP. With no
 * instance at all, the action shows one ATTENTION box and fills nothing.
 */
using System;
using System.IO;
using Xunit;

namespace MovNextSetupCustomAction1.Tests
{
    public class PopulateSqlServerComboTests
    {
        // HKLM\SOFTWARE\Microsoft\Microsoft SQL Server, InstalledInstances (REG_MULTI_SZ), in Mono's file registry.
        static string Registry(params string[] instances)
        {
            string root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            // The key becomes a folder path under LocalMachine, and its values go in that folder's
            // values.xml.
            string key = Path.Combine(root, "LocalMachine", "software", "microsoft", "microsoft sql server");
            Directory.CreateDirectory(key);
            string values = "<values><value name=\"InstalledInstances\" type=\"string-array\">";
            // Instance names are written into the XML unescaped, so they must not contain <, > or
            // &.
            foreach (string i in instances)
                values += "<string>" + i + "</string>";
            File.WriteAllText(Path.Combine(key, "values.xml"), values + "</value></values>");
            return root;
        }

        [Fact]
        public void InstancesFillTheComboAndTheDefaultInstanceIsPreselected()
        {
            var run = InstallerRun.RunWithRegistry(Registry("MSSQLSERVER", "SQLEXPRESS"), "PopulateSqlServerCombo");

            Assert.True(run.Result == 0, run.Output);
            Assert.Equal("(local)", run.Properties["SQLSERVER_PROP"]);
            // The expected data is the target property and two numbers, then one |-separated entry
            // per instance in registry order.
            Assert.Equal(@"SQLSERVER_PROP#10#10|(local)|(local)\SQLEXPRESS", run.Properties["AI_COMBOBOX_DATA"]);
            Assert.Equal(new[] { "PopulateComboBox" }, run.Actions);
            Assert.Equal(0, run.BoxesClosed);
        }

        [Fact]
        public void NamedInstanceListedFirstIsPreselected()
        {
            var run = InstallerRun.RunWithRegistry(Registry("SQLEXPRESS", "MSSQLSERVER"), "PopulateSqlServerCombo");

            Assert.Equal(@"(local)\SQLEXPRESS", run.Properties["SQLSERVER_PROP"]);
            Assert.Equal(@"SQLSERVER_PROP#10#10|(local)\SQLEXPRESS|(local)", run.Properties["AI_COMBOBOX_DATA"]);
        }

        [Fact]
        public void NoInstanceShowsAMessageBoxAndFillsNothing()
        {
            // Run uses a fresh, empty registry folder, so no SQL Server key exists at all.
            var run = InstallerRun.Run("PopulateSqlServerCombo");

            Assert.True(run.Result == 0, run.Output);
            Assert.Equal(1, run.BoxesClosed);
            Assert.Empty(run.Actions);
            Assert.False(run.Properties.ContainsKey("AI_COMBOBOX_DATA"), run.Output);
            Assert.Contains("Log: End PopulateSqlServerCombo", run.Output);
        }
    }
}
