/*
 * A document viewer whose print command sends a separately supplied paginator, not the displayed
 * document, to a stored PrintDialog under the given title, and records that in Printed. Printed is
 * cleared each time the control loads, so it reports whether printing happened since the viewer
 * was shown. FindControlVisibility collapses the template's find toolbar by default and is applied
 * both when set and on load, because before the template exists the lookup finds nothing.
 */
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows;

namespace Pegasus.Stocktake
{
    public class PrintDocumentViewer : DocumentViewer
    {
        #region Private Declarations, Properties

        /// <summary>
        /// Set only by OnPrintCommand and reset to false by every Loaded event.
        /// </summary>
        public bool Printed { get; private set; }

        public string Title
        {
            get => thisTitle;
            set => thisTitle = value;
        }

        public PrintDialog PrintDialog
        {
            get => thisPrintDialog;
            set => thisPrintDialog = value;
        }

        public DocumentPaginator PrintPaginator
        {
            get => thisPaginator;
            set => thisPaginator = value;
        }

        /// <summary>
        /// Setting this after the template is applied takes effect at once; a value set earlier is
        /// picked up by the Loaded handler.
        /// </summary>
        public System.Windows.Visibility FindControlVisibility
        {
            get => findControlVisibility;
            set
            {
                findControlVisibility = value;
                UpdateFindControlVisibility();
            }
        }

        /// <summary>
        /// Does nothing when the template has no PART_FindToolBarHost or its content is not a
        /// HeaderedItemsControl, or there is no template yet, so it is safe to call before the
        /// template is applied.
        /// </summary>
        private void UpdateFindControlVisibility()
        {
            object resource = Template?.FindName("PART_FindToolBarHost", this);
            ContentControl findToolBarHost = resource as ContentControl;
            if (findToolBarHost != null)
            {
                HeaderedItemsControl findToolBar = findToolBarHost.Content as HeaderedItemsControl;
                if (findToolBar != null)
                {
                    findToolBar.Visibility = FindControlVisibility;
                }
            }
        }

        private PrintDialog thisPrintDialog = new PrintDialog();
        private DocumentPaginator thisPaginator;
        private string thisTitle = string.Empty;
        private Visibility findControlVisibility = Visibility.Collapsed;

        #endregion

        public PrintDocumentViewer() : base()
        {
            Loaded += new RoutedEventHandler(PrintDocumentViewer_Loaded);
        }

        void PrintDocumentViewer_Loaded(object sender, RoutedEventArgs e)
        {
            UpdateFindControlVisibility();
            Printed = false;
        }

        /// <summary>
        /// Replaces the base print behaviour, so the output is PrintPaginator rather than the
        /// viewer's Document; Printed becomes true only after PrintDocument returns without
        /// throwing.
        /// </summary>
        protected override void OnPrintCommand()
        {
            thisPrintDialog.PrintDocument(thisPaginator, thisTitle);
            Printed = true;
        }
    }
}
