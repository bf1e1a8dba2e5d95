// Example: plays the dashboard admin tool's part on a settings folder (one holding App_Data).
// Usage: DashboardsExample.exe <settings folder> <database> <server> [SQL of the new item]
// An empty server means a FoxPro data folder named by <database>.
using System;
using Pegasus.DashboardsInterface;

static class Program
{
    static int Main(string[] Args)
    {
        // Fewer than three arguments print the usage and exit with 2; a failed SQL test later
        // exits with 1, and success exits with 0.
        if (Args.Length < 3)
        {
            Console.Error.WriteLine("usage: DashboardsExample <settings folder> <database> <server> [SQL]");
            return 2;
        }
        string Sql = Args.Length > 3 ? Args[3] : "Select region, name, balance From customers Where balance > 0";

        DashboardsInterface Dashboards = new DashboardsInterface(Args[0], Args[1], Args[2]);
        if (Dashboards.UpgradeRequired())
        {
            Dashboards.Upgrade();
            Console.WriteLine("Settings upgraded");
        }

        // The first call passes true and later calls pass false; an empty id ends the listing.
        for (string Id = Dashboards.ReadDashboardItems(true, "", false); Id != ""; Id = Dashboards.ReadDashboardItems(false, "", false))
            Console.WriteLine("{0}  {1}  ({2})", Id, Dashboards.GetDashboardItemTitle(Id), Dashboards.GetDashboardItemTypeDescription(Id));

        // The id is "C" followed by the clock's tick count, so runs at different moments add
        // different items.
        string Custom = "C" + DateTime.Now.Ticks;
        Dashboards.AddDashboardItem("\u0001" + Custom + "\u0001Positive balances\u0001Customers in credit\u00016001");
        Console.WriteLine("Added {0} \"{1}\" from 6001, group {2}", Custom, Dashboards.GetDashboardItemTitle(Custom), Dashboards.GetDashboardItemGroup(Custom));

        string Error = Dashboards.TestSQL(Sql);
        Console.WriteLine("TestSQL: {0}", Error == "" ? "OK" : Error);
        // On an SQL error the new item is left without a query.
        if (Error != "")
            return 1;

        Dashboards.UpdateDashboardItemDataDetails(Custom, Sql, "", "", "", "#", true, true);
        Console.WriteLine("Fields: {0}", Dashboards.GetDashboardItemFields(Custom, false).Replace('\u0001', ' ').Trim());
        Console.WriteLine("Types: {0}", Dashboards.GetSqlTypes(Sql));
        for (int Column = 1; Column <= Dashboards.GetDashboardItemGridCount(Custom); Column++)
            Console.WriteLine("Column {0}: {1}", Column, Dashboards.GetDashboardItemGridLabel(Custom, Column));
        return 0;
    }
}
