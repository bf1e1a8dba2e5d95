/*
 * Process-wide database settings and the OLE DB connection string built from them; Server and
 * Database are read each time a string is built.
 */
namespace Pegasus.DashboardsInterface
{
    internal static class Globals
    {
        internal static string ConnectionString()
        {
            return ConnectionString(false);
        }

        internal static string ConnectionString(bool ForDataConnector)
        {
            // Example: Server S and Database D give Provider=SqlOleDb.1;Data Source=S;Initial
            // Catalog=D;Integrated Security=sspi.
            return SqlServer() ?
                string.Format("{0}Data Source={1};Initial Catalog={2};Integrated Security={3}", 
                    ForDataConnector ? "" : "Provider=SqlOleDb.1;",
                    Server,
                    Database,
                    ForDataConnector ? "True" : "sspi")
                :
                string.Format("Provider=VFPOLEDB.1;Data Source=\"{0}\";Password=;Collating Sequence=MACHINE", Database);
        }
 
        internal static string Database{get;set;}

        internal static string Server{get;set;}

        internal static bool SqlServer()
        {
            // Only an empty string selects FoxPro; a Server that was never set is null and so
            // counts as SQL Server.
            return Server != string.Empty;
        }
    }
}
