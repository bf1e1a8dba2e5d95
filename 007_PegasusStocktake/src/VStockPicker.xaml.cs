/*
 * Code-behind for a stock picker window that listens for messenger broadcasts, forwards closing
 * and checkbox events to its VMStockPicker view model, and raises a help request.
 */
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;

using GalaSoft.MvvmLight.Messaging;

namespace Pegasus.Stocktake
{
	public partial class VStockPicker : Window
	{
		public VStockPicker()
		{
			InitializeComponent();
			Messenger.Default.Register<NotificationMessage>(this, (nm) => ReceiveMessage(nm));
			// The cast throws unless DataContext is a VMStockPicker; the view model receives the
			// closing event args.
			Closing += (s, e) => ((VMStockPicker)DataContext).WindowCloseButton(e);
			cmbWarehouseFrom.Focus();
		}
		public void ReceiveMessage(NotificationMessage message)                    // Used to receive broadcasts from the viewmodel
		{
			// Only messages from this window's own view model are relayed. Substring(5) drops the
			// five-character prefix, so "This¬Close" is rebroadcast as "Close".
			if (message.Notification.StartsWith("This¬") && message.Sender == DataContext) SUtilities.Broadcast(this, message.Notification.Substring(5));
		}
		private void CheckBox_Changed(object sender, RoutedEventArgs e) { ((VMStockPicker)DataContext).CheckedChanged(); }
		private void ShowHelp(object sender, ExecutedRoutedEventArgs e) { SUtilities.Broadcast(this, "Help¬StockPicker"); }  
		private void ShowHelp(object sender, RoutedEventArgs e) { SUtilities.Broadcast(this, "Help¬StockPicker"); }  
	}
}
