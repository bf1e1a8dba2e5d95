/*
 * Keeps an in-memory list of stocktake worksheets for one header, loaded from StocktakeSheets, and
 * writes additions, updates and deletes back through SStocktakeDatabase. Creating a sheet gives it
 * the next sub number and adds detail lines for each summary passed in. It also records the sheet
 * in the first free of the three sub slots on each of those summaries. Deleting reverses this and
 * recalculates the sheets that share summaries with the deleted one. activeHeader, set by the load
 * and count methods, is the header new sheets and details receive. PrintWorksheets lays the sheets
 * out into height-limited pages of print elements and marks them printed after preview.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Windows.Forms;


namespace Pegasus.Stocktake
{
    class SWorksheets
    {

        /// <summary>
        /// GetWorksheets hands out this same list, so changes made by callers affect the cache.
        /// </summary>
        static List<CWorksheet> someWorksheets = new List<CWorksheet>();
        /// <summary>
        /// Stays 0 until LoadWorksheetsForHeader or HeaderHasWorksheets sets it, and CreateSheetFor
        /// and DeleteWorksheet rely on it.
        /// </summary>
        static int activeHeader = 0;

        #region LoadingMethods

        internal static void LoadWorksheetsForHeader(int headerID)
        {
            activeHeader = headerID;
            // Ordering by sub keeps the cached list in sub order.
            string sql = "select * from StocktakeSheets where sw_header=" + headerID.ToString() + " order by sw_sub";
            DataSet dataset = SStocktakeDatabase.GetDataSet(sql);

            // Cleared only after the query returned, so a failing query leaves the previous list
            // in place.
            someWorksheets.Clear();
            foreach (DataRow row in dataset.Tables[0].Rows)
            {
                CWorksheet worksheet = new CWorksheet();
                // Field<T> casts exactly, so sw_sub must come back as a 16-bit value and
                // sw_printed as a non-null bit; a mismatch throws.
                worksheet.SetID(row.Field<int>("sw_id"));
                worksheet.Header = row.Field<int>("sw_header");
                worksheet.Sub = row.Field<short>("sw_sub");
                worksheet.Operative = row.Field<string>("sw_operative");
                worksheet.Status = row.Field<string>("sw_status");
                worksheet.Printed = row.Field<bool>("sw_printed");
                someWorksheets.Add(worksheet);
            }
        }
        internal static bool HeaderHasWorksheets(int headerID)
        {
            // Also switches the active header, although it only counts rows.
            activeHeader = headerID;
            string sql = "select count(*) as c from StocktakeSheets where sw_header=" + headerID.ToString();
            DataSet dataset = SStocktakeDatabase.GetDataSet(sql);
            int count = int.Parse(dataset.Tables[0].Rows[0]["c"].ToString());

            return (count > 0);
        }
        internal static List<CWorksheet> GetWorksheets()
        {
            return someWorksheets;
        }
        internal static CWorksheet GetWorksheet(int id)
        {

            // Returns null when no cached sheet has the ID.
            if (someWorksheets.Exists(x => x.ID == id))
            {
                return someWorksheets.Find(x => x.ID == id);
            }
            else
            {
                return null;
            }
        }
        internal static short HighestSub()
        {
            // An empty cache gives 0, so the first sheet of a header gets sub 1.
            if (someWorksheets.Count() > 0)
            {
                return someWorksheets.Max(x => x.Sub);
            }
            else
            {
                return 0;
            }
        }


        #endregion

        #region SaveLoad
        internal static int AddWorksheet(CWorksheet worksheet)
        {
            // The next sub is the highest cached sub plus one, so subs 1, 2 and 4 give 5; gaps
            // left by deletions are not reused, and the cache must already hold the header's
            // sheets.
            worksheet.Sub = HighestSub();
            worksheet.Sub = (short)(worksheet.Sub + 1);
            int newID;
            StringBuilder s = new StringBuilder(string.Empty);
            s.Append("Insert Into StocktakeSheets (sw_header,sw_sub,sw_operative,sw_status,sw_printed) VALUES (");
            s.Append(worksheet.Header.ToSQL() + ",");
            s.Append(worksheet.Sub.ToSQL() + ",");
            s.Append(worksheet.Operative.ToSQL() + ",");
            s.Append(worksheet.Status.ToSQL() + ",");
            s.Append(worksheet.Printed.ToSQL() + ")");
            // The value returned for the insert becomes the sheet's ID.
            newID = SStocktakeDatabase.RunCommandWithIdentity(s.ToString());

            worksheet.SetID(newID);

            // Appending keeps the cache in sub order, since the new sub is always the highest.
            someWorksheets.Add(worksheet);
            return newID;
        }
        /// <summary>
        /// Only operative, status and printed are written; header and sub are never changed after
        /// insert. Returns the affected row count.
        /// </summary>
        internal static int UpdateWorksheet(CWorksheet worksheet)
        {
            StringBuilder s = new StringBuilder(string.Empty);
            s.Append("Update StocktakeSheets SET ");
            s.Append("sw_operative=" + worksheet.Operative.ToSQL() + ",");
            s.Append("sw_status=" + worksheet.Status.ToSQL() + ",");
            s.Append("sw_printed=" + worksheet.Printed.ToSQL() + " ");
            s.Append("WHERE sw_id=" + worksheet.ID.ToSQL());

            return SStocktakeDatabase.RunCommandWithCount(s.ToString());
        }

        #endregion

        #region CreateAndCreateMutlipleSheets
        internal static void CreateSheetFor(List<CSummary> summaryList, string operativeName)
        {
            // Called to create one sheet for operative
            // Items included in the summary list are added to the seet

            // Create the worksheet
            CWorksheet worksheet = new CWorksheet();
            worksheet.Header = activeHeader;
            worksheet.Operative = operativeName;
            worksheet.Printed = false;
            worksheet.Status = "P";
            // Must run before the details are built, because it assigns the Sub that every detail
            // and summary slot copies.
            AddWorksheet(worksheet);

            // Load the stock details
            foreach (var summary in summaryList)
            {
                CStockItem stockitem = SStockItems.GetStockItem(summary.StockRef);

                if (summary.Status == "A")
                {
                    // Transferred so need to zero all but the Chosen Detail - detail transferred to summary during report
                    IEnumerable<CDetail> alldetail = SDetails.GetDetailsOnSummary(summary.ID);
                    // Detail statuses J and A are cleared and recalculated so none of the
                    // summary's earlier lines stays marked before the new sheet is issued.
                    foreach (CDetail theDetail in alldetail.Where(x => x.Status == "J" || x.Status == "A"))
                    {
                        theDetail.Status = string.Empty;
                        theDetail.Recalc();
                        SDetails.UpdateDetail(theDetail);
                    }
                }

                // If this is an N detail line, create one line for this sheet 

                if (summary.TraceableType == "N")
                {
                    CDetail thisDetail = new CDetail();
                    thisDetail.HeaderID = activeHeader;
                    thisDetail.SubID = worksheet.Sub;
                    thisDetail.SummaryID = summary.ID;
                    thisDetail.StockRef = summary.StockRef;
                    thisDetail.Operative = operativeName;
                    thisDetail.Unit = stockitem.Unit;
                    thisDetail.Factor = summary.Factor;
                    thisDetail.DPs = summary.DPs;
                    thisDetail.Warehouse = summary.Warehouse;
                    thisDetail.Description = stockitem.Description;
                    thisDetail.Existing = summary.Existing;
                    thisDetail.QtyExisting = new CQty((double)thisDetail.Existing, thisDetail.Factor, thisDetail.DPs);
                    // A null counted quantity marks the line as not yet counted.
                    thisDetail.QtyCounted = new CQty((double?)null, thisDetail.Factor, thisDetail.DPs);
                    thisDetail.Status = "P";
                    thisDetail.Bin = summary.Bin;
                    SDetails.AddDetail(thisDetail);
                }
                else
                {
                    // Add one for each batch/serial with no Chosen
                    foreach (var traceableNumber in summary.TraceableNumbers)
                    {
                        CDetail thisDetail = new CDetail();
                        thisDetail.TraceablelID = traceableNumber.ID;
                        // Batch and serial are trimmed and joined, so batch "B12 " with an empty
                        // serial gives "B12".
                        thisDetail.TraceableText = traceableNumber.Batch.Trim() + traceableNumber.SerialNo.Trim();
                        thisDetail.Existing = traceableNumber.Existing;
                        thisDetail.HeaderID = activeHeader;
                        thisDetail.SubID = worksheet.Sub;
                        thisDetail.SummaryID = summary.ID;
                        thisDetail.StockRef = summary.StockRef;
                        thisDetail.Operative = operativeName;
                        thisDetail.Unit = stockitem.Unit;
                        thisDetail.Factor = summary.Factor;
                        thisDetail.DPs = summary.DPs;
                        thisDetail.QtyExisting = new CQty((double)thisDetail.Existing, thisDetail.Factor, thisDetail.DPs);
                        thisDetail.QtyCounted = new CQty((double?)null, thisDetail.Factor, thisDetail.DPs);
                        thisDetail.Warehouse = summary.Warehouse;
                        thisDetail.Description = stockitem.Description;
                        thisDetail.Status = "P";
                        thisDetail.Bin = traceableNumber.Bin;
                        SDetails.AddDetail(thisDetail);
                        // Set the traceable to "Picked" & reset the count
                        traceableNumber.Chosen = null;
                        traceableNumber.Status = "P";
                    }
                }

                // Update The Summary
                switch (summary.SubID1 == null ? 1 : summary.SubID2 == null ? 2 : 3)
                {
                    case 1:
                        summary.Operative1 = operativeName;
                        summary.SubID1 = worksheet.Sub;
                        break;
                    case 2:
                        summary.Operative2 = operativeName;
                        summary.SubID2 = worksheet.Sub;
                        break;
                    case 3:
                        summary.Operative3 = operativeName;
                        summary.SubID3 = worksheet.Sub;
                        break;
                }
                summary.SubsIssued += 1;
                summary.Status = "P";
                summary.Recalc();
                // The chosen count, operative and sub are reset so the summary waits for fresh
                // counts.
                summary.ChosenCount = null;
                summary.ChosenOperative = string.Empty;
                summary.ChosenSub = 0;
                SSummaries.UpdateSummary(summary);
            }

            // Recalculates every sheet sharing summaries with the new one; the new sheet itself is
            // always saved because its sub matches.
            RecalcAndUpdateWorksheets(worksheet);
        }

        #endregion

        #region DeleteMethods

        internal static int DeleteWorksheet(CWorksheet worksheet)

        {
            int id = worksheet.ID;
            short sub = worksheet.Sub;

            // Captured before any slot is cleared, because the overlap is derived from the
            // summaries that still hold this sub.
            List<CWorksheet> overlappingNotsameWorksheets = OverlappingWorksheets(worksheet);

            // First Remove the details
            IEnumerable<CDetail> details = SDetails.GetDetailsOnWorksheet(sub);
            foreach (var detail in details)
            {
                SDetails.DeleteDetail(detail);
            }

            // Second - reset the summaries
            if (SSummaries.GetSummaries().Count == 0)
            {
                SSummaries.LoadSummariesForHeader(activeHeader);
            }

            List<CSummary> summaries = SSummaries.GetSummaries(sub);
            foreach (var summary in summaries)
            {
                // Each slot holding the deleted sub is emptied together with its operative and
                // counted value.
                if (summary.SubID1 == sub && summary.SubID1 != null)
                {
                    summary.SubID1 = null;
                    summary.Operative1 = string.Empty;
                    summary.Counted1 = null;
                }
                if (summary.SubID2 == sub && summary.SubID2 != null)
                {
                    summary.SubID2 = null;
                    summary.Operative2 = string.Empty;
                    summary.Counted2 = null;
                }
                if (summary.SubID3 == sub && summary.SubID3 != null)
                {
                    summary.SubID3 = null;
                    summary.Operative3 = string.Empty;
                    summary.Counted3 = null;
                }
                // De-Transfer
                List<CDetail> theDetails = SDetails.GetDetailsOnSummary(summary.ID);
                // Undoes a transfer: when a transferred summary no longer has any detail in status
                // A, its J details are reset and its own status is cleared.
                if (summary.Status == "A" && (!theDetails.Exists(x => x.Status == "A")))
                {
                    foreach (var theDetail in theDetails.FindAll(x => x.Status == "J"))
                    {
                        theDetail.Status = string.Empty;
                        theDetail.Recalc();
                        SDetails.UpdateDetail(theDetail);
                    }
                    summary.Status = string.Empty;
                }
                summary.Recalc();
                SSummaries.UpdateSummary(summary);
            }

            // These sheets are saved even when their status did not change.
            foreach (var overlapping in overlappingNotsameWorksheets)
            {
                overlapping.Recalc();
                UpdateWorksheet(overlapping);
            }
            
            // Now remove the sheet from the list

            someWorksheets.Remove(worksheet);
            worksheet = null;

            // Finally - Remove the Sheet
            StringBuilder s = new StringBuilder(string.Empty);
            s.Append("DELETE FROM StocktakeSheets ");
            s.Append("WHERE sw_id=" + id.ToSQL());

            // Returns the number of rows deleted.
            return SStocktakeDatabase.RunCommandWithCount(s.ToString());
        }

        #endregion

        #region Utils

        /// <summary>
        /// A recalculated sheet is saved only if its status changed or it is the sheet passed in.
        /// </summary>
        internal static void RecalcAndUpdateWorksheets(CWorksheet worksheet)
        {
            List<CWorksheet> overlappingSheets = OverlappingWorksheets(worksheet);

            foreach (var sheet in overlappingSheets)
            {
                string oldStatus = sheet.Status;
                sheet.Recalc();
                if (oldStatus != sheet.Status || sheet.Sub == worksheet.Sub)
                {
                    UpdateWorksheet(sheet);
                }
            }
        }

        /// <summary>
        /// Gathers every sub found in any slot of the summaries that involve this sheet. For
        /// example, summaries with slots (1, 3, null) and (1, null, null) give {1, 3}, so sheets 1
        /// and 3 are returned, including the sheet itself.
        /// </summary>
        internal static List<CWorksheet> OverlappingWorksheets(CWorksheet worksheet)
        {
            List<CSummary> summaries = SSummaries.GetSummaries(worksheet.Sub);
            List<int> sub1List = summaries.FindAll(x => x.SubID1 != null).ConvertAll<int>(x => x.SubID1.Value);
            List<int> sub2List = summaries.FindAll(x => x.SubID2 != null).ConvertAll<int>(x => x.SubID2.Value);
            List<int> sub3List = summaries.FindAll(x => x.SubID3 != null).ConvertAll<int>(x => x.SubID3.Value);
            List<int> allSub = sub1List.Union(sub2List).Union(sub3List).ToList<int>();
            return someWorksheets.FindAll(x => allSub.Contains(x.Sub));
        }
        /// <summary>
        /// Same sub gathering as OverlappingWorksheets, but over the summaries given rather than
        /// those of one sheet.
        /// </summary>
        internal static List<CWorksheet> InvolvedWorksheets(List<CSummary> summaries)
        {
            List<int> sub1List = summaries.FindAll(x => x.SubID1 != null).ConvertAll<int>(x => x.SubID1.Value);
            List<int> sub2List = summaries.FindAll(x => x.SubID2 != null).ConvertAll<int>(x => x.SubID2.Value);
            List<int> sub3List = summaries.FindAll(x => x.SubID3 != null).ConvertAll<int>(x => x.SubID3.Value);
            List<int> allSub = sub1List.Union(sub2List).Union(sub3List).ToList<int>();
            return someWorksheets.FindAll(x => allSub.Contains(x.Sub));
        }
        internal static void RecalcAndUpdateWorksheets(List<CSummary> summaries)
        {
            // Pass in the summaries just Chosen

            List<CWorksheet> sheetsToBeRecalced = InvolvedWorksheets(summaries);
            foreach (var sheet in sheetsToBeRecalced)
            {
                string oldStatus = sheet.Status;
                sheet.Recalc();
                // Unlike the single-sheet overload, sheets are saved only when their status
                // changed.
                if (oldStatus != sheet.Status)
                {
                    UpdateWorksheet(sheet);
                }
            }
        }

        internal static void PrintWorksheets(List<CWorksheet> worksheets)
        {
            double maxElementHeight = 950;          //mm
            double currentElementHeight = 0;        //mm
            int elementPage = 1;
            // Together with forwardDistribution, decides whether a serial or batch line continues
            // the previous item or needs a full item heading first.
            int lastElementID = -1;
            bool forwardDistribution = true;

            // Printed on A4 @ Dpi 300 - Printable region will be 2480 X 3508
            //              AS 50% zoom, - Printable Region - Will be 950 high X 1240 wide

            bool stockTakeComplete = SHeaders.GetHeader(SGlobals.ActiveHeader).Completed;

            // Load the summaries under the active Header
            SSummaries.LoadSummariesForHeader(SGlobals.ActiveHeader);
            // Clears elements left over from an earlier print run before this run adds its own.
            SPrintUtils.ResetElements();

            SPrintUtils.SetDocumentTitle("Stocktake " + SGlobals.Translate("Sheets"));
            SPrintUtils.SetOrientation("P");            //Default to Portrait       

            foreach (var sheet in worksheets)
            {
                // Print portrait layout
                elementPage = 1;
                // Each sheet starts with the item heading, even for the previous sheet's summary.
                lastElementID = -1;
                forwardDistribution = true;

                // Print the common Page Header
                string thePageHeader = string.Format("{0}|{1}|{2}|{3}|{4:0000}|{5}", SHeaders.GetHeader(SGlobals.ActiveHeader).Description, SHeaders.GetHeader(SGlobals.ActiveHeader).CompanyName, DateTime.Now.ToString("G"), sheet.Operative, sheet.Sub, elementPage);
                SPrintUtils.AddElement("WPH", thePageHeader);

                // Page height restarts from the header's height on each sheet.
                currentElementHeight = SPrintUtils.ElementHeight("WPH");


                // Print the details
                IEnumerable<CDetail> theDetails = SDetails.GetDetailsOnWorksheet(sheet.Sub);

                // Once the stocktake is complete, details with status L are left off; before
                // completion every detail prints.
                foreach (var detail in theDetails.Where(x => x.Status != "L" || !stockTakeComplete))
                {
                    string traceableType;
                    // Before completion, real counts are hidden: any count shows as "COUNTED" and
                    // no count shows as blank. Observations are only sized and printed after
                    // completion, estimated at width 643.
                    string countedQty = stockTakeComplete ? detail.QtyCounted.QtyFormatted : detail.QtyCounted.QtyFormatted == string.Empty ? string.Empty : "COUNTED";
                    int obsHeight = !stockTakeComplete || detail.Observations == string.Empty ? 0 : SPrintUtils.EstimateHeight(detail.Observations, 643);
                    if (detail.Status == "L")
                    {
                        // An L detail's type comes from whether it has a traceable ID, and its
                        // count always shows "VOID".
                        traceableType = detail.TraceablelID == null ? "N" : "B";
                        countedQty = "VOID";
                    }
                    else
                    {
                        traceableType = SSummaries.GetSummary(detail.SummaryID).TraceableType;
                    }

                    // A page break happens when the current height plus observations, an item
                    // line, the footer and, for traceable items, one serial line would exceed 950.
                    // With current 900, WI 30, WPF 25 and an N item, 955 > 950 forces a break.
                    if (currentElementHeight + obsHeight + SPrintUtils.ElementHeight("WI") + SPrintUtils.ElementHeight("WPF")
                        + (traceableType == "N" ? 0 : SPrintUtils.ElementHeight("WSA")) > maxElementHeight)
                    {
                        // New Page 
                        thePageHeader = string.Format("{0}|{1}|{2}|{3}|{4:0000}|{5}", SHeaders.GetHeader(SGlobals.ActiveHeader).Description, SHeaders.GetHeader(SGlobals.ActiveHeader).CompanyName, DateTime.Now.ToString("G"), sheet.Operative, sheet.Sub, elementPage + 1);
                        // The footer closes the current page with its own number.
                        SPrintUtils.AddElement("WPF", string.Format("{0}", elementPage));
                        elementPage++;

                        SPrintUtils.NewPage();
                        SPrintUtils.AddElement("WPH", thePageHeader);
                        currentElementHeight = SPrintUtils.ElementHeight("WPH");

                        // Forces a full item heading at the top of the new page, even when the
                        // item continues from the previous page.
                        forwardDistribution = true;
                    }

                    // Print
                    // Add the Item Text

                    string addElementText = string.Format("{0}|{1}|{2}|{3}|{4}|{5}", detail.StockRef, detail.Description, detail.Warehouse, detail.Bin, detail.Unit, countedQty);
                    if (traceableType == "N")
                    {
                        SPrintUtils.AddElement("WI", addElementText);
                        currentElementHeight += SPrintUtils.ElementHeight("WI");
                    }
                    if (traceableType == "S")
                    {
                        // A further serial of the same summary on the same page adds only the
                        // serial line. Otherwise a WS heading with the description comes first,
                        // followed by the serial line.
                        if (lastElementID == detail.SummaryID && forwardDistribution == false)
                        {
                            addElementText = string.Format("{0}|{1}|{2}|{3}|{4}|{5}", detail.StockRef, detail.TraceableTextForDisplay, detail.Warehouse, detail.Bin, detail.Unit, countedQty);
                            SPrintUtils.AddElement("WSA", addElementText);
                            currentElementHeight += SPrintUtils.ElementHeight("WSA");
                        }
                        else
                        {
                            SPrintUtils.AddElement("WS", addElementText);
                            addElementText = string.Format("{0}|{1}|{2}|{3}|{4}|{5}", detail.StockRef, detail.TraceableTextForDisplay, detail.Warehouse, detail.Bin, detail.Unit, countedQty);
                            SPrintUtils.AddElement("WSA", addElementText);
                            currentElementHeight += SPrintUtils.ElementHeight("WS");
                            currentElementHeight += SPrintUtils.ElementHeight("WSA");
                        }
                    }
                    // Batch items follow the same heading-then-line rule as serials, using WB and
                    // WBA.
                    if (traceableType == "B")
                    {
                        if (lastElementID == detail.SummaryID && forwardDistribution == false)
                        {
                            addElementText = string.Format("{0}|{1}|{2}|{3}|{4}|{5}", detail.StockRef, detail.TraceableTextForDisplay, detail.Warehouse, detail.Bin, detail.Unit, countedQty);
                            SPrintUtils.AddElement("WBA", addElementText);
                            currentElementHeight += SPrintUtils.ElementHeight("WBA");
                        }
                        else
                        {
                            SPrintUtils.AddElement("WB", addElementText);
                            addElementText = string.Format("{0}|{1}|{2}|{3}|{4}|{5}", detail.StockRef, detail.TraceableTextForDisplay, detail.Warehouse, detail.Bin, detail.Unit, countedQty);
                            SPrintUtils.AddElement("WBA", addElementText);
                            currentElementHeight += SPrintUtils.ElementHeight("WB");
                            currentElementHeight += SPrintUtils.ElementHeight("WBA");
                        }
                    }

                    // Add an observations element if there are observations

                    if (obsHeight > 0)
                    {
                        // The element text carries its estimated height ahead of the observations
                        // text.
                        SPrintUtils.AddElement("WC", string.Format("{0}|{1}", obsHeight, detail.Observations));
                        currentElementHeight += obsHeight;
                    }

                    // Remembered so the next detail of the same summary can skip its heading.
                    lastElementID = detail.SummaryID;
                    forwardDistribution = false;

                }
                // Add Final Footer
                SPrintUtils.AddElement("WPF", string.Format("{0}", elementPage));

                // Adds a page break between sheets but not after the last one, compared by sub.
                if (sheet.Sub != worksheets.Last().Sub)
                {
                    SPrintUtils.NewPage();
                }

            }

            // Sheets are marked printed and saved only when the preview reports true.
            if (SPrintUtils.PrintPreview())
            {
                foreach (var worksheet in worksheets)
                {
                    worksheet.Printed = true;
                    UpdateWorksheet(worksheet);
                }
            }
        }
        #endregion
    }
}
