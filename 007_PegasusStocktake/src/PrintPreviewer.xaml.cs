using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Windows.Xps;
using System.Windows.Xps.Packaging;

namespace Pegasus.Stocktake
{
	/// <summary>
	/// Provides a preview window for a print document.
	/// </summary>
	public partial class PrintPreviewer : Window
	{
		private PrintDialog printDialog;
		private string documentTitle = string.Empty;
		private string tempFileName = string.Empty;
		private XpsDocument xpsDocument;

		/// <summary>
		/// Instantiates a new instance of the PrintPreviewer class.
		/// </summary>
		public PrintPreviewer()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Sets the print dialog.
		/// </summary>
		/// <param name="dialog">The print dialog being used.</param>
		public void SetPrintDialog(PrintDialog dialog)
		{
			printDialog = dialog;
		}

		/// <summary>
		/// Sets the title of the document being shown.
		/// </summary>
		/// <param name="title">The title of the document being shown.</param>
		public void SetTitle(string title)
		{
			documentTitle = title;
		}

		/// <summary>
		/// Sets the document being shown.
		/// </summary>
		/// <param name="paginator">A document paginator for printing.</param>
		public void SetDocument(DocumentPaginator paginator)
		{
			// Create a temporary file that holds an XPS version of our document
			tempFileName = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName());
			// GetRandomFileName only returns a name and creates no file; deleting first makes sure
			// the XPS package below starts as a new, empty file.
			System.IO.File.Delete(tempFileName);

			// The package stays open while the viewer loads its pages; Cleanup closes it.
			xpsDocument = new XpsDocument(tempFileName, System.IO.FileAccess.ReadWrite);
			{
				XpsDocumentWriter docWriter = XpsDocument.CreateXpsDocumentWriter(xpsDocument);
				VisualsToXpsDocument docWriterCollator = (VisualsToXpsDocument)docWriter.CreateVisualsCollator();
				// One batch writes every page into a single fixed document, in paginator order.
				docWriterCollator.BeginBatchWrite();
				for (int i = 0; i < paginator.PageCount; i++)
				{
					docWriterCollator.Write(paginator.GetPage(i).Visual);
				}
				docWriterCollator.EndBatchWrite();

				docViewer.Document = xpsDocument.GetFixedDocumentSequence();
				docViewer.PrintPaginator = paginator;
				// The dialog and title are read only here, so SetPrintDialog and SetTitle must be
				// called before SetDocument to take effect.
				docViewer.PrintDialog = printDialog;
				docViewer.Title = documentTitle;
				docViewer.FitToWidth();
			}
		}

		/// <summary>
		/// Gets whether or not the document was printed.
		/// </summary>
		/// <returns>True if the user clicked the print button, otherwise false.</returns>
		internal bool Printed()
		{
			return docViewer.Printed;
		}

		/// <summary>
		/// Closes and deletes only the file made by the most recent SetDocument call.
		/// </summary>
		internal void Cleanup()
		{
			xpsDocument.Close();
			System.IO.File.Delete(tempFileName);
		}
	}
}
