/*
 * Code-behind for the audit window. It relays notifications from its own view model that start
 * with "This¬" to SUtilities.Broadcast with that prefix removed, and it broadcasts the audit help
 * request. Closing the window calls ViewModelLocator.ClearAudit.
 */
using System;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight.Messaging;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// Interaction logic for VAudit.xaml
    /// </summary>
    public partial class VAudit : Window
    {
        public VAudit()
        {
            InitializeComponent();
            Messenger.Default.Register<NotificationMessage>(this, (nm) => ReceiveMessage(nm));
            Closing += (s, e) => ViewModelLocator.ClearAudit();
        }

        public void ReceiveMessage(NotificationMessage message)
        {
            if (message.Notification.StartsWith("This¬") && message.Sender == DataContext)
            {
                // Substring(5) drops the five-character "This¬" prefix, so "This¬X" is broadcast
                // as "X".
                SUtilities.Broadcast(this, message.Notification.Substring(5));
            }
        }

        private void ShowHelp(object sender, ExecutedRoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬Audit");
        }

        private void ShowHelp(object sender, RoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬Audit");
        }
    }
}
