/*
 * Code-behind for the sheet creation window: it re-broadcasts, with itself as sender, the "This¬"
 * messages its own view model sends on the MVVM Light messenger, and it sends the SheetCreate help
 * topic from both help handlers. Closing the window calls the locator's clear method, and the
 * sheets combo box takes the focus when the window is built.
 */
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight.Messaging;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// Interaction logic for VSheetCreate.xaml
    /// </summary>
    public partial class VSheetCreate : Window
    {
        public VSheetCreate()
        {
            InitializeComponent();
            Messenger.Default.Register<NotificationMessage>(this, (nm) => ReceiveMessage(nm));
            Closing += (s, e) => ViewModelLocator.ClearSheetCreate();
            cmbSheets.Focus();
        }

        public void ReceiveMessage(NotificationMessage message)
        {
            if (message.Notification.StartsWith("This¬") && message.Sender == DataContext)
            {
                // Cutting off the five characters of "This¬" turns "This¬Close" into "Close".
                SUtilities.Broadcast(this, message.Notification.Substring(5));
            }
        }

        private void ShowHelp(object sender, ExecutedRoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬SheetCreate");
        }

        private void ShowHelp(object sender, RoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬SheetCreate");
        }
    }
}
