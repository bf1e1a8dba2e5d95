/*
 * Code-behind for the options window: it registers with the default messenger, clears the
 * locator's options entry on closing and starts with focus on the operatives box. Messages
 * prefixed "This¬" whose sender is its data context are rebroadcast without the prefix. Both
 * ShowHelp overloads send the Options help request.
 */
using GalaSoft.MvvmLight.Messaging;
using System;
using System.Windows;
using System.Windows.Input;

namespace Pegasus.Stocktake
{
    public partial class VOptions : Window
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public VOptions()
        {
            InitializeComponent();

            // Each notification reaches ReceiveMessage, where Substring(5) strips the
            // five-character "This¬" prefix, turning "This¬Close" into "Close".
            Messenger.Default.Register<NotificationMessage>(this, (nm) => ReceiveMessage(nm));
            Closing += (s, e) => ViewModelLocator.ClearOptions();
            cmbOperatives.Focus();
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
            SUtilities.Broadcast(this, "Help¬Options");
        }

        /// <summary>
        /// Show Help
        /// </summary>
        private void ShowHelp(object sender, RoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬Options");
        }
    }
}
