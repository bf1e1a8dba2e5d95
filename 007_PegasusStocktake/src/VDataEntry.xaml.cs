/*
 * Code-behind for the data entry window. Messages from its own view model select the grid's first
 * row, repaint the grid, or are relayed without the "This¬" prefix. Any "DataEntryItemChanged¬"
 * message passes its remainder to the data entry view model. Closing clears that view model.
 */
using System;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight.Messaging;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// Interaction logic for VDataEntry.xaml
    /// </summary>
    public partial class VDataEntry : Window
    {
        public VDataEntry()
        {
            InitializeComponent();
            Messenger.Default.Register<NotificationMessage>(this, (nm) => ReceiveMessage(nm));
            Closing += (s, e) => ViewModelLocator.ClearDataEntry();
            txtOperative.Focus();
        }

        public void ReceiveMessage(NotificationMessage message)
        {
            // "This¬PickFirst" must be tested before the general "This¬" branch, which would
            // otherwise relay it.
            if (message.Notification == "This¬PickFirst" && message.Sender == DataContext)
            {
                if (gridItems.Items.Count > 0)
                    gridItems.SelectedIndex = 0;
            }
            else if (message.Notification == "DataEntryItemsRepaint" && message.Sender == DataContext)
            {
                // The pending row edit is committed first, because WPF's Items.Refresh throws
                // while an edit transaction is open.
                gridItems.CommitEdit(System.Windows.Controls.DataGridEditingUnit.Row, true);
                gridItems.Items.Refresh();
            }
            else if (message.Notification.StartsWith("This¬") && message.Sender == DataContext)
            {
                SUtilities.Broadcast(this, message.Notification.Substring(5));
            }
            else if (message.Notification.StartsWith("DataEntryItemChanged¬"))
            {
                // Substring(21) skips the 21-character "DataEntryItemChanged¬" prefix. This branch
                // does not check the sender.
                ViewModelLocator.DataEntryStatic.SelectedIDChange(message.Notification.Substring(21));
            }
        }

        private void ShowHelp(object sender, ExecutedRoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬DataEntry");
        }

        private void ShowHelp(object sender, RoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬DataEntry");
        }
    }
}
