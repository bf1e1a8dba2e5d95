using System;
using System.Data;
using System.Data.OleDb;

/* Stocktake Database API
 * 
 * 
 */
namespace Pegasus.Stocktake {
    /// <summary>
    /// A single shared OleDbConnection is used for all calls. The two flags mirror its state, and
    /// each method opens the connection and then closes it again, except for the NoStateChange and
    /// GetSingleString paths, which leave an already-open connection alone.
    /// </summary>
    internal static class SStocktakeDatabase {

        private static OleDbConnection connection;
        private static bool connectionDefined = false;
        private static bool connectionOpened = false;

        /// <summary>
        /// Tests the connection to the Stocktake database
        /// If this fails there's a problem with the SQL database being not installed/working
        /// or the settings entries pointing to the SQL server and database
        /// </summary>
        /// <returns>true if connection opens and closes, else false and logs the exception</returns>
        internal static bool TestConnection() {
            bool returnValue = false;
            DefineConnection();
            try {
                if (connection.State != ConnectionState.Open) {
                    connection.Open();
                }
                connection.Close();
                returnValue = true;
            } catch (Exception e) {
                returnValue = false;
                SUtilities.LogException(e, "Error while opening Stocktake database. Unable to continue.");
            }
            // mark as connected here - this generally mean the subsequent connection will be fast 
            // since a lot of our operations require subsequent calls to the database each require opening and closing
            connectionOpened = connection.State == ConnectionState.Open;
            connectionDefined = connectionOpened;
            return returnValue;
        }

        /// <summary>
        /// Note that this currently uses Passthrough SQLOLEDB and integrated login via Windows login
        /// </summary>
        private static void DefineConnection() {
            if (!connectionDefined) {
                string cs = $"Provider=SQLOLEDB;Data Source={SSettingsXML.GetSetting("SQLServer")};" +
                             $"Initial Catalog={SSettingsXML.GetSetting("SQLDatabase")};Integrated Security=SSPI;";
                connection = new OleDbConnection { ConnectionString = cs };
                connectionDefined = true;
            }
            // The flag is resynchronised with the real state each time, because a connection
            // opened elsewhere would otherwise be opened twice.
            connectionOpened = connection.State == ConnectionState.Open;
        }

        private static void UndefineConnection() {
            if (connectionDefined) {
                CloseConnection();
                connection = null;
                connectionDefined = false;
            }
        }

        private static void OpenConnection() {
            if (!connectionOpened) {
                // If Open throws, the connection is dropped, so the next call rebuilds it from the
                // settings (the connection window may have changed them).
                try { connection.Open(); } catch { connectionDefined = false; throw; }
                connectionOpened = true;
            }
        }

        private static void CloseConnection() {
            if (connectionOpened) {
                connection.Close();
                connectionOpened = false;
            }
        }

        /// <summary>
        /// runs a SELECT query returning a single string
        /// </summary>
        /// <param name="selectStatement">the select statement to run</param>
        /// <returns>the string or ""</returns>
        internal static string GetSingleString(string selectStatement) {
            bool closeComplete = false;
            // The connection is only closed here if this method opened it, so a caller holding the
            // connection open across several calls keeps it open.
            if (!connectionOpened) {
                closeComplete = true;
                DefineConnection();
                OpenConnection();
            }
            OleDbCommand sqlCommand = new OleDbCommand(selectStatement, connection);
            // The cast requires the first column to be a string type; a non-string column throws
            // InvalidCastException. No rows, or a NULL value (DBNull), both give "".
            object scalar = sqlCommand.ExecuteScalar();
            string returnValue = scalar is DBNull ? null : (string)scalar;
            if (closeComplete) {
                CloseConnection();
            }
            return returnValue ?? string.Empty;
        }

        /// <summary>
        /// runs a SELECT query returning a a DataSet object
        /// </summary>
        /// <param name="selectStatement">the select statement to run</param>
        /// <param name="values">the values of its ? parameters, in order</param>
        /// <returns>the dataset object</returns>
        internal static DataSet GetDataSet(string selectStatement, params object[] values) {
            DefineConnection();
            OpenConnection();
            // The audit is written before the query runs, so a statement that then fails is still
            // recorded.
            AddToAuditLog("SDGS", "GetDataSet", selectStatement);
            OleDbDataAdapter sqlAdapter = new OleDbDataAdapter(selectStatement, connection);
            foreach (object value in values) sqlAdapter.SelectCommand.Parameters.AddWithValue("?", value);
            DataSet returnValue = new DataSet();
            try {
                sqlAdapter.Fill(returnValue);
            } finally {
                CloseConnection();
            }
            return returnValue;
        }

