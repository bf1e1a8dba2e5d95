using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Pegasus.DashboardsInterface;
using Xunit;

// Globals (server, database) is static: the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Pegasus.DashboardsInterface.Tests
{
    public class DashboardsInterfaceTests
    {
        /// <summary>
        /// The id of the dashboard in the shipped App_Data that the tests read as titled "Standard"
        /// and whose details list its items.
        /// </summary>
        const string Standard = "600000000000000001";

        // A fresh settings folder holding a copy of the shipped App_Data.
        static string NewFolder()
        {
            // Each call gets its own folder name, so tests never share settings files.
            string Folder = Path.Combine(Path.GetTempPath(), "dash" + Guid.NewGuid().ToString("N"));
            string Source = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data");
            Directory.CreateDirectory(Path.Combine(Folder, "App_Data"));
            // Only the top-level files of App_Data are copied; subfolders are not.
            foreach (string File in Directory.GetFiles(Source))
                System.IO.File.Copy(File, Path.Combine(Folder, "App_Data", Path.GetFileName(File)));
            return Folder;
        }

        static DashboardsInterface Open(string Folder, string Server = "localhost")
        {
            // Folder is the root that holds App_Data, the database is "company", and Server
            // defaults to "localhost". Passing an empty server, as
            // UserFilters_FoxProInHavingSqlServerInWhere does, gives the FoxPro behaviour.
            return new DashboardsInterface(Folder, "company", Server);
        }

        /// <summary>
        /// Null until the first OpenDb call. It is static, so one database process serves every
        /// test in the run.
        /// </summary>
        static string SqlServer;

        // The SQL Server stand-in (stubs/SqlServer, built with the solution) on a free port, with a
        // company database holding a customers table; the OLE DB stand-in logs in through OLEDB_SQLCLIENT.
        static DashboardsInterface OpenDb(string Folder)
        {
            if (SqlServer == null)
            {
                string Root = AppDomain.CurrentDomain.BaseDirectory;
                // Walks up from the test binary folder until a parent holds stubs/SqlServer/bin.
                // TrimEnd('/') drops a trailing slash so that GetDirectoryName moves up a level
                // instead of only stripping the slash.
                while (!Directory.Exists(Path.Combine(Root, "stubs", "SqlServer", "bin")))
                    Root = Path.GetDirectoryName(Root.TrimEnd('/'));
                // When several builds exist under bin, the most recently written SqlServer.dll is
                // used.
                string Dll = Directory.GetFiles(Path.Combine(Root, "stubs", "SqlServer", "bin"), "SqlServer.dll", SearchOption.AllDirectories).OrderByDescending(File.GetLastWriteTimeUtc).First();
                string Data = Path.Combine(Path.GetTempPath(), "dashdb" + Guid.NewGuid().ToString("N"));
                // The arguments are port 0 (so the process chooses a free port), a new data
                // folder, and the login as user:password.
                Process Process = Process.Start(new ProcessStartInfo("dotnet", string.Format("\"{0}\" 0 \"{1}\" dash:Dash1word", Dll, Data)) { UseShellExecute = false, RedirectStandardOutput = true });
                // Kill is wrapped in a try because the process may already have exited. The
                // handler is hooked on both DomainUnload and ProcessExit so the process is stopped
                // however the test host ends.
                EventHandler Stop = (Sender, Args) => { try { Process.Kill(); } catch (Exception) { } };
                AppDomain.CurrentDomain.DomainUnload += Stop;
                AppDomain.CurrentDomain.ProcessExit += Stop;
                // ReadLine blocks until the process prints its first line, so the Run calls below
                // never race its startup. The server address is the last word of that line.
                string Server = Process.StandardOutput.ReadLine().Split(' ').Last();
                // Both Run below and the OLE DB layer used by the library read this variable.
                Environment.SetEnvironmentVariable("OLEDB_SQLCLIENT", "Data Source=" + Server + ";User ID=dash;Password=Dash1word");

                // The database is created through master because company does not exist yet.
                Run("master", "CREATE DATABASE company");
                Run("company", "CREATE TABLE customers (account varchar(8), name varchar(40), region varchar(20), balance numeric(12,2), orders int, opened datetime)");
                // Three rows in all: two North and one South, with a positive, a negative and a
                // zero balance. Later tests expect the region choices North, South and the names
                // Alpha, Beta, Gamma.
                Run("company", "INSERT INTO customers VALUES (@Account, @Name, @Region, @Balance, @Orders, @Opened)", "A1", "Alpha", "North", 120.5, 4, new DateTime(2024, 1, 2));
                Run("company", "INSERT INTO customers VALUES (@Account, @Name, @Region, @Balance, @Orders, @Opened)", "B2", "Beta", "South", -30.0, 1, new DateTime(2024, 2, 3));
                Run("company", "INSERT INTO customers VALUES (@Account, @Name, @Region, @Balance, @Orders, @Opened)", "C3", "Gamma", "North", 0.0, 0, new DateTime(2024, 3, 4));
                // SqlServer is assigned only after seeding finishes, so a failure before this line
                // leaves it null and the next OpenDb starts over.
                SqlServer = Server;
            }
            return Open(Folder, SqlServer);
        }

        static void Run(string Database, string Sql, params object[] Values)
        {
            // Adds an Initial Catalog to the shared string to choose which database to use.
            using (SqlConnection Connection = new SqlConnection(Environment.GetEnvironmentVariable("OLEDB_SQLCLIENT") + ";Initial Catalog=" + Database))
            {
                Connection.Open();
                SqlCommand Command = new SqlCommand(Sql, Connection);
                // Values bind to these names by position, so callers pass at most six values in
                // this order.
                string[] Names = { "@Account", "@Name", "@Region", "@Balance", "@Orders", "@Opened" };
                for (int Index = 0; Index < Values.Length; Index++)
                    Command.Parameters.AddWithValue(Names[Index], Values[Index]);
                Command.ExecuteNonQuery();
            }
        }

        static string D(params string[] Parts)
        {
            return "\u0001" + string.Join("\u0001", Parts);
        }

        [Fact]
        public void Start_LoadsTheSettingsBothWays()
        {
            string Folder = NewFolder();
            // The shipped settings hold two items, 6001 and 6002.
            Assert.Equal(2, Open(Folder).DashboardItems.Count);

            DashboardsInterface Dashboards = new DashboardsInterface();
            // This uses the parameterless constructor with Initialise. A company name padded with
            // spaces and an empty server still load the same settings.
            Dashboards.Initialise(Folder, " company ", "");
            Assert.Equal("Standard", Dashboards.GetDashboardTitle(Standard));
            Assert.False(Dashboards.UpgradeRequired());
        }

        [Fact]
        public void Upgrade_RewritesOldSettings()
        {
            string Folder = NewFolder(), Data = Path.Combine(Folder, "App_Data");
            File.Delete(Path.Combine(Data, "UserAdminGroups.xml"));
            // Deleting UserAdminGroups.xml and renaming item 6002 to 7002 make the settings look
            // old. Upgrade then restores item 6002 and adds an Administrators group.
            File.WriteAllText(Path.Combine(Data, "DashboardItems.xml"), File.ReadAllText(Path.Combine(Data, "DashboardItems.xml")).Replace("<Id>6002<", "<Id>7002<"));

            DashboardsInterface Dashboards = Open(Folder);
            Assert.True(Dashboards.UpgradeRequired());
            Dashboards.Upgrade();

            Dashboards = Open(Folder);
            Assert.False(Dashboards.UpgradeRequired());
            Assert.True(Dashboards.DashboardItemExists("6002"));
            Assert.Equal("Administrators", Dashboards.UserAdminGroups[0].Name);
        }

        [Fact]
        public void ReadDashboardItems_FiltersByGroupAndPublishable()
        {
            DashboardsInterface Dashboards = Open(NewFolder());
            // A true first argument starts from the first item and false continues from the last
            // item returned: 6001, then 6002, then "" when no items are left. Group "NR" matches
            // nothing.
            Assert.Equal("6001", Dashboards.ReadDashboardItems(true, "", false));
            Assert.Equal("6002", Dashboards.ReadDashboardItems(false, "", false));
            Assert.Equal("", Dashboards.ReadDashboardItems(false, "", false));
            Assert.Equal("", Dashboards.ReadDashboardItems(true, "NR", false));

            // Emptying the SQL of 6001 makes it unpublishable, so asking for publishable items in
            // group S skips it and returns 6002.
            Dashboards.DataSources.Find("6001").ADO.SqlSelect = "";
            Assert.Equal("6002", Dashboards.ReadDashboardItems(true, "S", true));
        }

        [Fact]
        public void ItemFacts_AreReadFromTheSettings()
        {
            DashboardsInterface Dashboards = Open(NewFolder());
            // Item ids are found by title regardless of case.
            Assert.Equal("6002", Dashboards.GetDashboardItemId("balances by region"));
            Assert.Equal("Customer Balances", Dashboards.GetDashboardItemTitle("6001"));
            Assert.Equal("Balance of each customer", Dashboards.GetDashboardItemDescription("6001"));
            Assert.Equal(1, Dashboards.GetDashboardItemType("6001"));
            Assert.Equal("Multi Series", Dashboards.GetDashboardItemTypeDescription("6002"));
            Assert.Equal("S", Dashboards.GetDashboardItemGroup("6001"));
            Assert.Equal("Sales Ledger", Dashboards.GetDashboardItemModule("6001", "S"));
            Assert.Equal("Select account, name, balance From customers", Dashboards.GetDashboardItemSqlSelect("6001"));
            Assert.Equal(3, Dashboards.GetDashboardItemGridCount("6001"));
            // Grid columns are numbered from 1, so column 3 of the three is Balance.
            Assert.Equal("Balance", Dashboards.GetDashboardItemGridLabel("6001", 3));
            Assert.True(Dashboards.DashboardItemIsStandard("6001") && Dashboards.DashboardItemIsPublished("6001") && Dashboards.DashboardItemIsPublishable("6001"));
            Assert.False(Dashboards.DashboardItemIsCustom("6001") || Dashboards.DashboardItemIsNew("6001") || Dashboards.DashboardItemIsSqlEdited("6001"));
            Assert.True(Dashboards.DashboardItemUsesTable("6002", "Customers"));
            // Gives 1 when another item already has the title, and 0 when the only item with that
            // title is the one named.
            Assert.Equal(1, Dashboards.DashboardTitleExists("x1", "Customer Balances"));
            Assert.Equal(0, Dashboards.DashboardTitleExists("6001", "Customer Balances"));
            Assert.False(Dashboards.DashboardItemExists("6003"));
        }

        [Fact]
        public void AddDashboardItem_CopiesTheBaseItem()
        {
            string Folder = NewFolder();
            // The fields are new id, title, description and the id of the item to copy.
            Open(Folder).AddDashboardItem(D("cust1", "Big customers", "Over 1000", "6001"));

            DashboardsInterface Dashboards = Open(Folder);
            // Ids are stored in upper case, while the getters also accept the lower-case id.
            Assert.Equal("CUST1", Dashboards.ReadDashboardItems(true, "S", false));
            Assert.Equal("Big customers", Dashboards.GetDashboardItemTitle("cust1"));
            Assert.Equal("6001", Dashboards.GetDashboardItemDerivation("cust1"));
            Assert.Equal(Dashboards.GetDashboardItemSqlSelect("6001"), Dashboards.GetDashboardItemSqlSelect("cust1"));
            Assert.True(Dashboards.DashboardItemIsCustom("cust1") && Dashboards.DashboardItemIsDerived("cust1"));
            // The new item is also added to the Standard dashboard's details.
            Assert.Contains("CUST1", Dashboards.GetDashboardDetails(Standard));
        }

        [Fact]
        public void UpdateDashboardItem_ChangesTitleAndDescription()
        {
            string Folder = NewFolder();
            Open(Folder).UpdateDashboardItem(D("6001", "Balances", "All customers"));

            DashboardsInterface Dashboards = Open(Folder);
            Assert.Equal("Balances", Dashboards.GetDashboardItemTitle("6001"));
            Assert.Equal("All customers", Dashboards.GetDashboardItemDescription("6001"));
        }

        [Fact]
        public void RemoveDashboardItem_RemovesItEverywhere()
        {
            string Folder = NewFolder();
            Open(Folder).RemoveDashboardItem("6002");

            DashboardsInterface Dashboards = Open(Folder);
            Assert.False(Dashboards.DashboardItemExists("6002"));
            Assert.Null(Dashboards.DataSources.Find("6002"));
            Assert.DoesNotContain("6002", Dashboards.GetDashboardDetails(Standard));
            // "#" is returned once no access group holds the item.
            Assert.Equal("#", Dashboards.UserAccessGroups.DashboardItemGroup("6002"));
        }

        [Fact]
        public void Drilldowns_RoundTripKeepsTheLink()
        {
            DashboardsInterface Dashboards = Open(NewFolder());
            Dashboards.AddDashboardItem(D("drill1", "Customer detail", "", "6001"));
            Assert.True(Dashboards.DashboardItemMayUseDrilldown("6001", "drill1"));

            Dashboards.UpdateDashboardItemDrilldowns("6001", "Account,item,drill1,Account[Account]");
            // The result lists every grid column separated by ';', with the link kept on the
            // Account column.
            Assert.Equal("Account,item,drill1,Account[Account];Name;Balance", Dashboards.GetDashboardItemDrilldowns("6001"));
            Assert.Equal("6001", Dashboards.GetDashboardItemLinkUserId("drill1"));
            // A drilldown already linked from 6001 cannot also be used by 6002.
            Assert.False(Dashboards.DashboardItemMayUseDrilldown("6002", "drill1"));
            Assert.Equal("Customer detail [Custom]", Dashboards.GetDashboardItemDrilldownTitle("drill1"));

            // A link with no parameter fields, as Get gives it back, goes through Update unchanged.
            Dashboards.UpdateDashboardItemDrilldowns("6001", "Account,item,drill1[Account]");
            // Passing Get's output straight back to Update must leave the stored link unchanged.
            Dashboards.UpdateDashboardItemDrilldowns("6001", Dashboards.GetDashboardItemDrilldowns("6001"));
            Assert.Equal("Account,item,drill1[Account];Name;Balance", Dashboards.GetDashboardItemDrilldowns("6001"));
            Assert.True(Dashboards.DashboardItemIsDrilldown("drill1"));
            // An item that serves as a drilldown no longer appears on the Standard dashboard.
            Assert.DoesNotContain("DRILL1", Dashboards.GetDashboardDetails(Standard));
        }

        [Fact]
        public void Dashboards_AddUpdateRemove()
        {
            string Folder = NewFolder();
            DashboardsInterface Dashboards = Open(Folder);
            // Items are listed separated by spaces. After adding dashboard 3, the next free id is
            // 4.
            Dashboards.AddDashboard(D("3", "Sales", "Sales view", "0", "6001 6002", "", "true"));
            Assert.Equal("4", Dashboards.GetDashboardNextId());

            Dashboards = Open(Folder);
            Assert.Equal("3", Dashboards.GetDashboardId("sales"));
            Assert.Equal(D("3", "Sales", "Sales view", "0", "6001 6002", "", "true"), Dashboards.ReadDashboardDetails(0));
            // Adding a dashboard also creates the access group "3S", and removing the dashboard
            // deletes that group.
            Assert.NotNull(Dashboards.UserAccessGroups.Find("3S"));

            Dashboards.UpdateDashboard(D("3", "Sales", "Sales view", "0", "6001", "", "false"));
            Assert.Equal(D("3", "Sales", "Sales view", "0", "6001", "", "false"), Open(Folder).GetDashboardDetails("3"));

            Dashboards.RemoveDashboard("3");
            Dashboards = Open(Folder);
            Assert.Equal("", Dashboards.GetDashboardTitle("3"));
            Assert.Null(Dashboards.UserAccessGroups.Find("3S"));
        }

        [Fact]
        public void ExportAndImport_BringBackAnItem()
        {
            string Folder = NewFolder(), File = Path.Combine(Folder, "export.xml");
            DashboardsInterface Dashboards = Open(Folder);
            Dashboards.AddDashboardItem(D("cust1", "Big customers", "", "6001"));
            // Id lists start with a comma, in both ExportItems and ImportItems.
            Dashboards.ExportItems(",cust1", File);
            Dashboards.RemoveDashboardItem("cust1");

            // An empty string means the file loaded with no clash. Otherwise the clash message is
            // returned.
            Assert.Equal("", Dashboards.LoadImportItems(File));
            Dashboards.ImportItems(",CUST1");

            Dashboards = Open(Folder);
            // The id comes back in the lower case it was created with, even though it is looked up
            // in upper case.
            Assert.Equal("cust1", Dashboards.GetDashboardItemTrueId("CUST1"));
            Assert.Equal("S", Dashboards.GetDashboardItemGroup("cust1"));
            Assert.Equal(Dashboards.GetDashboardItemSqlSelect("6001"), Dashboards.GetDashboardItemSqlSelect("cust1"));
        }

        [Fact]
        public void Import_RefusesAClashAndReadsCustomItems()
        {
            string Folder = NewFolder(), File = Path.Combine(Folder, "export.xml");
            DashboardsInterface Dashboards = Open(Folder);
            Dashboards.AddDashboardItem(D("cust1", "Big customers", "", "6001"));
            Dashboards.ExportItems(",cust1", File);
            Assert.Equal("A chart with the Id 'CUST1' already exists", Dashboards.LoadImportItems(File));

            // Renaming the root element to CustomItems and changing the id leaves the title as the
            // only clash, which is the next thing checked.
            string Custom = System.IO.File.ReadAllText(File).Replace("DashboardItems", "CustomItems").Replace("CUST1", "CUST2");
            System.IO.File.WriteAllText(File, Custom);
            Assert.Equal("A chart with the Title 'Big customers' already exists", Dashboards.LoadImportItems(File));

            System.IO.File.WriteAllText(File, Custom.Replace("Big customers", "Small customers"));
            Assert.Equal("", Dashboards.LoadImportItems(File));
            Dashboards.ImportItems(",CUST2");
            Assert.Equal("Small customers", Open(Folder).GetDashboardItemTitle("cust2"));
        }

        [Fact]
        public void ChartEdit_RoundTripTakesTheEditorsSave()
        {
            string Folder = NewFolder(), Edit = Path.Combine(Folder, "App_Edit"), Items = Path.Combine(Edit, "DashboardItems.xml");
            DashboardsInterface Dashboards = Open(Folder);
            // @VIEWPRIV is a placeholder. ChartEditStart writes 'Y' into the edit copy normally
            // and '' when the id ends with '^', while the stored SQL keeps the placeholder.
            Dashboards.DataSources.Find("6001").ADO.SqlSelect = "Select account, name, balance From customers Where dbo.pgfnviewpriv(private, @VIEWPRIV) = 1";

            Dashboards.ChartEditStart("6001");
            Assert.Contains("pgfnviewpriv(private, 'Y')", File.ReadAllText(Path.Combine(Edit, "DataSources.xml")));
            Dashboards.ChartEditStart("6001^");
            Assert.Contains("pgfnviewpriv(private, '')", File.ReadAllText(Path.Combine(Edit, "DataSources.xml")));
            Assert.Contains("@VIEWPRIV)", Dashboards.GetDashboardItemSqlSelect("6001"));
            // ChartEditStart fills App_Edit with six files for the editor.
            Assert.Equal(6, Directory.GetFiles(Edit).Length);

            File.WriteAllText(Items, File.ReadAllText(Items).Replace("Customer Balances", "Customer Balances (edited)"));
            // The time is moved a minute ahead so the file reads as changed after ChartEditStart
            // even when both writes fall in the same clock tick.
            File.SetLastWriteTime(Items, DateTime.Now.AddMinutes(1));
            Dashboards.ChartEditEnd("6001");
            Assert.Equal("Customer Balances (edited)", Open(Folder).GetDashboardItemTitle("6001"));
        }

        [Fact]
        public void UpdateDashboardItemDataDetails_BuildsTheGridFromTheDatabase()
        {
            string Folder = NewFolder();
            DashboardsInterface Dashboards = OpenDb(Folder);
            Dashboards.AddDashboardItem(D("cust1", "Customers", "", "6001"));
            // The field and type lists are empty here, so the columns come from the database:
            // varchar, int and datetime columns map to string, number and datetime. The last two
            // flags force the grid rebuild and leave the SQL unmarked as edited.
            Dashboards.UpdateDashboardItemDataDetails("cust1", "Select region, name, orders, opened From customers", "", "", "", "#", true, false);

            Dashboards = Open(Folder);
            Grid Grid = Dashboards.DashboardItems.Find("cust1").Grid;
            Assert.Equal(new[] { "Region", "Name", "Orders", "Opened" }, Grid.Select(Column => Column.Label));
            Assert.Equal(new[] { "string", "string", "number", "datetime" }, Grid.Select(Column => Column.FieldType));
            Assert.Equal("Select region, name, orders, opened From customers", Dashboards.GetDashboardItemSqlSelect("cust1"));
            Assert.Equal(4, Dashboards.DataSources.Find("cust1").Fields.Count);
        }

        [Fact]
        public void UpdateDashboardItemDataDetails_RebuiltStatementKeepsHavingBeforeOrderBy()
        {
            DashboardsInterface Dashboards = OpenDb(NewFolder());
            Dashboards.AddDashboardItem(D("reg1", "Regions", "", "6002"));
            // The statement is rebuilt with Having still before Order By, and TestSQL returns ""
            // because the stored statement runs. The two aggregate columns become the data sets.
            Dashboards.UpdateDashboardItemDataDetails("reg1", "Select region, Sum(balance) As total, Count(*) As n From customers Group By region Having Count(*) > 1 Order By region", "", "", "", "#", true, true);

            string Stored = Dashboards.GetDashboardItemSqlSelect("reg1");
            Assert.EndsWith("Having Count(*) > 1 Order By region", Stored);
            Assert.Equal("", Dashboards.TestSQL(Stored));
            Assert.Equal(new[] { "total", "n" }, Dashboards.DashboardItems.Find("reg1").Chart.DataSets.Select(Set => Set.ValueField));
        }

        [Fact]
        public void TestSQL_ReportsTheProblem()
        {
            DashboardsInterface Dashboards = OpenDb(NewFolder());
            Assert.Equal("", Dashboards.TestSQL("Select name From customers Where region = 'North'"));
            // A statement other than Select is refused before it is run.
            Assert.Equal("Only SQL Select statements are allowed", Dashboards.TestSQL("delete from customers"));
            Assert.StartsWith("Invalid column name 'nosuch'.", Dashboards.TestSQL("Select nosuch From customers"));

            // FoxPro mode: the data folder names the database.
            Dashboards = new DashboardsInterface(NewFolder(), Path.Combine(Path.GetTempPath(), "company"), "");
            Assert.Equal("", Dashboards.TestSQL("Select name From customers"));
        }

        [Fact]
        public void ColumnDetails_ComeFromTheDatabase()
        {
            DashboardsInterface Dashboards = OpenDb(NewFolder());
            // One letter for each column: varchar gives C, int gives N and datetime gives D. Sum
            // and Count also give N.
            Assert.Equal("CND", Dashboards.GetSqlTypes("Select name, orders, opened From customers"));
            Assert.Equal("CNN", Dashboards.GetSqlTypes("Select region, Sum(balance) As total, Count(*) As n From customers Group By region"));
            Dashboards.DataSources.Find("6001").ADO.SqlSelect = "Select account, name, orders From customers";
            Assert.Equal("\u0001Account\u0001Name\u0001Orders", Dashboards.GetDashboardItemFields("6001", false));
            // With true, the numeric Orders column is left out.
            Assert.Equal("\u0001Account\u0001Name", Dashboards.GetDashboardItemFields("6001", true));
            // The distinct region values across the three rows, in order: North, South.
            Assert.Equal("\u0001North\u0001South", Dashboards.GetDashboardItemChoices("6002", "region"));
        }

        [Fact]
        public void ColumnDetails_ReadAgainAfterAFailedQuery()
        {
            DashboardsInterface Dashboards = OpenDb(NewFolder());
            // A failed query must not leave the reader unusable; the next call still returns its
            // result.
            Assert.ThrowsAny<Exception>(() => Dashboards.GetSqlTypes("Select nosuch From customers"));
            Assert.Equal("CN", Dashboards.GetSqlTypes("Select name, orders From customers"));
            Assert.ThrowsAny<Exception>(() => Dashboards.GetDashboardItemChoices("6002", "nosuch"));
            Assert.Equal("\u0001North\u0001South", Dashboards.GetDashboardItemChoices("6002", "region"));
        }

        [Fact]
        public void UserFilters_ReadersSeeTheFilteredItem()
        {
            DashboardsInterface Dashboards = OpenDb(NewFolder());
            Dashboards.DataSources.Find("6001").ADO.SqlSelect = "Select account, name, orders From customers";
            Dashboards.UpdateDashboardItemUserFilters("6001", "Name");

            Assert.Equal("Name", Dashboards.GetDashboardItemUserFiltersField("6001"));
            // Only the non-numeric columns are offered for user filters.
            Assert.Equal("\u0001Account\u0001Name", Dashboards.GetDashboardItemUserFiltersFields("6001"));
            Assert.Equal("\u0001Alpha\u0001Beta\u0001Gamma", Dashboards.GetDashboardItemUserFiltersFieldChoices("6001", "name"));
        }

        [Fact]
        public void DataDetails_GridRebuiltOnlyWhenForcedOrNoSqlYet()
        {
            DashboardsInterface Dashboards = Open(NewFolder());
            // Both flags are false and the item already has SQL, so the grid keeps its three
            // columns.
            Dashboards.UpdateDashboardItemDataDetails("6001", "Select account, region From customers", ",account,region", ",C,C", "", "#", false, false);
            Assert.Equal(3, Dashboards.GetDashboardItemGridCount("6001"));

            Dashboards.UpdateDashboardItemDataDetails("6001", "Select cust_name, balance From customers", ",cust_name,balance", ",C,N", "", "#", true, true);
            Assert.Equal(2, Dashboards.GetDashboardItemGridCount("6001"));
            // Labels are made from field names, so cust_name becomes CustName.
            Assert.Equal("CustName", Dashboards.GetDashboardItemGridLabel("6001", 1));
            Assert.True(Dashboards.DashboardItemIsSqlEdited("6001"));

            Dashboards.AddDashboardItem(D("new1", "New", "", "6002"));
            // With no SQL yet, the first data details call builds the chart even without the force
            // flag, and the single N field becomes the one data set.
            Dashboards.DataSources.Find("NEW1").ADO.SqlSelect = "";
            Dashboards.UpdateDashboardItemDataDetails("new1", "Select region, balance From customers", ",region,balance", ",C,N", "", "#", false, false);
            Assert.Equal("balance", Dashboards.DashboardItems.Find("new1").Chart.DataSets.Single().ValueField);
        }

        [Fact]
        public void DataDetails_MultiSeriesSetsOnlyFromNumericFields()
        {
            DashboardsInterface Dashboards = Open(NewFolder());
            // The first field, region, becomes the category. Only the N fields, balance and
            // customers, become data sets, coloured in the order shown.
            Dashboards.UpdateDashboardItemDataDetails("6002", "Select region, balance, name, customers From totals", ",region,balance,name,customers", ",C,N,C,N", "", "#", true, false);

            ItemChart Chart = Dashboards.DashboardItems.Find("6002").Chart;
            Assert.Equal("region", Chart.CategoryField);
            Assert.Equal(new[] { "balance", "customers" }, Chart.DataSets.Select(Set => Set.ValueField));
            Assert.Equal(new[] { "00FF00", "FF0000" }, Chart.DataSets.Select(Set => Set.Color));
        }

        [Fact]
        public void DataDetails_GroupNOnNacntBecomesRAndHashKeepsTheGroup()
        {
            DashboardsInterface Dashboards = Open(NewFolder());
            Dashboards.AddDashboardItem(D("nom1", "Nominal", "", "6001"));
            // Group N on a query over nacnt is stored as R, in both the item and its access group.
            // A later "#" keeps R, and N on another table stays N.
            Dashboards.UpdateDashboardItemDataDetails("nom1", "Select code, balance From nacnt", ",code,balance", ",C,N", "", "N", true, false);
            Assert.Equal("R", Dashboards.GetDashboardItemGroup("nom1"));
            Assert.Equal("R", Dashboards.UserAccessGroups.DashboardItemGroup("nom1"));

            Dashboards.UpdateDashboardItemDataDetails("nom1", "Select code From nacnt", ",code", ",C", "", "#", true, false);
            Assert.Equal("R", Dashboards.GetDashboardItemGroup("nom1"));
            Dashboards.UpdateDashboardItemDataDetails("nom1", "Select name From customers", ",name", ",C", "", "N", true, false);
            Assert.Equal("N", Dashboards.GetDashboardItemGroup("nom1"));
        }

        [Fact]
        public void UserFilters_FoxProInHavingSqlServerInWhere()
        {
            string Folder = NewFolder();
            DashboardsInterface Dashboards = Open(Folder, "");
            Dashboards.UpdateDashboardItemUserFilters("6001", "Name");
            // With an empty server, the filter is added as a Having clause. With a server, it goes
            // in a Where clause as dbo.pgfnuserfilter(...) = 1.
            Assert.Equal("Select account, name, balance From customers Having pgfnuserfilter(Name, '6001', 'Name', @USERID)", Dashboards.GetDashboardItemSqlSelect("6001"));
            Assert.Equal("Name", Dashboards.GetDashboardItemUserFiltersField("6001"));

            Dashboards = Open(NewFolder());
            Dashboards.UpdateDashboardItemUserFilters("6001", "Name");
            Dashboards.UpdateDashboardItemUserFilters("6001", "Account");
            // The second call replaces the first filter. The column is written as spelled in the
            // select list, here account.
            Assert.Equal("Select account, name, balance From customers Where dbo.pgfnuserfilter(account, '6001', 'Account', @USERID) = 1", Dashboards.GetDashboardItemSqlSelect("6001"));
            Assert.Equal("Account", Dashboards.GetDashboardItemUserFiltersField("6001"));
        }
    }
}
