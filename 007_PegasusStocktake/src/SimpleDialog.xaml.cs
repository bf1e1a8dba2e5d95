/*
 * A dialog that shows a message with up to three buttons, labelled from a caller's array. It
 * records which button was pressed by its array index and caption, then hides itself so the caller
 * can read ClickedButton and ClickedText.
 */
using System;
using System.Windows;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// Interaction logic for SimpleDialog.xaml
    /// </summary>
    public partial class SimpleDialog : Window
    {
        public string ClickedText { get; private set; }
        public int ClickedButton { get; private set; }

        public SimpleDialog() { InitializeComponent(); }
        public SimpleDialog(string titleText, string messageText, string[] buttonText, int defaultButton)
        {
            // Buttons fill from the right: cmdB3 always takes the last array entry, so an empty
            // array fails at the indexing below.
            int i = buttonText.Length;

            InitializeComponent();

            cmdB3.Visibility = i >= 1 ? Visibility.Visible : Visibility.Hidden;
            cmdB2.Visibility = i >= 2 ? Visibility.Visible : Visibility.Hidden;
            cmdB1.Visibility = i >= 3 ? Visibility.Visible : Visibility.Hidden;

            // defaultButton is an array index; with three captions and defaultButton 0, i minus 0
            // is 3, so cmdB1 becomes default.
            cmdB3.IsDefault = (i - defaultButton) == 1;
            cmdB2.IsDefault = (i - defaultButton) == 2;
            cmdB1.IsDefault = (i - defaultButton) == 3;

            cmdB3.Content = buttonText[i - 1];
            cmdB3.Tag = i - 1;
            if (i >= 2) { cmdB2.Content = buttonText[i - 2]; }
            cmdB2.Tag = i - 2;
            if (i >= 3) { cmdB1.Content = buttonText[i - 3]; }
            cmdB1.Tag = i - 3;

            // Underscores are removed before matching, so an access-key caption such as "_Cancel"
            // still marks its button as the cancel button.
            cmdB1.IsCancel = cmdB1.Content.ToString().Replace("_", string.Empty).Contains("Cancel");
            cmdB2.IsCancel = cmdB2.Content.ToString().Replace("_", string.Empty).Contains("Cancel");
            cmdB3.IsCancel = cmdB3.Content.ToString().Replace("_", string.Empty).Contains("Cancel");

            // These values remain if the window closes without any button click.
            ClickedButton = -1;
            ClickedText = string.Empty;
            Title = titleText;
            this.txtMessage.Text = messageText;
        }

        /// <summary>
        /// Each Tag holds its button's index into buttonText.
        /// </summary>
        private void Button1_Click(object sender, RoutedEventArgs e)
        {
            ClickedText = cmdB1.Content.ToString();
            ClickedButton = (int)cmdB1.Tag;

            this.Hide();
        }
        private void Button2_Click(object sender, RoutedEventArgs e)
        {
            ClickedText = cmdB2.Content.ToString();
            ClickedButton = (int)cmdB2.Tag;

            this.Hide();
        }
        private void Button3_Click(object sender, RoutedEventArgs e)
        {
            ClickedText = cmdB3.Content.ToString();
            ClickedButton = (int)cmdB3.Tag;

            this.Hide();
        }
    }
}