        /// <summary>
        /// runs a UPDATE/INSERT/DELETE command returning the number of rows affected
        /// </summary>
        /// <param name="commandStatement">the command to run</param>
        /// <returns>the rows affected value</returns>
        internal static int RunCommandWithCount(string commandStatement) {
            DefineConnection();
            OpenConnection();
            int count = 0;
            AddToAuditLog("SDRC", "RunCommandWithCount", commandStatement);
            OleDbCommand sqlCommand = new OleDbCommand(commandStatement, connection);
            count = sqlCommand.ExecuteNonQuery();
            CloseConnection();
            return count;
        }

        /// <summary>
        /// runs an INSERT command, returning the @@IDENTITY from SQL server
        /// </summary>
        /// <param name="commandStatement">the INSERT statement, SELECT @@IDENTITY is appended internally</param>
        /// <returns>the identity</returns>
        internal static int RunCommandWithIdentity(string commandStatement) {
            DefineConnection();
            OpenConnection();
            AddToAuditLog("SDRI", "RunCommandWithIdentity", commandStatement);
            // @@IDENTITY also reflects identities created by triggers on the same connection.
            // COALESCE makes an insert with no identity return -1 rather than NULL.
            string newSQLstatment = commandStatement + "; SELECT CAST(coalesce(@@IDENTITY,-1) AS INT) as ident;";
            OleDbCommand sqlCommand = new OleDbCommand(newSQLstatment, connection);
            int count = (int)sqlCommand.ExecuteScalar();
            CloseConnection();
            return count;
        }

        /// <summary>
        /// runs an INSERT command, returning the @@IDENTITY from SQL server without changing the connection state
        /// </summary>
        /// <param name="commandStatement">the INSERT statement, SELECT @@IDENTITY is appended internally</param>
        /// <returns>the identity</returns>
        internal static int RunCommandWithIdentityNoStateChange(string commandStatement) {
            bool returnState = false;
            if (!connectionOpened) {
                returnState = true;
                DefineConnection();
                OpenConnection();
            }
            string newSQLstatment = commandStatement + "; SELECT CAST(coalesce(@@IDENTITY,-1) AS INT) as ident;";
            OleDbCommand sqlCommand = new OleDbCommand(newSQLstatment, connection);
            // Unlike RunCommandWithIdentity, this path writes no audit line.
            int count = (int)sqlCommand.ExecuteScalar();
            if (returnState) {
                CloseConnection();
            }
            return count;
        }

        /// <summary>
        /// gets the next ID by running the stored procedure pgspNextIDGet with the itemname parameter
        /// </summary>
        /// <param name="itemName">Name of the field to increment (header, bin, barcode etc)</param>
        /// <returns>the next number to be used (no update...)</returns>
        internal static int GenerateID(string itemName) {
            DefineConnection();
            OpenConnection();
            // The audit text quotes the name for readability only; the executed command passes it
            // as a positional parameter.
            AddToAuditLog("SDGI", "GenerateID", $"EXEC pgspNextIDGet '{itemName}'");
            int count;
            // OLE DB uses positional "?" markers, so the parameter name passed to AddWithValue is
            // ignored. Only the order of the parameters matters.
            OleDbCommand sqlCommand = new OleDbCommand("EXEC pgspNextIDGet ?", connection);
            sqlCommand.Parameters.AddWithValue("@itemName", itemName ?? string.Empty);
            count = (int)sqlCommand.ExecuteScalar();
            CloseConnection();
            return count;
        }

        /// <summary>
        /// wrapper for audit writing
        /// note that we don't audit "SELECT * FROM Audit" statements!
        /// nor "INSERT INTO Audit" statements
        /// nor "EXEC pgspNextIDGet 'AuditingGroup'"
        /// </summary>
        /// <param name="type">Type of audit statemtnt for line (ERR, INF, WAR, SDGS etc)</param>
        /// <param name="action">narrtive</param>
        /// <param name="statement">SQL statement</param>
        internal static void AddToAuditLog(string type, string action, string statement) {
            // Audit writes may themselves go through this class, so these exclusions stop them
            // from generating further audit lines. The StartsWith checks are case-sensitive, so
            // "SELECT * FROM Audit" is not excluded. A null statement throws here.
            if (SAudit.MustAudit("StocktakeDatabase") && !statement.StartsWith("Select * From Audit") && !statement.StartsWith("Insert Into Audit") && statement != "EXEC pgspNextIDGet 'AuditingGroup'") {
                CAuditLine l = new CAuditLine(type, $"Stocktake Database: {action}", $"Statement: {statement}");
                SAudit.AddAuditLine(l);
            }
        }

    }
}
