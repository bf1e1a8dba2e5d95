/*
 * Draws one printed page from a list of typed elements, each a short type code plus a
 * '|'-separated argument string. OnRender resets a shared cursor to the top-left, derives the
 * usable size from Width, Height and the 75-unit margin, and splits the usable width into 20 equal
 * column parts; it then dispatches each element in list order to a drawing method. Body methods
 * draw their fields at column offsets and move the cursor down by the height
 * SPrintUtils.ElementHeight gives for their code, or by a height carried in the arguments for
 * comments, while footers draw against the page bottom without moving it.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// Each page keeps its own element list; the layout state is static, so only one page may
    /// render at a time.
    /// </summary>
    public class PrintingPageElement : UserControl
    {
        /// <summary>
        /// Applied to all four sides in the constructor, so each usable dimension loses twice this
        /// value.
        /// </summary>
        private const double PageMargin = 75;
        private const double HeaderHeight = 25;
        /// <summary>
        /// Also serves as the column count: usableWidth / LineHeight yields 20 parts, and
        /// usableWidthPart * LineHeight spans the whole usable width again.
        /// </summary>
        private const double LineHeight = 20;
        private const double DefaultPoints = 12;                        //standard print size
        private List<CPrintElement> elementsToPrint;
        private static Point curPoint;                                  //the current point
        private static double usableWidth;                              //the usable width of a page
        private static double usableHeight;                             //the usable height of the page
        private static double usableWidthPart;                          //the usable width divided into parts as spacing

        #region Public Functions and Properties
        /// <param name="elementsList">
        /// list of CPrintElements to draw on this page
        /// </param>
        public PrintingPageElement(List<CPrintElement> elementsList)
        {
            elementsToPrint = elementsList;
            Margin = new Thickness(PageMargin);
        }

        #endregion

        protected override void OnRender(DrawingContext dc)
        {
            // The cursor is static, so restarting it at 0,0 here keeps one page's position from
            // carrying into the next page rendered.
            curPoint = new Point(0, 0);
            // Example: Width 850 and Height 1100 with 75 on each side give usableWidth 700,
            // usableHeight 950 and usableWidthPart 35.
            usableWidth = Width - Margin.Left - Margin.Right;
            usableHeight = Height - Margin.Top - Margin.Bottom;
            usableWidthPart = usableWidth / LineHeight;

            // Elements are drawn strictly in list order, so each body element lands below the ones
            // before it; a code not listed below is skipped without drawing or moving the cursor.
            for (int i = 0; i < elementsToPrint.Count; i++)
            {
                switch (elementsToPrint[i].ElementType)
                {
                    case "SPH":
                        PrintSummaryPageHeader(elementsToPrint[i].ElementArgs, dc);
                        break;

                    case "SI":
                        PrintSummaryItem(elementsToPrint[i].ElementArgs, dc);
                        break;

                    case "SC":
                        PrintSummaryComment(elementsToPrint[i].ElementArgs, dc);
                        break;

                    case "SPF":
                        PrintSummaryPageFooter(elementsToPrint[i].ElementArgs, dc);
                        break;

                    case "WPH":
                        PrintWorksheetPageHeader(elementsToPrint[i].ElementArgs, dc);
                        break;

                    case "WI":
                        PrintWorksheetItem(elementsToPrint[i].ElementArgs, dc);
                        break;

                    case "WS":
                        PrintWorksheetSerialItem(elementsToPrint[i].ElementArgs, dc);
                        break;

                    case "WSA":
                        PrintWorksheetSerialAdditional(elementsToPrint[i].ElementArgs, dc);
                        break;

                    case "WB":
                        PrintWorksheetBatchItem(elementsToPrint[i].ElementArgs, dc);
                        break;

                    case "WBA":
                        PrintWorksheetBatchAdditional(elementsToPrint[i].ElementArgs, dc);
                        break;

                    case "WC":
                        PrintWorksheetComment(elementsToPrint[i].ElementArgs, dc);
                        break;

                    case "WPF":
                        PrintWorksheetPageFooter(elementsToPrint[i].ElementArgs, dc);
                        break;
                }
            }
        }

        #region DrawingFunctions

        /// <summary>
        /// Shared switch read by MakeText; header methods set it to true around their label text
        /// and back to false before the values, so everything drawn afterwards is normal weight.
        /// </summary>
        private static bool useBold = false;

        #region Text Format

        private static FormattedText MakeText(string text)
        {
            return MakeText(text, DefaultPoints, false, useBold);
        }

        /// <summary>
        /// Single line limited to maxWidth: text that would wrap onto a second line is not drawn,
        /// which keeps each value inside its column.
        /// </summary>
        private static FormattedText MakeText(string text, double maxWidth)
        {
            FormattedText ft = new FormattedText(text, System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, new Typeface("Tahoma"), DefaultPoints, Brushes.Black);
            ft.SetFontWeight((useBold ? FontWeights.Bold : FontWeights.Normal));
            ft.MaxLineCount = 1;
            ft.Trimming = TextTrimming.None;
            ft.MaxTextWidth = maxWidth;
            return ft;
        }

        /// <summary>
        /// Like the single-line form but with a chosen size and line limit; TextAtTall passes 99
        /// lines so comment text wraps within the width, and TextTitle passes 16 points.
        /// </summary>
        private static FormattedText MakeText(string text, double maxWidth, double overridePoints, int maxLines)
        {
            FormattedText ft = new FormattedText(text, System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, new Typeface("Tahoma"), overridePoints, Brushes.Black); 
            ft.SetFontWeight((useBold ? FontWeights.Bold : FontWeights.Normal));
            ft.MaxLineCount = maxLines;
            ft.Trimming = TextTrimming.None;
            ft.MaxTextWidth = maxWidth;
            return ft;
        }

        private static FormattedText MakeText(string text, double points, bool bold, bool italic)
        {
            FormattedText ft = new FormattedText(text, System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, new Typeface("Tahoma"), points, Brushes.Black);
            ft.SetFontWeight((bold ? FontWeights.Bold : FontWeights.Normal));
            ft.SetFontStyle((italic ? FontStyles.Italic : FontStyles.Normal));
            return ft;
        }

        #endregion

        #region Text and Drawing

        private void TextAtTall(DrawingContext dc, string text, double left, double top, double width)
        {
            dc.DrawText(MakeText(text, width, DefaultPoints, 99), new Point(left, top));
        }

        private void TextAt(DrawingContext dc, string text, double left, double top, double width)
        {
            dc.DrawText(MakeText(text, width), new Point(left, top));
        }

        /// <summary>
        /// Centres the title within left to left+width, that is x = left + (width - title.Width) /
        /// 2. Example: left 0, width 700 and a title 160 wide give x = 270.
        /// </summary>
        private void TextTitle(DrawingContext dc, string text, double left, double top, double width)
        {
            FormattedText title = MakeText(text, width, 16, 1);
            dc.DrawText(title, new Point((((left + left + width) - title.Width) / 2), top));
        }

        /// <summary>
        /// Outline only, with no fill brush and a 1-unit pen; the worksheet methods use it to mark
        /// blank fields.
        /// </summary>
        private void FrameAt(DrawingContext dc, double left, double top, double width, double height)
        {            
            dc.DrawRectangle(null, new Pen(Brushes.Black, 1), new Rect(left, top, width, height));            
        }

        /// <summary>
        /// A filled rectangle 1 unit high from x 0 across the whole usable width, ignoring the
        /// cursor's X.
        /// </summary>
        private void HLineFull(DrawingContext dc, double top)
        {
            dc.DrawRectangle(Brushes.Black, null, new Rect(0, top, usableWidth, 1));
        }
        #endregion

        #region PrintSummary
        /// <summary>
        /// Expects at least three '|'-separated values for the Stocktake, Company and Printed On
        /// labels; fewer makes the arg indexing throw IndexOutOfRangeException. Labels sit at
        /// cursor Y + 20, 40 and 60, column headings at + 85 and the rule at + 105, all inside the
        /// 110 the cursor then advances.
        /// </summary>
        private void PrintSummaryPageHeader(string args, DrawingContext dc)
        {
            string[] arg = args.Split('|');

            useBold = true;
            TextTitle(dc, "Stocktake Items", curPoint.X, curPoint.Y, usableWidthPart * LineHeight);
            TextAt(dc, "Stocktake", curPoint.X, curPoint.Y + LineHeight, usableWidthPart * 3);
            TextAt(dc, "Company", curPoint.X, curPoint.Y + 2 * LineHeight, usableWidthPart * 3);
            TextAt(dc, "Printed On", curPoint.X, curPoint.Y + 3 * LineHeight, usableWidthPart * 3);

            // Column grid in twentieths: Ware. at 0, Stock Item 1 to 7, Expected 7 to 9, the three
            // counts at 9, 11 and 13, Status from 15; PrintSummaryItem uses the same offsets so
            // its rows line up under these headings.
            TextAt(dc, "Ware.", curPoint.X, curPoint.Y + 80 + 5, usableWidthPart);
            TextAt(dc, "Stock Item", curPoint.X + usableWidthPart, curPoint.Y + 80 + 5, usableWidthPart * 6);
            TextAt(dc, "Expected", curPoint.X + usableWidthPart * 7, curPoint.Y + 80 + 5, usableWidthPart * 2);
            TextAt(dc, SGlobals.Translate("Count") + " 1", curPoint.X + usableWidthPart * 9, curPoint.Y + 80 + 5, usableWidthPart * 2);
            TextAt(dc, SGlobals.Translate("Count") + " 2", curPoint.X + usableWidthPart * 11, curPoint.Y + 80 + 5, usableWidthPart * 2);
            TextAt(dc, SGlobals.Translate("Count") + " 3", curPoint.X + usableWidthPart * 13, curPoint.Y + 80 + 5, usableWidthPart * 2);
            TextAt(dc, "Status", curPoint.X + usableWidthPart * 15, curPoint.Y + 80 + 5, usableWidthPart * 6);

            useBold = false;
            // Values start at part 3, just right of the labels, which are cut to 3 parts wide.
            TextAt(dc, arg[0], curPoint.X + usableWidthPart * 3, curPoint.Y + LineHeight, usableWidthPart * 10);
            TextAt(dc, arg[1], curPoint.X + usableWidthPart * 3, curPoint.Y + 2 * LineHeight, usableWidthPart * 10);
            TextAt(dc, arg[2], curPoint.X + usableWidthPart * 3, curPoint.Y + 3 * LineHeight, usableWidthPart * 10);

            HLineFull(dc, (curPoint.Y + 100 + 5));

            curPoint.Y += SPrintUtils.ElementHeight("SPH");
        }

        /// <summary>
        /// Needs seven values in the heading column order; each is cut to one line at its column
        /// width.
        /// </summary>
        private void PrintSummaryItem(string args, DrawingContext dc)
        {
            string[] arg = args.Split('|');

            TextAt(dc, arg[0], curPoint.X + usableWidthPart * 0, curPoint.Y, usableWidthPart * 1);
            TextAt(dc, arg[1], curPoint.X + usableWidthPart * 1, curPoint.Y, usableWidthPart * 6);
            TextAt(dc, arg[2], curPoint.X + usableWidthPart * 7, curPoint.Y, usableWidthPart * 2);
            TextAt(dc, arg[3], curPoint.X + usableWidthPart * 9, curPoint.Y, usableWidthPart * 2);
            TextAt(dc, arg[4], curPoint.X + usableWidthPart * 11, curPoint.Y, usableWidthPart * 2);
            TextAt(dc, arg[5], curPoint.X + usableWidthPart * 13, curPoint.Y, usableWidthPart * 2);
            TextAt(dc, arg[6], curPoint.X + usableWidthPart * 15, curPoint.Y, usableWidthPart * 5);

            curPoint.Y += SPrintUtils.ElementHeight("SI");
        }

        /// <summary>
        /// arg[0] is the height to advance, parsed with the current culture, so a non-number throws
        /// FormatException; arg[1] is text that may wrap over many lines across the full width,
        /// drawn 5 units above the cursor. A height smaller than the wrapped text lets the next
        /// element overlap it; EstimateHeight measures with the same 12-point Tahoma font.
        /// </summary>
        private void PrintSummaryComment(string args, DrawingContext dc)
        {
            string[] arg = args.Split('|');

            TextAtTall(dc, arg[1], curPoint.X, curPoint.Y - 5, usableWidth);

            curPoint.Y += Double.Parse(arg[0]);
        }

        /// <summary>
        /// Placed from the usable height, not the cursor, and it leaves the cursor alone, so its
        /// position in the list does not affect where it lands. Example: usableHeight 950 puts the
        /// rule at 910 and the unchanged args text at 915 in part 18.
        /// </summary>
        private void PrintSummaryPageFooter(string args, DrawingContext dc)
        {
            Point footerPoint = new Point(0, (usableHeight - SPrintUtils.ElementHeight("SPF")));

            HLineFull(dc, footerPoint.Y);

            TextAt(dc, args, curPoint.X + usableWidthPart * 18, (footerPoint.Y + 5), usableWidthPart * 2);
        }
        #endregion

        #region PrintWorksheet
        /// <summary>
        /// Expects five values: those for the Stocktake, Company, Printed On and Operative labels,
        /// then the sheet value; a blank operative value gets an outline box. Labels sit at + 20 to
        /// + 80, column headings at + 105, the rule at + 125, and the cursor then moves 130.
        /// </summary>
        private void PrintWorksheetPageHeader(string args, DrawingContext dc)
        {
            string[] arg = args.Split('|');

            useBold = true;
            TextTitle(dc, "Stocktake " + SGlobals.Translate("Sheet"), curPoint.X, curPoint.Y, usableWidthPart * LineHeight);
            TextAt(dc, "Stocktake", curPoint.X, curPoint.Y + LineHeight, usableWidthPart * 3);
            TextAt(dc, "Company", curPoint.X, curPoint.Y + 2 * LineHeight, usableWidthPart * 3);
            TextAt(dc, "Printed On", curPoint.X, curPoint.Y + 3 * LineHeight, usableWidthPart * 3);
            TextAt(dc, SGlobals.Translate("Operative"), curPoint.X, curPoint.Y + 4 * LineHeight, usableWidthPart * 3);
            TextAt(dc, SGlobals.Translate("Sheet"), curPoint.X + usableWidthPart * 16, curPoint.Y + LineHeight, usableWidthPart * 3);

            TextAt(dc, "Stock Ref.", curPoint.X, curPoint.Y + 105, usableWidthPart * 4);
            TextAt(dc, "Description", curPoint.X + usableWidthPart * 4, curPoint.Y + 105, usableWidthPart * 8);
            TextAt(dc, "Ware.", curPoint.X + usableWidthPart * 12, curPoint.Y + 105, usableWidthPart * 1.5);
            TextAt(dc, "Loc.", curPoint.X + usableWidthPart * 13.5, curPoint.Y + 105, usableWidthPart * 2.5);
            TextAt(dc, "Units", curPoint.X + usableWidthPart * 16, curPoint.Y + 105, usableWidthPart * 2);
            TextAt(dc, "Quantity", curPoint.X + usableWidthPart * 18, curPoint.Y + 105, usableWidthPart * 2);

            useBold = false;
            TextAt(dc, arg[0], curPoint.X + usableWidthPart * 3, curPoint.Y + LineHeight, usableWidthPart * 10);
            TextAt(dc, arg[1], curPoint.X + usableWidthPart * 3, curPoint.Y + 2 * LineHeight, usableWidthPart * 10);
            TextAt(dc, arg[2], curPoint.X + usableWidthPart * 3, curPoint.Y + 3 * LineHeight, usableWidthPart * 10);
            TextAt(dc, arg[3], curPoint.X + usableWidthPart * 3, curPoint.Y + 4 * LineHeight, usableWidthPart * 10);
            if (arg[3].Trim().Length == 0)
            {
                FrameAt(dc, curPoint.X + usableWidthPart * 3, curPoint.Y + 4 * LineHeight, (usableWidthPart * 10), LineHeight);
            }
            // The sheet value goes in part 19, one part wide, to the right of the Sheet label at
            // part 16.
            TextAt(dc, arg[4], curPoint.X + usableWidthPart * 19, curPoint.Y + LineHeight, usableWidthPart);

            HLineFull(dc, curPoint.Y + 125);

            curPoint.Y += SPrintUtils.ElementHeight("WPH");
        }

        /// <summary>
        /// Six values in the heading column order; a blank quantity (arg[5]) gets an outline box
        /// one unit narrower than its two parts, so its right edge ends one unit inside the usable
        /// width.
        /// </summary>
        private void PrintWorksheetItem(string args, DrawingContext dc)
        {
            string[] arg = args.Split('|');

            TextAt(dc, arg[0], curPoint.X, curPoint.Y, usableWidthPart * 4);
            TextAt(dc, arg[1], curPoint.X + usableWidthPart * 4, curPoint.Y, usableWidthPart * 8);
            TextAt(dc, arg[2], curPoint.X + usableWidthPart * 12, curPoint.Y, usableWidthPart * 1.5);
            TextAt(dc, arg[3], curPoint.X + usableWidthPart * 13.5, curPoint.Y, usableWidthPart * 2.5);
            TextAt(dc, arg[4], curPoint.X + usableWidthPart * 16, curPoint.Y, usableWidthPart * 2);
            TextAt(dc, arg[5], curPoint.X + usableWidthPart * 18, curPoint.Y, usableWidthPart * 2);
            if (arg[5].Trim().Length == 0)
            {
                FrameAt(dc, curPoint.X + usableWidthPart * 18, curPoint.Y, (usableWidthPart * 2 - 1), LineHeight);
            }

            curPoint.Y += SPrintUtils.ElementHeight("WI");
        }

        /// <summary>
        /// Draws arg[0], arg[1], arg[2] and arg[4] but not arg[3] or arg[5], so the string needs at
        /// least five fields; nothing is drawn in the Loc. or Quantity columns and no box is
        /// framed.
        /// </summary>
        private void PrintWorksheetSerialItem(string args, DrawingContext dc)
        {
            string[] arg = args.Split('|');

            TextAt(dc, arg[0], curPoint.X, curPoint.Y, usableWidthPart * 4);
            TextAt(dc, arg[1], curPoint.X + usableWidthPart * 4, curPoint.Y, usableWidthPart * 8);
            TextAt(dc, arg[2], curPoint.X + usableWidthPart * 12, curPoint.Y, usableWidthPart * 1);
            TextAt(dc, arg[4], curPoint.X + usableWidthPart * 16, curPoint.Y, usableWidthPart * 3);

            curPoint.Y += SPrintUtils.ElementHeight("WS");
        }

        /// <summary>
        /// Fills only the Description, Loc. and Quantity columns from arg[1], arg[3] and arg[5], so
        /// it needs six fields; a blank quantity is boxed as in PrintWorksheetItem.
        /// </summary>
        private void PrintWorksheetSerialAdditional(string args, DrawingContext dc)
        {
            string[] arg = args.Split('|');

            TextAt(dc, arg[1], curPoint.X + usableWidthPart * 4, curPoint.Y, usableWidthPart * 8);
            TextAt(dc, arg[3], curPoint.X + usableWidthPart * 13.5, curPoint.Y, usableWidthPart * 2.5);
            TextAt(dc, arg[5], curPoint.X + usableWidthPart * 18, curPoint.Y, usableWidthPart * 2);
            if (arg[5].Trim().Length == 0)
            {
                FrameAt(dc, curPoint.X + usableWidthPart * 18, curPoint.Y, (usableWidthPart * 2 - 1), LineHeight);
            }

            curPoint.Y += SPrintUtils.ElementHeight("WSA");
        }

        /// <summary>
        /// Same column layout and field needs as PrintWorksheetSerialItem.
        /// </summary>
        private void PrintWorksheetBatchItem(string args, DrawingContext dc)
        {
            string[] arg = args.Split('|');

            TextAt(dc, arg[0], curPoint.X, curPoint.Y, usableWidthPart * 4);
            TextAt(dc, arg[1], curPoint.X + usableWidthPart * 4, curPoint.Y, usableWidthPart * 8);
            TextAt(dc, arg[2], curPoint.X + usableWidthPart * 12, curPoint.Y, usableWidthPart);
            TextAt(dc, arg[4], curPoint.X + usableWidthPart * 16, curPoint.Y, usableWidthPart * 3);

            curPoint.Y += SPrintUtils.ElementHeight("WB");
        }

        /// <summary>
        /// Same column layout, field needs and blank-quantity box as
        /// PrintWorksheetSerialAdditional.
        /// </summary>
        private void PrintWorksheetBatchAdditional(string args, DrawingContext dc)
        {
            string[] arg = args.Split('|');

            TextAt(dc, arg[1], curPoint.X + usableWidthPart * 4, curPoint.Y, usableWidthPart * 8);
            TextAt(dc, arg[3], curPoint.X + usableWidthPart * 13.5, curPoint.Y, usableWidthPart * 2.5);
            TextAt(dc, arg[5], curPoint.X + usableWidthPart * 18, curPoint.Y, usableWidthPart * 2);
            if (arg[5].Trim().Length == 0)
            {
                FrameAt(dc, curPoint.X + usableWidthPart * 18, curPoint.Y, (usableWidthPart * 2 - 1), LineHeight);
            }

            curPoint.Y += SPrintUtils.ElementHeight("WBA");
        }

        /// <summary>
        /// Same contract as PrintSummaryComment: arg[0] is the height to advance and arg[1] the
        /// wrapped text.
        /// </summary>
        private void PrintWorksheetComment(string args, DrawingContext dc)
        {
            string[] arg = args.Split('|');

            TextAtTall(dc, arg[1], curPoint.X, curPoint.Y - 5, usableWidth);

            curPoint.Y += Double.Parse(arg[0]);
        }

        /// <summary>
        /// Like the summary footer but prefixes "Page " to args; ElementHeight gives 40 for both
        /// codes, so the rule sits 40 units above the usable bottom.
        /// </summary>
        private void PrintWorksheetPageFooter(string args, DrawingContext dc)
        {
            Point footerPoint = new Point(0, (usableHeight - SPrintUtils.ElementHeight("WPF")));

            HLineFull(dc, footerPoint.Y);

            TextAt(dc, "Page " + args, curPoint.X + usableWidthPart * 18, (footerPoint.Y + 5), usableWidthPart * 2);
        }
        #endregion

        #endregion
    };
}
