/*
 * Routes window-related NotificationMessage traffic from the MVVM Light default messenger to WPF
 * windows. Constructing a ViewLocator registers it for every NotificationMessage, and
 * ProcessMessage matches each message's text against four command forms and ignores anything else.
 * Show requests are split on the ¬ character. The second segment picks the view to construct, and
 * later segments are parsed and pushed into the matching static view model on ViewModelLocator
 * before the window is shown modelessly or as a blocking dialog. Close and Help messages are
 * handled directly from the sender and the message.
 */
using System;
using System.Windows;
using GalaSoft.MvvmLight.Messaging;



namespace Pegasus.Stocktake
{
    /// <summary>
    /// Catches "ShowWindow¬View¬" or "ShowWindowModal¬View¬" notifications and launches the appropriate window.
    /// Any further ¬-separated values are handed to the view model of that window.
    /// 
    /// "Close" closes the window that sent the message, "Help¬" shows help.
    /// 
    /// Some windows need to be modal when they are opened.
    /// Therefore use ShowWindowModal.
    /// </summary>
    public class ViewLocator
    {
        /// <summary>
        /// Messages are only routed once an instance exists, because registration happens here;
        /// each further instance registers its own handler and would process every message again.
        /// </summary>
        public ViewLocator()
        {
            Initialize();
        }

        #region PRIVATE

        /// <summary>
        /// Automatically called from constructor
        /// </summary>
        private void Initialize()
        {
            // The lambda receives every NotificationMessage sent on the default messenger with no
            // token, so all filtering by text is left to ProcessMessage.
            Messenger.Default.Register<NotificationMessage>(this, nm => ProcessMessage(nm));
        }


        /// <summary>
        /// Ensures the correct sort of message is being processed
        /// </summary>
        /// <param name="argMessage"></param>
        private void ProcessMessage(NotificationMessage argMessage)
        {
            // These are separate ifs, not else-ifs, which works because the prefixes do not
            // overlap: "ShowWindowModal¬" does not start with "ShowWindow¬", so a modal request is
            // not also shown modelessly.
            if (argMessage.Notification.StartsWith("ShowWindowModal¬"))
            {   
                ShowWindow(argMessage, true);
            }

            if (argMessage.Notification.StartsWith("ShowWindow¬"))
            {
                ShowWindow(argMessage, false);
            }
            
            // Close must match exactly, and the sender must be the Window itself, since it is cast
            // directly and closed.
            if (argMessage.Notification == "Close")
            {
                Window ls_Window = (Window) argMessage.Sender;
                ls_Window.Close();
            }

            // The whole message is handed over, so anything after the ¬ is read by SUtilities, not
            // here.
            if (argMessage.Notification.StartsWith("Help¬"))
            {
                SUtilities.ShowHelp(argMessage);
            }
        }


