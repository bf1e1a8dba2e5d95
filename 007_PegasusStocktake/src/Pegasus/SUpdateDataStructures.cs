/*
 * Creates and upgrades the program's SQL Server database with SQL scripts embedded as assembly
 * resources, connecting with Windows integrated security. One static connection is shared and
 * guarded by two flags. Each RunCommand defines it, opens it, runs one statement, and then closes
 * and drops it in a finally block. CreateDatabase issues CREATE DATABASE against master and then
 * runs the Create10000 script inside the new database. UpdateDatabase reads the stored version
 * from preferences, applies each upgrade step in order, and records the new version after each
 * step. CreationText and UpgradeText hold the last status messages.
 */
using System.Data.SqlClient;
using System.IO;
using System.Reflection;

namespace Pegasus
{
  namespace Stocktake
  {
    static class SUpdateDataStructures
    {
      private static SqlConnection connection;
      private static bool connectionDefined;
      /// <summary>
      /// These flags stop a second Define or Open call from replacing or reopening the current
      /// connection.
      /// </summary>
      private static bool connectionOpened;

      internal static string CreationText { get; private set; }
      internal static string UpgradeText { get; private set; }


      static SUpdateDataStructures()
      {
        connectionDefined = false;
        connectionOpened = false;

        CreationText = string.Empty;
        UpgradeText = string.Empty;
      }

      private static void DefineConnection(string serverName)
      {
        // If a connection is already defined, it is kept and the server name given here is
        // ignored.
        if (!connectionDefined)
        {
          var strConn
            = "Persist Security Info=False;Integrated Security=true;Initial Catalog=master;server=" + serverName;

          connection = new SqlConnection(strConn);
          connectionDefined = true;
        }
      }

      private static void DefineConnection(string serverName, string databaseName)
      {
        if (!connectionDefined)
        {
          var strConn
            = "Persist Security Info=False;Integrated Security=true;Initial Catalog=" + databaseName + ";server=" + serverName;

          connection = new SqlConnection(strConn);
          connectionDefined = true;
        }
      }

      private static void UndefineConnection()
      {
        if (connectionDefined)
        {
          // The connection is closed before the reference is dropped.
          CloseConnection();
          connection = null;
          connectionDefined = false;
        }
      }

      private static void OpenConnection()
      {
        if (!connectionOpened)
        {
          connection.Open();
          connectionOpened = true;
        }
      }

      private static void CloseConnection()
      {
        if (connectionOpened)
        {
          connection.Close();
          connectionOpened = false;
        }
      }

      /// <summary>
      /// Each command opens and then drops its own connection, also when it fails, so the
      /// master-catalog and database-catalog overloads never share one.
      /// </summary>
      private static int RunCommand(string serverName, string commandStatement)
      {
        DefineConnection(serverName);
        var rowsAffected = 0;
        try
        {
          OpenConnection();
          var cmd = new SqlCommand(commandStatement, connection);
          // The row count from ExecuteNonQuery is returned; an exception skips the return but
          // still runs the finally block.
          rowsAffected = cmd.ExecuteNonQuery();
        }
        finally
        {
          CloseConnection();
          UndefineConnection();
        }

        return rowsAffected;
      }

      private static int RunCommand(string serverName, string databaseName, string commandStatement)
      {
        DefineConnection(serverName, databaseName);
        var rowsAffected = 0;
        try
        {
          OpenConnection();
          var cmd = new SqlCommand(commandStatement, connection);
          rowsAffected = cmd.ExecuteNonQuery();
        }
        finally
        {
          CloseConnection();
          UndefineConnection();
        }

        return rowsAffected;
      }

      private static string QuoteName(string name)
      {
        // Wraps the name in square brackets and doubles any closing bracket inside it. For
        // example, My]Db becomes [My]]Db], and null becomes [].
        return "[" + (name ?? string.Empty).Replace("]", "]]") + "]";
      }

      private static string GetSQLResource(string resourceCode)
      {
        string sqlCommand = string.Empty;

        try
        {
          // The resource name is built from the code; for example, Create10000 maps to
          // Pegasus.Stocktake.SQLScripts.Create10000.sql. A missing resource or a read error gives
          // an empty string.
          var stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("Pegasus.Stocktake.SQLScripts." + resourceCode + ".sql");

          if (stream != null)
          {
            using (var reader = new StreamReader(stream))
              sqlCommand = reader.ReadToEnd();
          }
        }
        catch
        {
          sqlCommand = string.Empty;
        }

        return sqlCommand;

      }

      internal static bool CreateDatabase(string serverName, string databaseName)
      {
        bool created = false;

        string dbDecl = "CREATE DATABASE " + QuoteName(databaseName);
        // A count of -1 counts as not created and any other count, 0 included, as created. The
        // next line overwrites this, so only the script's result is returned.
        created = (RunCommand(serverName, dbDecl) == -1) ? false : true;

        // Every [@@@] placeholder in the script is replaced with the quoted database name.
        string sql10000 = GetSQLResource("Create10000").Replace("[@@@]", QuoteName(databaseName));
        created = (RunCommand(serverName, databaseName, sql10000) == -1) ? false : true;

        // Set once both commands return; an exception from either one leaves the method without
        // setting it.
        SUpdateDataStructures.CreationText = string.Format("Created database '{0}' on '{1}'", databaseName, serverName);

        return created;
      }

      internal static bool UpdateDatabase(string serverName, string databaseName)
      {
        // The version the upgrade chain ends at.
        var currentVersion = "1.20.00";

        bool updated = false;

        // The database version is kept in the preferences under Database / Version.
        string dbVersion = SPreferences.GetPreference("Database", "Version");

        //===========================================================================
        // Check for a version number to upgrade

        if (dbVersion == currentVersion)
        {
          // Already current, so no script runs and the result is true.
          updated = true;
        }

        //===========================================================================
        // Version updates
        if (dbVersion == "1.00.00")
        {
          var sqlUpgrade = GetSQLResource("Upgrade10000to11000").Replace("[@@@]", QuoteName(databaseName));
          // The row count is not checked; a failing script shows only as an exception leaving this
          // method.
          RunCommand(serverName, databaseName, sqlUpgrade);

          sqlUpgrade = GetSQLResource("pgspNextIDGet").Replace("[@@@]", QuoteName(databaseName));
          RunCommand(serverName, databaseName, sqlUpgrade);

          // The version is stored after each step, so a chain stopped by an exception starts again
          // from the last finished version.
          SPreferences.SetPreference("Database", "Version", "1.10.00");
          SUpdateDataStructures.UpgradeText = string.Format("Database '{0}' on '{1}' set to Version 1.10.00", databaseName, serverName);
          updated = true;
          dbVersion = "1.10.00";
        }

        if (dbVersion == "1.10.00")
        {
          var sqlUpgrade = GetSQLResource("Upgrade11000to12000").Replace("[@@@]", QuoteName(databaseName));
          RunCommand(serverName, databaseName, sqlUpgrade);
          SPreferences.SetPreference("Database", "Version", "1.20.00");
          SUpdateDataStructures.UpgradeText = string.Format("Database '{0}' on '{1}' set to Version 1.20.00", databaseName, serverName);
          updated = true;
          dbVersion = "1.20.00";
        }


        // Any stored version outside the known ones, an empty one included, runs no script and
        // ends here.
        if (!updated)
        {
          SStandardDialogs.MessageBoxOKOnly("Pegasus Stocktake", "Could not upgrade database to new version.");
        }
        return updated;
      }
    }
  }
}
