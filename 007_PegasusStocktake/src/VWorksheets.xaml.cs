/*
 * Code-behind for the worksheets window: it re-broadcasts, with itself as sender, the "This¬"
 * messages its own view model sends on the MVVM Light messenger, and both help handlers send the
 * Worksheets topic. Closing the window calls the locator's clear method, and the sheets grid takes
 * the focus at start.
 */
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight.Messaging;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// Interaction logic for VWorksheets.xaml
    /// </summary>
    public partial class VWorksheets : Window
    {
        public VWorksheets()
        {
            InitializeComponent();
            Messenger.Default.Register<NotificationMessage>(this, (nm) => ReceiveMessage(nm));
            Closing += (s, e) => ViewModelLocator.ClearWorksheets();
            gridSheets.Focus();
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
            SUtilities.Broadcast(this, "Help¬Worksheets");
        }

        private void ShowHelp(object sender, RoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬Worksheets");
        }
    }
}
