/*
 * Checks that a SQL select statement runs, and keeps the error text in Error when it does not. One
 * OLE DB connection from Globals.ConnectionString is created on first use and kept across calls.
 * It is released by ReleaseConnection, or by an empty or rejected statement.
 */
using System;
using System.Data.OleDb;

namespace Pegasus.DashboardsInterface
{
    public class SqlTest
    {
        #region Support Objects

        private string Database;

        private OleDbConnection OleDbConnection;

        private void CreateConnection()
        {
            if (OleDbConnection == null)
                OleDbConnection = new OleDbConnection(Globals.ConnectionString());
        }

        public string Error{get;set;}

        #endregion

        public SqlTest(string Database)
        {
            this.Database = Database;
        }

        public void ReleaseConnection()
        {
            if (OleDbConnection != null)
            {
                OleDbConnection.Dispose();
                OleDbConnection = null;
            }
        }

        public bool Test(string SQL)
        {
            bool Match = false;

            Error = string.Empty;

            // An empty statement counts as valid.
            if (string.IsNullOrEmpty(SQL))
            {
                ReleaseConnection();
                return true;
            }

            // Only text that starts with select, in any case, is run.
            if (!SQL.Trim().StartsWith("select", true, null))
            {
                Error = "Only SQL Select statements are allowed";
                ReleaseConnection();
                return false;
            }
            // When @USERID and @VIEWPRIV close a call's arguments they become empty strings, so
            // the statement runs without parameters; pgfnviewpriv(nacnt.sq_private, @VIEWPRIV)
            // becomes pgfnviewpriv(nacnt.sq_private, '').
            SQL = SQL.Replace("@USERID)", "'')").Replace("@VIEWPRIV)", "'')");

            CreateConnection();
            OleDbCommand OleDbCommand = OleDbConnection.CreateCommand();
            OleDbCommand.CommandText = SQL;
            try
            {
                OleDbConnection.Open();
                try
                {
                    // Success means only that the statement executed; no rows are read.
                    OleDbCommand.ExecuteNonQuery();
                    Match = true;
                }
                catch (Exception e)
                {
                    Error = e.Message;
                }
                finally
                {
                    OleDbConnection.Close();
                }
            }
            catch (Exception e)
            {
                // This catch covers failures to open the connection, while execution errors are
                // caught by the inner catch.
                Error = e.Message;
            }
            OleDbCommand.Dispose();
            return Match;
        }
    }
}
