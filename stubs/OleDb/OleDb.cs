// Stand-in for the OLE DB providers (SQL Server's SqlOleDb and the FoxPro VFPOLEDB) that do not
// exist off Windows; Mono's System.Data.OleDb is not implemented. Compiled into 004 only when not
// building on Windows, with only the members 004 calls, and internal so that it takes the place of
// System.Data's types in 004 alone. The work passes to System.Data.SqlClient.
//
// Connection strings: "Provider=SqlOleDb.1;Data Source=S;Initial Catalog=D;Integrated Security=sspi"
// goes to server S, database D. The FoxPro form "Provider=VFPOLEDB.1;Data Source=<folder>" goes to
// the database named after the folder's last part, on the server of OLEDB_SQLCLIENT.
// OLEDB_SQLCLIENT (environment) is a SqlClient connection string giving the login the run uses,
// e.g. "Data Source=127.0.0.1,1433;User ID=sa;Password=pw", since integrated security cannot work here.
namespace System.Data.OleDb
{
    using System.Data.Common;
    using System.Data.SqlClient;
    using System.IO;

    internal sealed class OleDbConnection : IDisposable
    {
        internal readonly SqlConnection SqlConnection;

        public OleDbConnection(string ConnectionString)
        {
            DbConnectionStringBuilder OleDb = new DbConnectionStringBuilder { ConnectionString = ConnectionString };
            SqlConnectionStringBuilder Sql = new SqlConnectionStringBuilder(Environment.GetEnvironmentVariable("OLEDB_SQLCLIENT") ?? "");
            string Provider = OleDb.ContainsKey("Provider") ? OleDb["Provider"].ToString() : "";
            string Source = OleDb.ContainsKey("Data Source") ? OleDb["Data Source"].ToString() : "";

            if (Provider.StartsWith("SqlOleDb", StringComparison.OrdinalIgnoreCase))
            {
                Sql.DataSource = Source;
                Sql.InitialCatalog = OleDb.ContainsKey("Initial Catalog") ? OleDb["Initial Catalog"].ToString() : "";
            }
            else if (Provider.StartsWith("VFPOLEDB", StringComparison.OrdinalIgnoreCase))
                Sql.InitialCatalog = Path.GetFileName(Source.Replace('\\', '/').TrimEnd('/'));
            else
                throw new ArgumentException("The OLE DB provider '" + Provider + "' is not available here");

            SqlConnection = new SqlConnection(Sql.ConnectionString);
        }

        public OleDbCommand CreateCommand()
        {
            return new OleDbCommand(SqlConnection.CreateCommand());
        }

        public void Open()
        {
            SqlConnection.Open();
        }

        public void Close()
        {
            SqlConnection.Close();
        }

        public void Dispose()
        {
            SqlConnection.Dispose();
        }
    }

    internal sealed class OleDbCommand : IDisposable
    {
        private readonly SqlCommand SqlCommand;

        internal OleDbCommand(SqlCommand SqlCommand)
        {
            this.SqlCommand = SqlCommand;
        }

        public string CommandText
        {
            get { return SqlCommand.CommandText; }
            set { SqlCommand.CommandText = value; }
        }

        public int ExecuteNonQuery()
        {
            return SqlCommand.ExecuteNonQuery();
        }

        public OleDbDataReader ExecuteReader()
        {
            return new OleDbDataReader(SqlCommand.ExecuteReader());
        }

        public void Dispose()
        {
            SqlCommand.Dispose();
        }
    }

    internal sealed class OleDbDataReader
    {
        private readonly SqlDataReader SqlDataReader;

        internal OleDbDataReader(SqlDataReader SqlDataReader)
        {
            this.SqlDataReader = SqlDataReader;
        }

        public int FieldCount
        {
            get { return SqlDataReader.FieldCount; }
        }

        /// <summary>
        /// The name the OLE DB provider reports for the column's type, from SQL Server's type name.
        /// </summary>
        public string GetDataTypeName(int Index)
        {
            switch (SqlDataReader.GetDataTypeName(Index).ToLowerInvariant())
            {
                case "char":
                case "varchar":
                case "text": return "DBTYPE_CHAR";
                case "nchar":
                case "nvarchar":
                case "ntext": return "DBTYPE_WCHAR";
                case "tinyint": return "DBTYPE_UI1";
                case "smallint": return "DBTYPE_I2";
                case "int": return "DBTYPE_I4";
                case "bigint": return "DBTYPE_I8";
                case "decimal":
                case "numeric": return "DBTYPE_NUMERIC";
                case "money":
                case "smallmoney": return "DBTYPE_CY";
                case "real": return "DBTYPE_R4";
                case "float": return "DBTYPE_R8";
                case "bit": return "DBTYPE_BOOL";
                case "date": return "DBTYPE_DBDATE";
                case "datetime":
                case "datetime2":
                case "smalldatetime": return "DBTYPE_DBTIMESTAMP";
                default: return "DBTYPE_BYTES";
            }
        }

        public string GetName(int Index)
        {
            return SqlDataReader.GetName(Index);
        }

        public object GetValue(int Index)
        {
            return SqlDataReader.GetValue(Index);
        }

        public bool IsDBNull(int Index)
        {
            return SqlDataReader.IsDBNull(Index);
        }

        public bool Read()
        {
            return SqlDataReader.Read();
        }
    }
}