        /// <summary>
        /// Instantiate the appropriate View, set owner if the message sender is alive.
        /// Open modally if asked to do so.
        /// </summary>
        /// <param name="argMessage"></param>
        private static void ShowWindow(NotificationMessage argMessage, bool argModal)
        {
            Window lWindow = null;

            // For example "ShowWindow¬Summaries¬12" splits into ["ShowWindow", "Summaries", "12"],
            // so index 1 names the view and index 2 carries its argument.
            string[] lsarray = argMessage.Notification.Split('¬');

            // A bare "ShowWindow¬" still passes this check as ["ShowWindow", ""], and the empty
            // name falls to the default case.
            if (lsarray.Length >= 2)
            {
                // Instantiate and (if available) set the owner of the window
                switch (lsarray[1])
                {
                    case "Summaries":
                        lWindow = new VSummaries();
                        // The sender becomes the owner, so it has to be a Window; in WPF an owned
                        // window stays above its owner and closes with it.
                        lWindow.Owner = (Window)argMessage.Sender;
                        // Cases that read lsarray[2] expect the message to carry that segment, and
                        // where int.Parse is used it must be a whole number; the view model gets
                        // its values before the window is shown.
                        ViewModelLocator.SummariesStatic.SetParentID(int.Parse(lsarray[2]));
                        break;
                    case "Worksheets":
                        lWindow = new VWorksheets();
                        lWindow.Owner = (Window)argMessage.Sender;
                        ViewModelLocator.WorksheetsStatic.SetParentID(int.Parse(lsarray[2]));
                        break;
                    case "DataEntryWorksheet":
                        lWindow = new VDataEntry();
                        lWindow.Owner = (Window)argMessage.Sender;
                        ViewModelLocator.DataEntryStatic.SetWorksheetID(int.Parse(lsarray[2]));
                        break;
                    case "SheetCreateWorksheet":
                        lWindow = new VSheetCreate();
                        lWindow.Owner = (Window)argMessage.Sender;
                        ViewModelLocator.SheetCreateStatic.SetWorksheetID(int.Parse(lsarray[2]));
                        break;
                    case "SheetCreateStockItems":
                        lWindow = new VSheetCreate();
                        lWindow.Owner = (Window)argMessage.Sender;
                        // The third segment is passed on as text rather than parsed, so how the
                        // item IDs inside it are separated is up to the view model.
                        ViewModelLocator.SheetCreateStatic.SetItemIDs(lsarray[2]);
                        break;
                    case "ResolveStockItems":
                        lWindow = new VResolve();
                        lWindow.Owner = (Window)argMessage.Sender;
                        ViewModelLocator.ResolveStatic.SetItemIDs(lsarray[2]);
                        break;
                    case "HeaderCreate":
                        lWindow = new VHeaderCreate();
                        lWindow.Owner = (Window)argMessage.Sender;
                        break;
                    case "StockPickerChangeCompany":
                        lWindow = new VStockPicker();
                        lWindow.Owner = (Window)argMessage.Sender;
                        ViewModelLocator.StockPickerStatic.SetOperaDetails(lsarray[2]);
                        break;
                    case "StockPickerReuseCompany":
                        lWindow = new VStockPicker();
                        lWindow.Owner = (Window)argMessage.Sender;
                        // No segment after the view name is read for this case.
                        ViewModelLocator.StockPickerStatic.ReuseOperaDetails();
                        break;
                    case "Options":
                        lWindow = new VOptions();
                        lWindow.Owner = (Window)argMessage.Sender;
                        break;
                    case "Bootstrap":
                        // Bootstrap is the only view created without an owner, so its sender need
                        // not be a Window.
                        lWindow = new VBootstrap();
                        break;
                    case "AuditAll":
                        lWindow = new VAudit();
                        lWindow.Owner = (Window)argMessage.Sender;
                        ViewModelLocator.AuditStatic.SetForAll();
                        break;
                    case "AuditGroup":
                        lWindow = new VAudit();
                        lWindow.Owner = (Window)argMessage.Sender;
                        ViewModelLocator.AuditStatic.SetForGroup(int.Parse(lsarray[2]));
                        break;
                    case "Discovery":
                        lWindow = new VDiscovery();
                        lWindow.Owner = (Window)argMessage.Sender;
                        // Discovery needs five segments: integers at indexes 2 and 3 and a string
                        // at index 4, e.g. "ShowWindow¬Discovery¬7¬3¬A".
                        ViewModelLocator.DiscoveryStatic.SetWorksheetID(int.Parse(lsarray[2]), int.Parse(lsarray[3]), lsarray[4]);
                        break;
                    case "ConflictItems":
                        lWindow = new VConflict();
                        lWindow.Owner = (Window)argMessage.Sender;
                        ViewModelLocator.ConflictStatic.SetItemIDs();
                        break;
                    default:
                        // An unknown name only produces a dialog and leaves lWindow null.
                        SStandardDialogs.MessageBoxOKOnly("ViewLocator", "Invalid View requested: " + lsarray[1]);
                        break;
                }

                // Null here means the default case was taken, so nothing is shown.
                if (lWindow != null)
                {
                    if (argModal)
                    {
                        // ShowDialog blocks until the window closes, so ProcessMessage and the
                        // code that sent the message wait for it, whereas Show returns at once.
                        lWindow.ShowDialog();
                    }
                    else
                    {
                        lWindow.Show();
                    }
                }
            }
        }
        #endregion PRIVATE
    }
}
