/*
 * Code-behind for a WPF window that routes its behaviour through the default MVVM Light messenger.
 * The constructor registers for notification messages, clears the locator's bootstrap entry when
 * the window closes, and focuses the server box. Incoming "This¬" messages from the window's own
 * data context are rebroadcast without that prefix, and "Busy" or "NoBusy" switch the cursor.
 */
using GalaSoft.MvvmLight.Messaging;
using System;
using System.Windows;
using System.Windows.Input;

namespace Pegasus.Stocktake
{
    public partial class VBootstrap : Window
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public VBootstrap()
        {
            InitializeComponent();

            Messenger.Default.Register<NotificationMessage>(this, (nm) => ReceiveMessage(nm));
            Closing += (s, e) => ViewModelLocator.ClearBootstrap();
            cmbServer.Focus();
        }

        /// <summary>
        /// Receive Messages
        /// </summary
        public void ReceiveMessage(NotificationMessage message)
        {
            //unique message for self
            if (message.Notification.StartsWith("This¬") && message.Sender == this.DataContext)
                SUtilities.Broadcast(this, message.Notification.Substring(5));

            // Busy and NoBusy are acted on whatever the sender, not only when it is this window's
            // data context.
            if (message.Notification == "Busy")
                Cursor = Cursors.Wait;
            if (message.Notification == "NoBusy")
                Cursor = Cursors.Arrow;
        }

        /// <summary>
        /// Show Help
        /// </summary>
        private void ShowHelp(object sender, ExecutedRoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬Bootstrap");
        }

        /// <summary>
        /// Show Help
        /// </summary>
        private void ShowHelp(object sender, RoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬Bootstrap");
        }
    }
}
