/*
 * Code-behind for the summaries window: it relays its view model's "This¬" messages and keeps the
 * grid's sort when the list is reloaded. On "GetSorting" it copies the grid's sort descriptions
 * and hands them to the view model's Resorted. On "LoadSorting" it puts that saved copy back on
 * the grid and on the column headers. Messages from any other sender are dropped first.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight.Messaging;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// Interaction logic for VSummaries.xaml
    /// </summary>
    public partial class VSummaries : Window
    {
        // The grid's last sort, put back after the view model replaces the list.
        private SortDescriptionCollection sorting;

        public VSummaries()
        {
            InitializeComponent();
            Messenger.Default.Register<NotificationMessage>(this, (nm) => ReceiveMessage(nm));
            Closing += (s, e) => ViewModelLocator.ClearSummaries();
            gridItems.Focus();
        }

        public void ReceiveMessage(NotificationMessage message)
        {
            if (message.Sender != DataContext)
                return;
            if (message.Notification.StartsWith("This¬"))
            {
                SUtilities.Broadcast(this, message.Notification.Substring(5));
            }
            else if (message.Notification == "GetSorting" && gridItems.Items.SortDescriptions.Count > 0)
            {
                // The view model keeps its default order until the grid has been sorted.
                sorting = new SortDescriptionCollection();
                // A fresh collection is needed because LoadSorting clears the grid's own
                // descriptions before re-adding them, and that would also empty a shared
                // reference. With no sort on the grid, nothing is saved and Resorted is not
                // called.
                foreach (SortDescription sd in gridItems.Items.SortDescriptions)
                    sorting.Add(sd);
                ((VMSummaries)DataContext).Resorted(sorting);
            }
            else if (message.Notification == "LoadSorting" && sorting != null)
            {
                // Clearing first stops the saved descriptions from stacking on top of the ones
                // already there.
                gridItems.Items.SortDescriptions.Clear();
                foreach (SortDescription sd in sorting)
                    gridItems.Items.SortDescriptions.Add(sd);
                // The header arrows are set apart from the view's sort descriptions: each column
                // is reset, then given the direction of a saved description whose property matches
                // its sort member path. For example, a saved ascending description on Description
                // marks only that column ascending.
                foreach (var column in gridItems.Columns)
                {
                    column.SortDirection = null;
                    foreach (SortDescription sd in sorting)
                        if (sd.PropertyName == column.SortMemberPath)
                            column.SortDirection = sd.Direction;
                }
            }
        }

        /// <summary>
        /// Checking and unchecking both come here, so the view model sees every change.
        /// </summary>
        private void CheckBox_Changed(object sender, RoutedEventArgs e) { ((VMSummaries)DataContext).CheckedChanged(); }

        private void ShowHelp(object sender, ExecutedRoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬Summaries");
        }

        private void ShowHelp(object sender, RoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬Summaries");
        }
    }
}
