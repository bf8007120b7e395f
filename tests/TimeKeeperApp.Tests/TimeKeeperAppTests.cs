/*
 * Runs Module1.Main against a freshly loaded database and a temporary folder that holds an XML
 * catalog. The constructor reloads the database with load.sh, writes the catalog, points the
 * application setting at the test database and empties the admin tables. Each test then inserts
 * its own configuration rows, runs Main, and checks the rewritten catalog and the ids written to
 * admin_timekeeperapp_log. The last test runs the executable as a separate process whose
 * configuration names a closed port.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Xml;
using Xunit;

namespace TimeKeeperApp.Tests
{
    /// <summary>
    /// Runs Module1.Main against its own DWH database (TimeKeeperApp_Tests, loaded by
    /// Database/dwh/load.sh, reached through the SQL Server stand-in) and its own catalog folder.
    /// Needs PostgreSQL and the SQL Server stand-in running (scripts/start-db.sh).
    /// </summary>
    public class TimeKeeperAppTests : IDisposable
    {
        /// <summary>
        /// Used by both helpers, and also copied into the application settings, so Main and the
        /// test queries read the same database.
        /// </summary>
        const string Rep = "Data Source=127.0.0.1,1433;Initial Catalog=TimeKeeperApp_Tests;User ID=sa;Password=sa";
        /// <summary>
        /// xUnit creates a new instance of the class for each test, so each test gets its own
        /// folder. Dispose deletes that folder again.
        /// </summary>
        readonly string folder = Path.Combine(Path.GetTempPath(), "tk-tests-" + Guid.NewGuid().ToString("N"));

        /// <summary>
        /// The smallest catalog the runs need: one view table, dim_employee, and an Employee
        /// dimension with two visible attributes and no translations or hierarchies, so anything
        /// the tests find in those places was added by Main.
        /// </summary>
        const string Catalog = @"<Database Id=""TkTest"" Name=""TkTest"">
  <DataSources><DataSource Id=""Dwh"" Name=""Dwh"" ConnectionString=""Data Source=127.0.0.1""/></DataSources>
  <DataSourceViews>
    <DataSourceView Id=""Dwh"" Name=""Dwh"" DataSourceID=""Dwh"">
      <Table Name=""dim_employee"">
        <Column Name=""employee_key"" Type=""System.Int32""/>
        <Column Name=""department"" Type=""System.String""/>
        <Column Name=""department_he"" Type=""System.String""/>
      </Table>
    </DataSourceView>
  </DataSourceViews>
  <Dimensions>
    <Dimension Id=""Employee"" Name=""Employee"">
      <Attributes>
        <Attribute Id=""Employee"" Name=""Employee"" Usage=""Key"" AttributeHierarchyVisible=""true"" KeyTable=""dim_employee"" KeyColumn=""employee_key""/>
        <Attribute Id=""Department"" Name=""Department"" AttributeHierarchyVisible=""true"" KeyTable=""dim_employee"" KeyColumn=""department""/>
      </Attributes>
    </Dimension>
  </Dimensions>
</Database>";

        public TimeKeeperAppTests()
        {
            // Walks up from the output directory to the repository root that holds
            // Database/dwh/load.sh. If no such root exists, GetDirectoryName eventually returns
            // null and Path.Combine throws.
            string root = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(root, "Database/dwh/load.sh"))) root = Path.GetDirectoryName(root);
            Process p = Process.Start(new ProcessStartInfo("bash", Path.Combine(root, "Database/dwh/load.sh") + " TimeKeeperApp_Tests") { UseShellExecute = false });
            p.WaitForExit();
            Assert.Equal(0, p.ExitCode);
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "TkTest.xml"), Catalog);
            // Main takes its database connection from this setting.
            My.MySettings.Default.Rep_ConnectionString = Rep;
            // Clears the log and every configuration table, so each test starts from only the rows
            // it inserts itself.
            Sql("delete from dbo.admin_timekeeperapp_log; delete from dbo.admin_olap_connection; delete from dbo.admin_olap_attributes;" +
                " delete from dbo.admin_olap_attribute_translations; delete from dbo.admin_olap_hierarchies; delete from dbo.admin_olap_hierarchy_levels");
        }

        public void Dispose()
        {
            Directory.Delete(folder, true);
        }

        static void Sql(string text, params object[] values)
        {
            using (var con = new SqlConnection(Rep))
            {
                con.Open();
                var cmd = new SqlCommand(text, con);
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Returns the logged ids in the order of their log_date, which is the order the run wrote
        /// them.
        /// </summary>
        static List<int> LoggedSteps()
        {
            var steps = new List<int>();
            using (var con = new SqlConnection(Rep))
            {
                con.Open();
                SqlDataReader r = new SqlCommand("select id from dbo.admin_timekeeperapp_log order by log_date", con).ExecuteReader();
                while (r.Read()) steps.Add(Convert.ToInt32(r[0]));
            }
            return steps;
        }

        [Fact]
        public void RunHidesTheAttributeAddsItsTranslationAndBuildsTheHierarchy()
        {
            // The connection string names the temporary folder, and the database name TkTest
            // matches TkTest.xml in it, so Main edits that file.
            Sql("insert into dbo.admin_olap_connection (olap_connection_string, olap_db_name) values (@p0, 'TkTest')", "Data Source=" + folder);
            // Marks Department with 0 in its third column; afterwards the test expects
            // AttributeHierarchyVisible to read "false".
            Sql("insert into dbo.admin_olap_attributes values ('Employee', 'Department', 0, 'dim_employee', 'department', 'department_he')");
            Sql("insert into dbo.admin_olap_attribute_translations values ('Employee', 'Department', 1, 1037, @p0)", "מחלקה");
            Sql("insert into dbo.admin_olap_hierarchies values ('Employee', 'By Department')");
            // The levels are numbered 1 and 2, and the rewritten catalog must list Department
            // before Employee in that same order.
            Sql("insert into dbo.admin_olap_hierarchy_levels values ('Employee', 'By Department', 1, 'Department', 'Department'), ('Employee', 'By Department', 2, 'Employee', 'Employee')");

            Module1.Main();

            var doc = new XmlDocument();
            doc.Load(Path.Combine(folder, "TkTest.xml"));
            var att = (XmlElement)doc.SelectSingleNode("//Dimension[@Name='Employee']/Attributes/Attribute[@Name='Department']");
            Assert.Equal("false", att.GetAttribute("AttributeHierarchyVisible"));
            Assert.Equal("מחלקה", ((XmlElement)att.SelectSingleNode("Translations/Translation[@Language='1037']")).GetAttribute("Caption"));
            XmlNodeList levels = doc.SelectNodes("//Dimension[@Name='Employee']/Hierarchies/Hierarchy[@Name='By Department']/Levels/Level");
            Assert.Equal(2, levels.Count);
            Assert.Equal("Department", ((XmlElement)levels[0]).GetAttribute("SourceAttributeID"));
            Assert.Equal("Employee", ((XmlElement)levels[1]).GetAttribute("SourceAttributeID"));
            // A successful run logs exactly the ids 3, 4 and 6, in that order.
            Assert.Equal(new List<int> { 3, 4, 6 }, LoggedSteps());
        }

        [Fact]
        public void UnknownOlapDatabaseLogsStep5()
        {
            // The folder has no catalog for NoSuchDb, and the run is expected to log 5 and then 6.
            Sql("insert into dbo.admin_olap_connection (olap_connection_string, olap_db_name) values (@p0, 'NoSuchDb')", "Data Source=" + folder);

            Module1.Main();

            Assert.Equal(new List<int> { 5, 6 }, LoggedSteps());
        }

        [Fact]
        public void TableMissingFromTheDsvLogsSteps7And8AndTheRunGoesOn()
        {
            Sql("insert into dbo.admin_olap_connection (olap_connection_string, olap_db_name) values (@p0, 'TkTest')", "Data Source=" + folder);
            // The table dim_department is not in the data source view, and this attribute also
            // carries two translations.
            Sql("insert into dbo.admin_olap_attributes values ('Employee', 'Department', 1, 'dim_department', 'department', 'department_he')");
            Sql("insert into dbo.admin_olap_attribute_translations values ('Employee', 'Department', 1, 1037, 'a'), ('Employee', 'Department', 2, 1033, 'b')");

            Module1.Main();

            // Ids 7 and 8 come first, and the run still goes on to log the ids of a normal run.
            Assert.Equal(new List<int> { 7, 8, 3, 4, 6 }, LoggedSteps());
        }

        [Fact]
        public void UnreachableDatabaseEndsTheRunWithEntry1OnTheConsole()
        {
            // Run as its own process: its configuration names a port that nothing listens on.
            var listener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            listener.Start();
            int port = ((System.Net.IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            // The executable and its library are copied next to a configuration file written just
            // for this run.
            foreach (string file in new[] { "TimeKeeperApp.exe", "Microsoft.AnalysisServices.dll" })
                File.Copy(Path.Combine(bin, file), Path.Combine(folder, file));
            string root = bin;
            while (!File.Exists(Path.Combine(root, "TimeKeeperApp/App.config"))) root = Path.GetDirectoryName(root);
            File.WriteAllText(Path.Combine(folder, "TimeKeeperApp.exe.config"),
                File.ReadAllText(Path.Combine(root, "TimeKeeperApp/App.config")).Replace("127.0.0.1,1433", "127.0.0.1," + port));

            Process p = Process.Start(new ProcessStartInfo("mono", "TimeKeeperApp.exe") { UseShellExecute = false, WorkingDirectory = folder, RedirectStandardError = true });
            // Standard error is read to the end before WaitForExit, so a full pipe buffer cannot
            // block the child process.
            string error = p.StandardError.ReadToEnd();
            p.WaitForExit();

            // The process must end with exit code 1 and this exact message on standard error.
            Assert.Equal(1, p.ExitCode);
            Assert.Equal("Can't connect to SQL database! Check the Olap_Roles.exe.Config File to edit the connection string...", error.Trim());
        }
    }
}
