/*
 * Runs OLE DB queries against a connection string that SetConnectionstring must supply first. Each
 * query builds a fresh connection into the shared static field, opens it, writes an audit line
 * when auditing is on, runs the statement and closes the connection in a finally block. Two
 * helpers check SQL Server reachability and version with their own Windows-authentication
 * connection strings and never touch the shared connection. Another helper lists SQL Servers
 * visible on the network. Audit lines carry the connection string with its password keys removed.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Net.Sockets;
using System.Data.Sql;
using System.Data;
using System.Data.OleDb;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// General Database class. Prerequest of setting the ConnectionString
    /// Offers basic methods to connect communicate with the Database.
    /// </summary>
    internal static class SGeneralDatabase
    {
        /// <summary>
        /// Replaced by a new object on each query through DefineConnection, so it always reflects
        /// the connection string at call time.
        /// </summary>
        static OleDbConnection connection;
        /// <summary>
        /// Empty until SetConnectionstring is called, so queries made before that have no database
        /// to reach.
        /// </summary>
        static string connectionstring;
        /// <summary>
        /// Cached once at type initialization and false if the audit lookup fails.
        /// </summary>
        static bool mustLog;

        /// <summary>
        /// Tests a SQL connection by using a selectStatement aginst the database.
        /// </summary>
        public static bool TestConnection(string selectStatement)
        {
            // Only reaches true if defining, opening and filling all succeed; any exception is
            // swallowed and reported as false.
            bool testOK = false;
            try
            {
                //New conneciton
                DefineConnection();
                OpenConnection();

                //Create the SQLDataAdapter with the selectStatement
                OleDbDataAdapter dataAdapter = new OleDbDataAdapter(selectStatement, connection);
                //Clear the dataset
                DataSet dataset = new DataSet();
                //Bind the Dataset of this datasdapter
                dataAdapter.Fill(dataset);
                testOK = true;
            }
            catch
            {
            }
            // Runs whether or not the query failed, so a connection opened before a failing Fill
            // is still closed.
            CloseConnection();
            return testOK;
        }

        #region Connection handling
        /// <summary>
        /// Building a new connection each time means a connection string changed by
        /// SetConnectionstring takes effect on the next query.
        /// </summary>
        static void DefineConnection()
        {
            connection = new OleDbConnection
            {
                ConnectionString = connectionstring
            };
        }
        /// <summary>
        /// Close must come before clearing the field, because CloseConnection dereferences it.
        /// </summary>
        static void UndefineConnection()
        {
            CloseConnection();
            connection = null;
        }
        static void OpenConnection()
        {
            connection.Open();
        }
        static void CloseConnection()
        {
            connection.Close();
        }
        #endregion
        #region Default Constructors
        /// <summary>
        /// Runs once, before the first member is used; catching the SAudit failure keeps a
        /// TypeInitializationException from making the whole class unusable.
        /// </summary>
        static SGeneralDatabase()
        {
            connectionstring = string.Empty;
            mustLog = false;
            try
            {
                mustLog = SAudit.MustAudit("GeneralDatabase");
            }
            catch
            {
                mustLog = false;
            }
        }
        #endregion



        /// <summary>
        /// Return a scalar value (e.g. single string, count, etc.)
        /// </summary>
        internal static string GetSingleString(string selectStatement)
        {
            //New conneciton
            DefineConnection();
            OpenConnection();
            // Logged after the connection opens and before the statement runs, so statements that
            // then fail are still recorded.
            AddToAuditLog("GDGS", "GetSingleString", selectStatement);


            //Create the Command and execute it.
            OleDbCommand cmd = new OleDbCommand(selectStatement, connection);
            string result;
            try
            {
                // ExecuteScalar returns null when there are no rows, and the ?? below turns that
                // into an empty string. A value of any other type, including DBNull, makes the
                // cast throw, and the finally still closes the connection.
                result = (string)cmd.ExecuteScalar();
            }
            finally
            {
                //Close the connection.
                CloseConnection();
            }

            //Return the result
            return result ?? string.Empty;
        }
        /// <summary>
        /// Returns a DataSet of all information from a SELECT statement
        /// </summary>
        internal static System.Data.DataSet GetDataSet(string selectStatement)
        {
            //New conneciton
            DefineConnection();
            OpenConnection();
            AddToAuditLog("GDGD", "GetDataSet", selectStatement);

            //Create the SQLDataAdapter with the selectStatement
            OleDbDataAdapter dataAdapter = new OleDbDataAdapter(selectStatement, connection);
            //Clear the dataset
            DataSet dataset = new DataSet();
            //Bind the Dataset of this datasdapter
            try
            {
                // If Fill fails, the exception reaches the caller after the finally has closed the
                // connection.
                dataAdapter.Fill(dataset);
            }
            finally
            {
                //Close the connection.
                CloseConnection();
            }

            //Return the result
            return dataset;
        }

        /// <summary>
        /// Define the connectionstring pointing to the database
        /// </summary>
        internal static void SetConnectionstring(string oledbConnectionstring)
        {
            connectionstring = oledbConnectionstring;
        }

        /// <summary>
        /// Works only on a server and database name and ignores the stored connection string. For
        /// example, server "SRV\SQLEXPRESS" and database "Stock" give "Provider=SQLOLEDB;Data
        /// Source=SRV\SQLEXPRESS;Initial Catalog=Stock;Integrated Security=SSPI;". Any failure to
        /// open returns false.
        /// </summary>
        internal static bool TrySQLConnection(string sqlServer, string sqlDatabase)
        {
            bool connected;
            OleDbConnection testconnection;

            string testconnectionstring = "Provider=SQLOLEDB;Data Source=" + sqlServer
                                          + ";Initial Catalog=" + sqlDatabase
                                          + ";Integrated Security=SSPI;";

            try
            {
                testconnection = new OleDbConnection
                {
                    ConnectionString = testconnectionstring
                };
                testconnection.Open();
                testconnection.Close();
                connected = true;
            }
            catch
            {
                connected = false;
            }
            return connected;
        }

        /// <summary>
        /// Connects to master on the named server and reads the product version string. A failed
        /// connection, a null result or an unparsable major number all end in the catch and give
        /// false.
        /// </summary>
        internal static bool SQLServerVersionValid(string sqlServer)
        {
            // This will return true if the version number is 9 or later
            // 12.0.0.0 is 2014
            
            bool versionValid;
            OleDbConnection testconnection;

            string testconnectionstring = "Provider=SQLOLEDB;Data Source=" + sqlServer
                                          + ";Initial Catalog=master"
                                          + ";Integrated Security=SSPI;";

            try
            {
                // Open Connection to properties instance
                testconnection = new OleDbConnection
                {
                    ConnectionString = testconnectionstring
                };
                testconnection.Open();
                OleDbCommand cmd = new OleDbCommand("SELECT SERVERPROPERTY('productversion')", testconnection);
                // Get Version Number
                string version = (string)cmd.ExecuteScalar();
                testconnection.Close();

                // If version number is right - return true
                versionValid = int.Parse(version.Split('.')[0]) > 8;

            }
            catch
            {
                versionValid = false;
            }
            return versionValid;
        }

        internal static List<string> GetSQLServers()
        {
            List<string> servers = new List<string>();
            // GetDataSources asks the network for visible SQL Server instances, so the result
            // depends on which servers answer.
            SqlDataSourceEnumerator instance = SqlDataSourceEnumerator.Instance;
            DataTable dataTable = instance.GetDataSources();
            foreach (DataRow row in dataTable.Rows)
            {
                // An empty instance name is the default instance and is listed by server name
                // alone; a named instance becomes "server\instance".
                if (row["InstanceName"].ToString() == string.Empty)
                {
                    servers.Add(row["ServerName"].ToString());
                }
                else
                {
                    servers.Add(row["ServerName"].ToString() + "\\" + row["InstanceName"].ToString());
                }
            }
            // Sorted as ordinal-insensitive default strings so callers get a stable alphabetical
            // list.
            servers.Sort();
            return servers;
        }

        /// <summary>
        /// Checks SAudit on every call rather than the cached mustLog, so audit settings changed at
        /// run time take effect. The type code and action label identify the caller; the detail
        /// holds the logged connection string and the statement.
        /// </summary>
        internal static void AddToAuditLog(string type, string action, string statement)
        {
            if (SAudit.MustAudit("GeneralDatabase"))
            {
                CAuditLine auditLine = new CAuditLine(type, "General Database: " + action, string.Format("Connection: {0}\nStatement: {1}", ConnectionForLog(), statement));
                SAudit.AddAuditLine(auditLine);
            }

        }

        /// <summary>
        /// Strips both Password and Pwd keys so neither spelling of a password reaches the audit
        /// log. A malformed connection string makes the builder throw, and the log then shows an
        /// empty connection.
        /// </summary>
        static string ConnectionForLog()
        {
            try
            {
                OleDbConnectionStringBuilder builder = new OleDbConnectionStringBuilder(connectionstring);
                builder.Remove("Password");
                builder.Remove("Pwd");
                return builder.ConnectionString;
            }
            catch
            {
                return string.Empty;
            }
        }


    }
}
