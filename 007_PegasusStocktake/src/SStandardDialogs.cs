using System.Windows.Forms;

namespace Pegasus.Stocktake
{
    static class SStandardDialogs
    {
        /// <summary>
        /// Returns the ClickedButton value from the dialog for the button pressed.
        /// </summary>
        public static int MessageBox(string titleText, string messageText, string[] buttonsText, int defaultButton)
        {
            int clickedButton = 0;
            SimpleDialog simpleDialog = new SimpleDialog(titleText, messageText, buttonsText, defaultButton);
            simpleDialog.ShowDialog();
            clickedButton = simpleDialog.ClickedButton;
            simpleDialog.Close();

            return clickedButton;
        }

        public static int MessageBoxOKCancel(string titleText, string messageText, int defaultButton)
        {
            int clickedButton = 0;
            SimpleDialog simpleDialog = new SimpleDialog(titleText, messageText, new string[] { "_OK", "_Cancel" }, defaultButton);
            simpleDialog.ShowDialog();
            clickedButton = simpleDialog.ClickedButton;
            simpleDialog.Close();

            return clickedButton;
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

        static internal void NotYetImplemented()
        {
            SStandardDialogs.MessageBoxOKOnly("NOT YET IMPLEMENTED", "This functionality is not yet implemented.");
        }

        /// <summary>
        /// Returns an empty string when the user cancels.
        /// </summary>
        static internal string NewFileDialog(string suggestedFile)
        {
            SaveFileDialog dlg = new SaveFileDialog();

            dlg.FileName = suggestedFile;
            dlg.Filter = "Text Files (*.txt)|*.txt|All Files|*.*";
            if (dlg.ShowDialog() == DialogResult.OK) return dlg.FileName;
            else return string.Empty;
        }
    }
}
