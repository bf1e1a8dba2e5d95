/*
 * Code-behind for a WPF window that registers with the default messenger, clears the locator's
 * header-create entry on closing, and rebroadcasts "This¬" messages from its own data context with
 * the prefix removed. Both ShowHelp overloads send the same help request.
 */
using GalaSoft.MvvmLight.Messaging;
using System.Windows;
using System.Windows.Input;

namespace Pegasus.Stocktake
{
    public partial class VHeaderCreate : Window
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public VHeaderCreate()
        {
            InitializeComponent();

            Messenger.Default.Register<NotificationMessage>(this, (nm) => ReceiveMessage(nm));
            Closing += (s, e) => ViewModelLocator.ClearHeaderCreate();

            // Focus goes to the systems box if it is visible at construction, otherwise to the
            // companies box, so the first usable input gets the keyboard.
            if (cmbSystems.Visibility == Visibility.Visible)
                cmbSystems.Focus();
            else
                cmbCompanies.Focus();
        }

        /// <summary>
        /// Receive Messages
        /// </summary
        public void ReceiveMessage(NotificationMessage message)
        {
            //unique message for self
            if (message.Notification.StartsWith("This¬") && message.Sender == this.DataContext)
                SUtilities.Broadcast(this, message.Notification.Substring(5));
        }

        /// <summary>
        /// Show Help
        /// </summary>
        private void ShowHelp(object sender, ExecutedRoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬HeaderCreate");
        }

        /// <summary>
        /// Show Help
        /// </summary>
        private void ShowHelp(object sender, RoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬HeaderCreate");
        }
    }
}
