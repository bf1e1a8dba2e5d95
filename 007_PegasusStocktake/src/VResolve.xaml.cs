/*
 * The window passes on messenger notifications from its own view model, and sends a help request
 * from both a command handler and an event handler. Closing the window calls
 * ViewModelLocator.ClearResolve.
 */
using System;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight.Messaging;

namespace Pegasus.Stocktake {
    /// <summary>
    /// Interaction logic for VResolve.xaml
    /// </summary>
    public partial class VResolve : Window {
        public VResolve() {
            InitializeComponent();

            // Every NotificationMessage reaches ReceiveMessage, which does the filtering.
            Messenger.Default.Register<NotificationMessage>(this, (nm) => ReceiveMessage(nm));

            Closing += delegate {
                ViewModelLocator.ClearResolve();
            };
        }

        public void ReceiveMessage(NotificationMessage message) {
            // Only messages sent by this window's DataContext count, so other windows' traffic is
            // ignored. Substring(5) drops the five-character "This¬" prefix, so "This¬Save" is
            // broadcast as "Save".
            if (message.Notification.StartsWith("This¬") && message.Sender == DataContext)
                SUtilities.Broadcast(this, message.Notification.Substring(5));
        }

        private void ShowHelp(object sender, ExecutedRoutedEventArgs e) {
            SUtilities.Broadcast(this, "Help¬Resolve"); // no need for activate
        }

        /// <summary>
        /// This overload has the RoutedEventArgs signature, so plain routed events can also send
        /// the help request.
        /// </summary>
        private void ShowHelp(object sender, RoutedEventArgs e) {
            SUtilities.Broadcast(this, "Help¬Resolve"); // no need for activate
        }
    }
}
