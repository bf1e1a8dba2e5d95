/*
 * Collects print elements into a static list, each tagged with its page number and a type code
 * from Elements, then prints or previews them through a PrintingPaginator sized to the chosen
 * printer's printable area. Callers must call ResetElements before AddElement and call NewPage to
 * move later elements onto the next page; title and orientation sit in static fields that
 * ResetElements leaves unchanged. ElementHeight and EstimateHeight give the vertical space each
 * element needs, the same figures PrintingPageElement uses to move its cursor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Printing;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// Immutable record of one element: its sequence ID, page number, type code and '|'-separated
    /// argument string.
    /// </summary>
    public class CPrintElement
    {
        internal int ElementID { get; private set; }
        internal string ElementType { get; private set; }
        internal string ElementArgs { get; private set; }
        internal int ElementPage { get; private set; }

        public CPrintElement(int newID, int newPage, string newType, string newArgs)
        {
            ElementID = newID;
            ElementPage = newPage;
            ElementType = newType;
            ElementArgs = newArgs;
        }
    }

    internal static class SPrintUtils
    {
        internal static class Elements
        {
            internal const string SummaryPageHeader = "SPH";
            internal const string SummaryItem = "SI";
            internal const string SummaryComment = "SC";
            internal const string SummaryPageFooter = "SPF";
            internal const string WorksheetPageHeader = "WPH";
            internal const string WorksheetItem = "WI";
            internal const string WorksheetBatchItem = "WB";
            internal const string WorksheetBatchAdditional = "WBA";
            internal const string WorksheetSerialItem = "WS";
            internal const string WorksheetSerialAdditional = "WSA";
            internal const string WorksheetComment = "WC";
            internal const string WorksheetPageFooter = "WPF";
        }

        private static List<CPrintElement> printElements;
        private static int currentPage;
        private static string documentTitle = string.Empty;
        private static PageOrientation documentOrientation = PageOrientation.Portrait;        

        #region Convenience Functions

        /// <summary>
        /// Must run before the first AddElement, since printElements starts null and Count would
        /// throw NullReferenceException.
        /// </summary>
        internal static void ResetElements()
        {
            printElements = new List<CPrintElement>();
            currentPage = 1;
        }

        /// <summary>
        /// Only the exact string "L" selects landscape; any other value, including null, gives
        /// portrait.
        /// </summary>
        internal static void SetOrientation(string orientation)
        {
            documentOrientation = (orientation == "L" ? PageOrientation.Landscape : PageOrientation.Portrait);
        }

        internal static void SetDocumentTitle(string title)
        {
            documentTitle = title;
        }

        internal static void NewPage()
        {
            currentPage++;
        }

        /// <summary>
        /// Returns the current page number, which is the page total once all elements are added; it
        /// is 1 right after ResetElements.
        /// </summary>
        internal static int PageCount()
        {
            return currentPage;
        }

        /// <summary>
        /// Each ID is one more than the largest so far, starting at 1, so IDs rise in insertion
        /// order; the Max scan walks the whole list on every add.
        /// </summary>
        internal static void AddElement(string elementType, string elementArgs)
        {
            Int32 newID;

            if (printElements.Count == 0)
            {
                newID = 1;
            }
            else
            {
                newID = printElements.Max(x => x.ElementID) + 1;
            }

            printElements.Add(new CPrintElement(newID, currentPage, elementType, elementArgs));
        }

        /// <summary>
        /// Vertical units each fixed-height element takes; SC, WC and any unknown code fall through
        /// to 40, although comment drawing advances by its own parsed height instead.
        /// </summary>
        internal static int ElementHeight(string elementType)
        {
            switch (elementType)
            {
                case "SPH":
                    return 110;
                case "SI":
                    return 20;
                case "SPF":
                    return 40;

                case "WPH":
                    return 130;
                case "WI":
                    return 25;
                case "WS":
                    return 25;
                case "WSA":
                    return 25;
                case "WB":
                    return 25;
                case "WBA":
                    return 25;
                case "WPF":
                    return 40;

            }

            return 40;
        }

        /// <summary>
        /// Measures text wrapped at printableWidth in 12-point Tahoma, the font and size comments
        /// are drawn with, rounding up; a measured height of 42.3 returns 43.
        /// </summary>
        internal static int EstimateHeight(string text, double printableWidth)
        {
            FormattedText ft = new FormattedText(text, System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, new Typeface("Tahoma"), 12, Brushes.Black);
            ft.MaxTextWidth = printableWidth;
            return (int)Math.Ceiling(ft.Height);
        }

        #endregion

        #region Print / Print Preview

        /// <summary>
        /// Returns false when the dialog is cancelled or PrintDocument throws; the exception
        /// message is shown in a message box instead of propagating.
        /// </summary>
        internal static bool Print()
        {
            bool printed = false;

            PrintDialog printDialog = PrinterSettings();
            if (printDialog != null)
            {
                printDialog.PrintTicket.PageOrientation = documentOrientation;

                double printableAreaWidth = printDialog.PrintableAreaWidth;
                double printableAreaHeight = printDialog.PrintableAreaHeight;

                PrintingPaginator printingPaginator = new PrintingPaginator(printElements, new Size(printableAreaWidth, printableAreaHeight));

                try
                {
                    printDialog.PrintDocument(printingPaginator, documentTitle);
                    printed = true;
                }
                catch (Exception e)
                {
                    SStandardDialogs.MessageBoxOKOnly("Printing Error", e.Message);
                }
            }

            return printed;
        }

        /// <summary>
        /// Same setup as Print, but the previewer window decides whether printing happens; its
        /// Printed result is read after Cleanup and before Close.
        /// </summary>
        internal static bool PrintPreview()
        {
            bool printed = false;

            PrintDialog printDialog = PrinterSettings();
            if (printDialog != null)
            {
                printDialog.PrintTicket.PageOrientation = documentOrientation;

                double printableAreaWidth = printDialog.PrintableAreaWidth;
                double printableAreaHeight = printDialog.PrintableAreaHeight;

                PrintingPaginator printingPaginator = new PrintingPaginator(printElements, new Size(printableAreaWidth, printableAreaHeight));

                PrintPreviewer printPreviewer = new PrintPreviewer();
                printPreviewer.SetTitle(documentTitle);
                printPreviewer.SetPrintDialog(printDialog);
                printPreviewer.SetDocument(printingPaginator);
                printPreviewer.ShowDialog();
                printPreviewer.Cleanup();
                printed = printPreviewer.Printed();
                printPreviewer.Close();
            }

            return printed;
        }

        /// <summary>
        /// Shows the print dialog with page ranges disabled and returns null unless the user
        /// confirms. Orientation is applied to the queue's user ticket before showing and again
        /// after, so the document orientation replaces any choice made in the dialog.
        /// </summary>
        internal static PrintDialog PrinterSettings()
        {
            PrintDialog printDialog = new PrintDialog();
            printDialog.PrintQueue.UserPrintTicket.PageOrientation = documentOrientation;
            printDialog.UserPageRangeEnabled = false;

            bool? dialogResult = printDialog.ShowDialog();
            if (!dialogResult.GetValueOrDefault() || !dialogResult.HasValue)
            {
                printDialog = null;
            }
            else
            {
                printDialog.PrintQueue.UserPrintTicket.PageOrientation = documentOrientation;
            }

            return printDialog;
        }

        /// <summary>
        /// Finds a printer by name among local and connected queues without showing a dialog; the
        /// match is exact and case-sensitive, a later match replaces an earlier one, and null is
        /// returned when nothing matches.
        /// </summary>
        internal static PrintDialog PrinterSettings(string printerName)
        {
            PrintDialog printDialog = null;

            System.Printing.PrintServer localPrinter = new System.Printing.PrintServer();
            PrintQueueCollection printQueues = localPrinter.GetPrintQueues(new[] { EnumeratedPrintQueueTypes.Local, EnumeratedPrintQueueTypes.Connections });

            foreach (PrintQueue pq in printQueues)
            {
                if (pq.Name.Equals(printerName))
                {
                    pq.UserPrintTicket.PageOrientation = documentOrientation;

                    printDialog = new PrintDialog();
                    printDialog.PrintQueue = pq;
                }
            }
            
            return printDialog;
        }
        #endregion
    }
}
