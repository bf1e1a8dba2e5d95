/*
 * Accepting first checks the chosen server, then tries the database, and offers to create the
 * database only when that connection fails. The server and database names are written to the
 * settings file only after the connection or the creation succeeds. Every path ends with "NoBusy",
 * and only a success then asks the window to close.
 */
using System;
using System.Collections.Generic;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// View model for the connection window: picks the SQL Server and the stocktake database,
    /// creates the database when it does not exist, and saves both in the settings file.
    /// </summary>
    public class VMBootstrap : ViewModelBase
    {
        public List<string> ServerList { get; private set; }
        public string Server { get; set; }
        public string Database { get; set; }

        public RelayCommand CommandAccept { get; private set; }
        public RelayCommand CommandExit { get; private set; }

        public VMBootstrap()
        {
            // In design mode the commands stay null and no server list is fetched.
            if (!IsInDesignMode)
            {
                CommandAccept = new RelayCommand(DoAccept);
                CommandExit = new RelayCommand(DoExit);
                ServerList = SGeneralDatabase.GetSQLServers();
                // A setting that comes back null becomes an empty string.
                Server = SSettingsXML.GetSetting("SQLServer") ?? string.Empty;
                Database = SSettingsXML.GetSetting("SQLDatabase") ?? string.Empty;
            }
        }

        private void DoAccept()
        {
            bool ok = false;
            SUtilities.Broadcast(this, "Busy");
            if (!SGeneralDatabase.SQLServerVersionValid(Server))
            {
                // An unreachable or too old server ends the attempt here, without trying the
                // database or offering to create it.
                SStandardDialogs.MessageBoxOKOnly("Pegasus Stocktake", $"SQL Server '{Server}' cannot be reached, or is older than SQL Server 2005.");
            }
            else if (SGeneralDatabase.TrySQLConnection(Server, Database))
            {
                ok = true;
            }
            else if (SStandardDialogs.MessageBoxYesNo("Pegasus Stocktake", $"Database '{Database}' does not exist on '{Server}'.\n\nDo you want to create it?", SConstants.ePegMessageBoxDefault.First) == 0)
            {
                try
                {
                    // ok takes the creation's result, and the creation text is shown either way;
                    // an exception leaves ok false and shows its message instead.
                    ok = SUpdateDataStructures.CreateDatabase(Server, Database);
                    SStandardDialogs.MessageBoxOKOnly("Pegasus Stocktake", SUpdateDataStructures.CreationText);
                }
                catch (Exception e)
                {
                    SStandardDialogs.MessageBoxOKOnly("Pegasus Stocktake", $"Unable to create database '{Database}' on '{Server}'.\n\n{e.Message}");
                }
            }
            if (ok)
            {
                // UpdateDatabase reads the preferences through the settings, so they are saved first.
                SSettingsXML.UpdateSetting("SQLServer", Server);
                SSettingsXML.UpdateSetting("SQLDatabase", Database);
                SSettingsXML.SaveFile();
            }
            // The busy state is lifted before the close request, so a failed attempt leaves the
            // window open and usable.
            SUtilities.Broadcast(this, "NoBusy");
            if (ok)
                SUtilities.Broadcast(this, "This¬Close");
        }

        private void DoExit()
        {
            // Exit closes the window without checking or saving anything.
            SUtilities.Broadcast(this, "This¬Close");
        }
    }
}
