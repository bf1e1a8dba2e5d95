/*
 * Code-behind for the conflict window: it listens on the shared MVVM Light messenger and
 * re-broadcasts, with itself as sender, any "This¬" message that its own view model sent. Both
 * help handlers send the same help topic, and closing the window calls the locator's clear method.
 */
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight.Messaging;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// Interaction logic for VConflict.xaml
    /// </summary>
    public partial class VConflict : Window
    {
        public VConflict()
        {
            InitializeComponent();
            Messenger.Default.Register<NotificationMessage>(this, (nm) => ReceiveMessage(nm));
            Closing += (s, e) => ViewModelLocator.ClearConflict();
            gridItems.Focus();
        }

        public void ReceiveMessage(NotificationMessage message)
        {
            // Other windows' view models send on the same messenger, so the sender check keeps
            // their messages from reaching this window.
            if (message.Notification.StartsWith("This¬") && message.Sender == DataContext)
            {
                // Substring(5) drops the five characters of "This¬", so "This¬Close" goes out as
                // "Close".
                SUtilities.Broadcast(this, message.Notification.Substring(5));
            }
        }

        private void ShowHelp(object sender, ExecutedRoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬Conflict");
        }

        private void ShowHelp(object sender, RoutedEventArgs e)
        {
            SUtilities.Broadcast(this, "Help¬Conflict");
        }
    }
}
