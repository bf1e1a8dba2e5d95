/*
 * Shows modal SimpleDialog message boxes with given button captions and returns the index of the
 * clicked button, starting at 0 for the first caption. Each helper builds the dialog, shows it,
 * reads ClickedButton and then closes it; the overloads taking enums convert the default or the
 * result to and from that index. A save-file dialog for text files is also offered.
 */
using System.Windows.Forms;

namespace Pegasus.Stocktake
{
    public enum MessageIcon { Information, Question }

    public enum MessageResult { OK, Cancel }

    static class SConstants
    {
        /// <summary>
        /// The default button's index in the dialog's captions.
        /// </summary>
        public enum ePegMessageBoxDefault { First = 0, Second = 1 }
    }

    static class SStandardDialogs
    {
        public static int MessageBox(string titleText, string messageText, string[] buttonsText, int defaultButton)
        {
            int clickedButton = 0;
            SimpleDialog simpleDialog = new SimpleDialog(titleText, messageText, buttonsText, defaultButton);
            simpleDialog.ShowDialog();
            // Read after ShowDialog returns and before Close.
            clickedButton = simpleDialog.ClickedButton;
            simpleDialog.Close();

            return clickedButton;
        }

        public static int MessageBoxOKCancel(string titleText, string messageText, int defaultButton)
        {
            int clickedButton = 0;
            // OK is index 0 and Cancel index 1, so defaultButton 1 makes Cancel the default.
            SimpleDialog simpleDialog = new SimpleDialog(titleText, messageText, new string[] { "_OK", "_Cancel" }, defaultButton);
            simpleDialog.ShowDialog();
            clickedButton = simpleDialog.ClickedButton;
            simpleDialog.Close();

            return clickedButton;
        }

        /// <summary>
        /// The icon is not shown: SimpleDialog has no place for one.
        /// </summary>
        public static MessageResult MessageBoxOKCancel(string titleText, string messageText, MessageIcon icon)
        {
            // OK is the default; index 0 maps to OK and any other index to Cancel.
            return MessageBoxOKCancel(titleText, messageText, 0) == 0 ? MessageResult.OK : MessageResult.Cancel;
        }

        public static int MessageBoxOKOnly(string titleText, string messageText)
        {
            int clickedButton = 0;
            SimpleDialog simpleDialog = new SimpleDialog(titleText, messageText, new string[] { "_OK" }, 0);
            simpleDialog.ShowDialog();
            clickedButton = simpleDialog.ClickedButton;
            simpleDialog.Close();

            return clickedButton;
        }

        public static int MessageBoxYesNo(string titleText, string messageText, int defaultButton)
        {
            int clickedButton = 0;
            SimpleDialog simpleDialog = new SimpleDialog(titleText, messageText, new string[] { "_Yes", "_No" }, defaultButton);
            simpleDialog.ShowDialog();
            clickedButton = simpleDialog.ClickedButton;
            simpleDialog.Close();

            return clickedButton;
        }

        public static int MessageBoxYesNo(string titleText, string messageText, SConstants.ePegMessageBoxDefault defaultButton)
        {
            // First and Second give index 0 and 1, so Yes or No is the default.
            return MessageBoxYesNo(titleText, messageText, (int)defaultButton);
        }

        /// <summary>
        /// Shows Yes and No with the button set's value as the default index, and returns the
        /// clicked index as the result: for OKCancel (1) No is the default, Yes (0) gives None and
        /// No (1) gives OK.
        /// </summary>
        public static System.Windows.MessageBoxResult MessageBoxYesNo(string titleText, string messageText, System.Windows.MessageBoxButton buttons)
        {
            return (System.Windows.MessageBoxResult)MessageBoxYesNo(titleText, messageText, (int)buttons);
        }

        static internal void NotYetImplemented()
        {
            SStandardDialogs.MessageBoxOKOnly("NOT YET IMPLEMENTED", "This functionality is not yet implemented.");
        }

        static internal string NewFileDialog(string suggestedFile)
        {
            // The using block disposes the dialog on either return.
            using (SaveFileDialog dlg = new SaveFileDialog())
            {
                dlg.FileName = suggestedFile;
                // The text-file filter comes first, so it is the one selected at start.
                dlg.Filter = "Text Files (*.txt)|*.txt|All Files|*.*";
                // Returns the chosen path, or empty text when the user does not press OK.
                if (dlg.ShowDialog() == DialogResult.OK) return dlg.FileName;
                else return string.Empty;
            }
        }
    }
}
