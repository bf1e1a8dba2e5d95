using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GalaSoft.MvvmLight.Messaging;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// Interaction logic for VDiscovery.xaml
    /// </summary>
    public partial class VDiscovery : Window
    {
        public VDiscovery()
        {
            InitializeComponent();
            Messenger.Default.Register<NotificationMessage>(this, (nm) => ReceiveMessage(nm));
            Closing += (s, e) => ViewModelLocator.ClearDiscovery();
            txtBatchSerial.Focus();
        }

        public void ReceiveMessage(NotificationMessage message)
        {
            // Must precede the generic "This¬" test, which would otherwise forward it. Messages
            // from other view models are ignored.
            if (message.Notification == "This¬FocusSelect" && message.Sender == DataContext)
            {
                // Focusing elsewhere first makes the batch box regain focus even if it already has
                // it.
                cmdAdd.Focus();
                txtBatchSerial.Focus();
                // The view model adds to the same list, so the grid is told to show the new item.
                gridItems.Items.Refresh();
            }
            else if (message.Notification.StartsWith("This¬") && message.Sender == DataContext)
            {
                SUtilities.Broadcast(this, message.Notification.Substring(5));
            }
        }

        /// <summary>
        /// Add (also by Enter or Alt+D) and Accept can run while the quantity box keeps the focus, so
        /// its text is passed to the view model here; a button's Click comes before its command.
        /// </summary>
        private void CommitQuantity(object sender, RoutedEventArgs e)
        {
            txtQuantity.GetBindingExpression(TextBox.TextProperty).UpdateSource();
        }

        private void ShowHelp(object sender, ExecutedRoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬Discovery");
        }

        private void ShowHelp(object sender, RoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬Discovery");
        }
    }
}
