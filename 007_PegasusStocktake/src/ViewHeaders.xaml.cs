/*
 * Hosts the headers window and relays its view model's messages. A NotificationMessage starting
 * with "This¬" from the window's DataContext is rebroadcast without the prefix. Closing clears the
 * headers view model in ViewModelLocator.
 */
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight.Messaging;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// Interaction logic for VHeaders.xaml
    /// </summary>
    public partial class VHeaders : Window
    {
        public VHeaders()
        {
            InitializeComponent();
            Messenger.Default.Register<NotificationMessage>(this, (nm) => ReceiveMessage(nm));
            Closing += (s, e) => ViewModelLocator.ClearHeaders();
            cmbCompanies.Focus();
        }

        public void ReceiveMessage(NotificationMessage message)
        {
            // needs to know this is for it
            if (message.Notification.StartsWith("This¬") && message.Sender == DataContext)
            {
                // Substring(5) drops the five-character "This¬" prefix.
                SUtilities.Broadcast(this, message.Notification.Substring(5));
            }
        }
        #region Handlers
        /// <summary>
        /// Both overloads broadcast the same help topic; one serves command bindings and the other
        /// routed events.
        /// </summary>
        private void ShowHelp(object sender, ExecutedRoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬Headers");
        }

        private void ShowHelp(object sender, RoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬Headers");
        }
        #endregion Handlers
    }
}
