using System.Windows;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// The start: settings, the stocktake database (the connection window when it cannot be
    /// reached), the accounts system, then the headers window as the main window.
    /// Arguments: [variant (VFP3, SQL3, VFP, SQL; default VFP3)] [accounts user].
    /// </summary>
    public partial class App : Application
    {
        // The messenger holds its recipients weakly, so the one ViewLocator is kept here.
        private ViewLocator viewLocator;

        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            viewLocator = new ViewLocator();
            SSettingsXML.LoadFile();
            // SOpera's static constructor reads the variant, so it is set before SOpera is touched.
            SGlobals.SetOperaVariant(e.Args.Length > 0 ? e.Args[0] : "VFP3");

            if (string.IsNullOrEmpty(SSettingsXML.GetSetting("SQLServer")) || string.IsNullOrEmpty(SSettingsXML.GetSetting("SQLDatabase"))
                || !SGeneralDatabase.TrySQLConnection(SSettingsXML.GetSetting("SQLServer"), SSettingsXML.GetSetting("SQLDatabase")))
                SUtilities.Broadcast(this, "ShowWindowModal¬Bootstrap");
            if (!SStocktakeDatabase.TestConnection()
                || !SUpdateDataStructures.UpdateDatabase(SSettingsXML.GetSetting("SQLServer"), SSettingsXML.GetSetting("SQLDatabase")))
            {
                Shutdown();
                return;
            }
            if (SUpdateDataStructures.UpgradeText != string.Empty)
                SStandardDialogs.MessageBoxOKOnly("Pegasus Stocktake", SUpdateDataStructures.UpgradeText);

            SOpera.GetLastUser();
            SGlobals.ActiveUser = e.Args.Length > 1 ? e.Args[1] : SOpera.LastUser;
            SGlobals.SetIsConnected(SOpera.TryConnectOpera());
            SOpera.CacheOperaCompanies();
            SOpera.GetAllowedCompanies();

            MainWindow = new VHeaders();
            ShutdownMode = ShutdownMode.OnMainWindowClose;
            MainWindow.Show();
        }
    }
}
