/*
 * Drives a stocktake summary grid. SetParentID loads the header's stock items, worksheets, details
 * and summaries into their caches and builds the sheet and status filter lookups. After that,
 * RefreshList rebuilds SummaryList whenever the mode, sheet or tick state changes. Filtering uses
 * backingSelectedSheet and backingSelectedMode, and ordering comes from sortingRules, which
 * Resorted replaces; a "GetSorting" broadcast precedes each sort. The toolbar commands act on the
 * ticked rows (GridSelect) and then refresh so the Can* properties re-evaluate. Windows, closing
 * and sorting requests leave as broadcast strings, and those prefixed "This¬" are meant for the
 * owning view.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// This class contains properties that the main View can data bind to.
    /// <para>
    /// Use the <strong>mvvminpc</strong> snippet to add bindable properties to this ViewModel.
    /// </para>
    /// <para>
    /// You can also use Blend to data bind with the tool's support.
    /// </para>
    /// <para>
    /// See http://www.galasoft.ch/mvvm
    /// </para>
    /// </summary>
    public class VMSummaries : ViewModelBase
    {
        #region Constructor
        /// <summary>
        /// Commands are created only at run time, so in a designer they stay null and bound buttons
        /// have nothing to invoke.
        /// </summary>
        public VMSummaries()
        {
            if (!IsInDesignMode)
            {
                CommandExit = new RelayCommand(DoExit);
                CommandPrint = new RelayCommand(DoPrint);
                CommandCreate = new RelayCommand(DoCreate);
                CommandDelete = new RelayCommand(DoDelete);
                CommandResolve = new RelayCommand(DoResolve);
                CommandWriteBack = new RelayCommand(DoWriteBack);
                CommandSelectAll = new RelayCommand(DoSelectAll);
                CommandSelectNone = new RelayCommand(DoSelectNone);
            }
        }
        #endregion Constructor

        #region Properties
        /// <summary>
        /// Replaced wholesale by SetParentID and RefreshList, and null until SetParentID runs,
        /// which the Can* getters guard against.
        /// </summary>
        public List<CSummary> SummaryList { get; private set; }

        /// <summary>
        /// Keys are sheet numbers as strings, plus "-1" for all items and "-2" for items on no
        /// sheet; SelectedSheet parses such a key with int.Parse.
        /// </summary>
        public List<SimpleLookup> SheetList { get; private set; }

        /// <summary>
        /// Keys are strings of status letters that SelectedMode stores and RefreshList hands to
        /// StatusIsOneOfThese.
        /// </summary>
        public List<SimpleLookup> ModeList { get; private set; }

        #region MainMenu
        public RelayCommand CommandExit { get; private set; }

        public RelayCommand CommandPrint { get; private set; }
        #endregion MainMenu

        #region ToolBar
        public RelayCommand CommandCreate { get; private set; }

        public RelayCommand CommandDelete { get; private set; }

        public RelayCommand CommandResolve { get; private set; }

        public RelayCommand CommandWriteBack { get; private set; }

        public RelayCommand CommandSelectAll { get; private set; }

        public RelayCommand CommandSelectNone { get; private set; }
        #endregion ToolBar

        public string BinText
        {
            // At design time fixed English is returned, and at run time the word goes through
            // SGlobals.Translate. The Count and Sheet labels below follow the same pattern and
            // append the number outside the translation, e.g. Translate("Count") + " 1".
            get { return IsInDesignMode ? "Bin" : SGlobals.Translate("Bin"); }
        }

        public string Count1Text
        {
            get { return IsInDesignMode ? "Count 1" : SGlobals.Translate("Count") + " 1"; }
        }

        public string Count2Text
        {
            get { return IsInDesignMode ? "Count 2" : SGlobals.Translate("Count") + " 2"; }
        }

        public string Count3Text
        {
            get { return IsInDesignMode ? "Count 3" : SGlobals.Translate("Count") + " 3"; }
        }

        public string Worksheet1Text
        {
            get { return IsInDesignMode ? "Sheet 1" : SGlobals.Translate("Sheet") + " 1"; }
        }

        public string Worksheet2Text
        {
            get { return IsInDesignMode ? "Sheet 2" : SGlobals.Translate("Sheet") + " 2"; }
        }

        public string Worksheet3Text
        {
            get { return IsInDesignMode ? "Sheet 3" : SGlobals.Translate("Sheet") + " 3"; }
        }

        public string ButtonTextCreateSheet
        {
            // The underscore marks the WPF access key, so Alt+R activates the button; only the
            // word "Sheet" is translated.
            get { return IsInDesignMode ? "C_reate Sheet" : "C_reate " + SGlobals.Translate("Sheet"); }
        }

        public string SheetFilterLabel
        {
            // The underscore makes Alt+F the access key, and only "Sheets" passes through
            // translation.
            get { return IsInDesignMode ? "_Filter Items By Sheets:" : "_Filter Items by " + SGlobals.Translate("Sheets") + ":"; }
        }
        #endregion Properties

        #region Backing Members
        /// <summary>
        /// Starts on the key of the "All Statuses" lookup entry, so the first refresh keeps every
        /// status.
        /// </summary>
        private string backingSelectedMode = "UPRDSALJWZE+";

        /// <summary>
        /// -1 matches the "All Items" entry of SheetList.
        /// </summary>
        private int backingSelectedSheet = -1;

        /// <summary>
        /// -1 when no row is selected; SelectedID feeds only the Can* notifications.
        /// </summary>
        private int backingSelectedID = -1;
        #endregion Backing Members

        #region Methods
        /// <summary>
        /// Must run before the grid is used. It resets sorting to warehouse then stock ref and
        /// description, and loads the caches in the order shown, taking stock items from the
        /// header's company. SummaryList is set here to the unfiltered cache; filtering waits for
        /// RefreshList.
        /// </summary>
        internal void SetParentID(int parentID)
        {
            InitSortingRules();
            SStockItems.LoadStockItemsForCompany(SHeaders.GetHeader(parentID).CompanyID);
            SWorksheets.LoadWorksheetsForHeader(parentID);
            SDetails.LoadDetailsForHeader(parentID);
            SSummaries.LoadSummariesForHeader(parentID);
            SummaryList = SSummaries.GetSummaries();
            // Collects each distinct sheet number found in SubID1..SubID3 of any summary. Example:
            // summaries with (3, 1, null) and (3, null, null) give [1, 3] after sorting, so the
            // lookup lists sheet 1 and then sheet 3.
            List<int> usedSVs = new List<int>();
            foreach (CSummary summary in SummaryList)
            {
                if (summary.SubID1 != null && !usedSVs.Exists(x => x == (int)summary.SubID1))
                {
                    usedSVs.Add((int)summary.SubID1);
                }
                if (summary.SubID2 != null && !usedSVs.Exists(x => x == (int)summary.SubID2))
                {
                    usedSVs.Add((int)summary.SubID2);
                }
                if (summary.SubID3 != null && !usedSVs.Exists(x => x == (int)summary.SubID3))
                {
                    usedSVs.Add((int)summary.SubID3);
                }
            }
            usedSVs.Sort();
            CSimpleLookup sl = new CSimpleLookup();
            sl.Add("-1", " 001", "All Items");
            sl.Add("-2", " 002", "Items Not on any " + SGlobals.Translate("Sheet"));
            foreach (int sheetID in usedSVs)
            {
                string identifier = SWorksheets.GetWorksheets().Find(x => x.Sub == sheetID).Operative;
                // The key is the plain number, while the label pads it to four digits and adds the
                // worksheet's Operative. For example, sheet 3 becomes "Items on Sheet 0003 "
                // followed by that operative, with "Sheet" translated.
                sl.Add(sheetID.ToString(), string.Format("{0:0000}", sheetID), string.Format("Items on {2} {0:0000} {1}", sheetID, identifier, SGlobals.Translate("Sheet")));
            }
            SheetList = sl.GetLookup();
            // Reset lets the same builder be reused for the status list.
            sl.Reset();
            sl.Add("UPRDSALJWZE+", "10", "All Statuses");
            sl.Add("UPRDSA+", "20", "Outstanding (not Completed)");
            sl.Add("UP", "30", "Unassigned and Pending");
            sl.Add("A+", "40", "Ready to Update Opera 3");
            sl.Add("RDS", "50", "Resolve Required");
            sl.Add("LJWZE", "60", "Completed");
            ModeList = sl.GetLookup();
            // Every list and selection is re-announced because all of them were replaced or depend
            // on the newly loaded data.
            RaisePropertyChanged("ModeList");
            RaisePropertyChanged("SheetList");
            RaisePropertyChanged("SelectedMode");
            RaisePropertyChanged("SelectedSheet");
            RaisePropertyChanged("SummaryList");
        }

        /// <summary>
        /// Filters the cached summaries by the current sheet and status, orders them with
        /// CustomSort and re-evaluates the Can* properties. "GetSorting" is broadcast first so
        /// sortingRules can reflect the grid, and "LoadSorting" goes out after the new list is
        /// published. The single &amp; evaluates both predicates for every summary.
        /// </summary>
        private void RefreshList()
        {
            GetSorting();
            SummaryList = CustomSort(SSummaries.GetSummaries().FindAll(x => x.SubUsed(backingSelectedSheet) & x.StatusIsOneOfThese(backingSelectedMode)));
            RaisePropertyChanged("SummaryList");
            CheckedChanged();
            LoadSorting();
        }

        public object SelectedMode
        {
            get { return backingSelectedMode; }
            set
            {
                // A null value falls back to all statuses; any other object is stored by its
                // string form.
                backingSelectedMode = (value ?? "UPRDSALJWZE+").ToString();
                RefreshList();
            }
        }

        public object SelectedSheet
        {
            get { return backingSelectedSheet; }
            set
            {
                // A null value means all items; a value whose string is not an integer makes
                // int.Parse throw FormatException.
                backingSelectedSheet = int.Parse((value ?? "-1").ToString());
                RefreshList();
            }
        }

        public object SelectedID
        {
            get { return backingSelectedID; }
            set
            {
                // Changing the selected row does not refilter; it only re-raises the button-state
                // properties.
                backingSelectedID = int.Parse((value ?? "-1").ToString());
                RaisePropertyChanged("CanCreate");
                RaisePropertyChanged("CanDelete");
                RaisePropertyChanged("CanWriteBack");
            }
        }

        /// <summary>
        /// Called after tick changes so the bound enabled states follow the ticked rows.
        /// </summary>
        public void CheckedChanged()
        {
            RaisePropertyChanged("CanCreate");
            RaisePropertyChanged("CanDelete");
            RaisePropertyChanged("CanWriteBack");
        }

        /// <summary>
        /// Returns a boxed bool: true when the stocktake is open and at least one row is ticked.
        /// </summary>
        public object CanCreate
        {
            get
            {
                if (SummaryList == null)
                {
                    return false;
                }
                return SGlobals.IsOpen && SummaryList.FindAll(x => x.GridSelect).Count > 0;
            }
        }

        /// <summary>
        /// Beyond what CanCreate checks, this also needs a connection, and ticked rows that are
        /// Finished do not count.
        /// </summary>
        public object CanDelete
        {
            get
            {
                if (SummaryList == null || !SGlobals.IsConnected)
                {
                    return false;
                }
                return SGlobals.IsOpen && SummaryList.FindAll(x => x.GridSelect && !x.Finished).Count > 0;
            }
        }

        public object CanSelect
        {
            get { return SGlobals.IsOpen; }
        }

        /// <summary>
        /// Counts only ticked rows whose Status is empty or "A", the same set DoWriteBack sends.
        /// </summary>
        public object CanWriteBack
        {
            get
            {
                if (SummaryList == null || !SGlobals.IsConnected)
                {
                    return false;
                }
                return SGlobals.IsOpen && SummaryList.FindAll(x => x.GridSelect && (x.Status == "" || x.Status == "A")).Count > 0;
            }
        }

        public object VisibleSelect
        {
            // Hidden rather than Collapsed keeps the element's layout space while it is not shown.
            get { return SGlobals.IsOpen ? Visibility.Visible : Visibility.Hidden; }
        }

        private void DoExit()
        {
            // VHeaders.ReceiveMessage shows how the "This¬" prefix is handled: a view whose
            // DataContext sent the message rebroadcasts the rest, here "Close".
            SUtilities.Broadcast(this, "This¬Close");
        }

        private void DoPrint()
        {
            // Page budget in the same units as ElementHeight; each page starts with the "SPH"
            // header element.
            double linesperpage = 640;
            double printedheight = 0;
            int pagenumber = 1;
            string headertext = string.Format("{0}|{1}|{2}", SHeaders.GetHeader(SGlobals.ActiveHeader).Description, SHeaders.GetHeader(SGlobals.ActiveHeader).CompanyName, DateTime.Now.ToString("G"));
            SPrintUtils.ResetElements();
            SPrintUtils.SetDocumentTitle("Stocktake Items");
            SPrintUtils.SetOrientation("L");
            SPrintUtils.AddElement("SPH", headertext);
            printedheight += SPrintUtils.ElementHeight("SPH");
            // Sort the printout according to the current grid
            SUtilities.Broadcast(this, "GetSorting");
            List<CSummary> useSummaryList = CustomSort(SummaryList);
            foreach (CSummary summary in useSummaryList)
            {
                // Breaks the page when the next "SI" row plus the closing "SPF" footer would
                // exceed 640. Example with a header of 40 and rows and footer of 20: after 29 rows
                // the height is 620, and a 30th would need 620+20+20 = 660. So "Page 1" is added
                // as the footer and a new page begins.
                if (printedheight + SPrintUtils.ElementHeight("SI") + SPrintUtils.ElementHeight("SPF") > linesperpage)
                {
                    SPrintUtils.AddElement("SPF", string.Format("Page {0}", pagenumber));
                    pagenumber++;
                    SPrintUtils.NewPage();
                    SPrintUtils.AddElement("SPH", headertext);
                    printedheight = SPrintUtils.ElementHeight("SPH");
                }
                // Fields are pipe-separated in the column order of the printed row.
                string details = string.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}", summary.Warehouse, summary.StockRefAndDescription, summary.ExistingText, summary.Counted1Text, summary.Counted2Text, summary.Counted3Text, summary.StatusText);
                SPrintUtils.AddElement("SI", details);
                printedheight += SPrintUtils.ElementHeight("SI");
            }
            // Closes the last page with its footer, even when no rows were printed.
            SPrintUtils.AddElement("SPF", string.Format("Page {0}", pagenumber));
            SPrintUtils.PrintPreview();
        }

        /// <summary>
        /// Passes the ticked rows' IDs, in grid order and comma-separated, to the sheet creation
        /// window. For example, ticked IDs 12 and 7 sorted as 7 then 12 give "7,12". RefreshList
        /// runs once the broadcast returns.
        /// </summary>
        private void DoCreate()
        {
            string selectedSummaryIDs = string.Empty;
            List<CSummary> useSummaryList = SummaryList.FindAll(x => x.GridSelect);
            GetSorting();
            useSummaryList = CustomSort(useSummaryList);
            foreach (CSummary summary in useSummaryList)
            {
                selectedSummaryIDs += (selectedSummaryIDs == string.Empty ? string.Empty : ",") + summary.ID.ToString();
            }
            SUtilities.Broadcast(this, string.Format("This¬ShowWindowModal¬SheetCreateStockItems¬{0}", selectedSummaryIDs));
            RefreshList();
        }

        private void DoDelete()
        {
            // Proceeds only on a 0 result; ePegMessageBoxDefault.Second makes the second button
            // the default.
            if (SStandardDialogs.MessageBoxYesNo("Confirm deletion", "This will delete the selected stock item(s) from the Stocktake.\nAre you sure?", SConstants.ePegMessageBoxDefault.Second) == 0)
            {
                List<CSummary> useSummaryList = SummaryList.FindAll(x => x.GridSelect && !x.Finished);
                // Finished rows are excluded. A false result only warns, and the loop below still
                // deletes whatever rows now have Status "Z".
                if (!SSummaries.ReleaseSummaries(useSummaryList, true))
                {
                    SStandardDialogs.MessageBoxOKOnly("Pegasus Stocktake", "Not all of the selected stock item(s) could be\nupdated in Opera 3.");
                }
                foreach (CSummary summary in useSummaryList.FindAll(x => x.Status == "Z"))
                {
                    SSummaries.DeleteSummary(summary);
                }
                // When the cache is empty after deletion, the active header is saved with Status
                // "W", Completed set and Finished set to now.
                if (SSummaries.GetSummaries().Count == 0)
                {
                    CHeader header = SHeaders.GetHeader(SGlobals.ActiveHeader);
                    header.Status = "W";
                    header.Completed = true;
                    header.Finished = DateTime.Now;
                    SHeaders.UpdateHeader(header);
                }
                RefreshList();
            }
        }

        private void DoResolve()
        {
            List<CSummary> resolveList;
            string selectedIDs = string.Empty;
            // With nothing ticked, every row needing resolution is taken; with ticks, only ticked
            // rows that need or had resolution are taken.
            bool ignoreSelect = !SummaryList.Exists(x => x.GridSelect); // If nothing checked
            if (ignoreSelect)
            {
                resolveList = SummaryList.FindAll(x => x.NeedsResolution);
            }
            else
            {
                resolveList = SummaryList.FindAll(x => x.GridSelect && x.NeedsOrHadResolution);
            }
            // The message includes "selected " only when ticks were used, and no window is opened.
            if (resolveList.Count == 0)
            {
                string message = "There are no " + (ignoreSelect ? string.Empty : "selected ") + "items that need to be resolved.";
                message += "\n\nThis is only necessary if an entered quantity is outside an item's tolerance percentage";
                message += "\nor if two or three counts during a stock take are different.";
                SStandardDialogs.MessageBoxOKOnly("No items to resolve", message);
                return;
            }
            // Sorted by stock ref, for convenience
            resolveList.Sort((CSummary x, CSummary y) => x.StockRef.CompareTo(y.StockRef));
            // Builds a comma list holding "S<summary>" for rows whose TraceableType is "N", and
            // otherwise "T<summary>|<batch>" for each qualifying batch. Example: summary 5 of type
            // N and summary 8 with batches 2 and 4 give "S5,T8|2,T8|4". A traceable summary with
            // no qualifying batch adds nothing.
            foreach (CSummary summary in resolveList)
            {
                if (summary.TraceableType == "N")
                {
                    selectedIDs += (selectedIDs == string.Empty ? "S" : ",S") + summary.ID.ToString();  // Summary only
                    continue;
                }
                if (ignoreSelect)
                {
                    foreach (CBatchSerial batch in summary.TraceableNumbers.FindAll(x => x.NeedsResolution))
                    {
                        selectedIDs += (selectedIDs == string.Empty ? "T" : ",T") + summary.ID.ToString() + "|" + batch.ID.ToString();  // Summary and Batch/Serial
                    }
                }
                else
                {
                    foreach (CBatchSerial batch in summary.TraceableNumbers.FindAll(x => x.NeedsOrHadResolution))
                    {
                        selectedIDs += (selectedIDs == string.Empty ? "T" : ",T") + summary.ID.ToString() + "|" + batch.ID.ToString();  // Summary and Batch/Serial
                    }
                }
            }
            SUtilities.Broadcast(this, string.Format("This¬ShowWindowModal¬ResolveStockItems¬{0}", selectedIDs));
            RefreshList();
        }

        private void DoWriteBack()
        {
            // Proceeds only on a 0 result, with the second button as the default.
            if (SStandardDialogs.MessageBoxYesNo("Confirm Update Opera 3", "This will update Opera 3 with these counts.\nAre you sure?", SConstants.ePegMessageBoxDefault.Second) == 0)
            {
                // Reloads details for the active header before WriteBackSummaries runs.
                SDetails.LoadDetailsForHeader(SGlobals.ActiveHeader);
                List<CSummary> useSummaryList = SummaryList.FindAll(x => x.GridSelect && (x.Status == "" || x.Status == "A"));
                // A positive result is an audit group that is shown in the AuditGroup window; zero
                // or less shows nothing.
                int auditGroup = SSummaries.WriteBackSummaries(useSummaryList);
                if (auditGroup > 0)
                {
                    SUtilities.Broadcast(this, string.Format("This¬ShowWindowModal¬AuditGroup¬{0}", auditGroup));
                }
                // Rows that became Finished are unticked; the others stay ticked.
                useSummaryList.ForEach(x => x.GridSelect = !x.Finished);  // untick those just completed
                RefreshList();
                // Rows left with a non-null OperaIncrease after the write-back lead to the
                // ConflictItems window.
                if (useSummaryList.Exists(x => x.OperaIncrease != null))
                {
                    DoTransacted(useSummaryList.FindAll(x => x.OperaIncrease != null));
                }
            }
        }

        private void DoTransacted(List<CSummary> transactedItems)
        {
            // Opens the conflict window and refreshes once the broadcast returns.
            SUtilities.Broadcast(this, "This¬ShowWindowModal¬ConflictItems");
            RefreshList();
        }

        private void DoSelectAll()
        {
            // Only rows whose GridCanSelect is true are ticked; the others keep their state.
            foreach (CSummary summary in SummaryList.FindAll(x => (bool)x.GridCanSelect))
            {
                summary.GridSelect = true;
            }
            // RefreshList re-raises the Can* properties for the new ticks.
            RefreshList();
        }

        private void DoSelectNone()
        {
            foreach (CSummary summary in SummaryList.FindAll(x => (bool)x.GridCanSelect))
            {
                summary.GridSelect = false;
            }
            RefreshList();
        }

        private void GetSorting()
        {
            SUtilities.Broadcast(this, "GetSorting");
        }

        private void LoadSorting()
        {
            SUtilities.Broadcast(this, "LoadSorting");
        }

        #region Sorting
        /// <summary>
        /// The ordering CustomSort applies; it starts as warehouse then stock ref and description,
        /// and Resorted replaces it.
        /// </summary>
        SortDescriptionCollection sortingRules;

        private void InitSortingRules()
        {
            sortingRules = new SortDescriptionCollection();
            sortingRules.Add(new SortDescription("Warehouse", ListSortDirection.Ascending));
            sortingRules.Add(new SortDescription("StockRefAndDescription", ListSortDirection.Ascending));
        }

        /// <summary>
        /// Stores the grid's sort descriptions for the next CustomSort.
        /// </summary>
        public void Resorted(SortDescriptionCollection sorting)
        {
            sortingRules = sorting;
        }

        /// <summary>
        /// Applies up to four sort descriptions in order through IQueryable and returns a new list.
        /// Zero rules leave the input order, and beyond four only the first four are used.
        /// </summary>
        private List<CSummary> CustomSort(List<CSummary> items)
        {
            IQueryable<CSummary> iq = items.AsQueryable();
            switch (sortingRules.Count)
            {
                case 1:
                    iq = iq.OrderBy(sortingRules[0]);
                    break;
                case 2:
                    iq = iq.OrderBy(sortingRules[0]).ThenBy(sortingRules[1]);
                    break;
                case 3:
                    iq = iq.OrderBy(sortingRules[0]).ThenBy(sortingRules[1]).ThenBy(sortingRules[2]);
                    break;
                case 0: // unsorted, although maintains most likely heirarchical sort
                    break;
                default:
                    iq = iq.OrderBy(sortingRules[0]).ThenBy(sortingRules[1]).ThenBy(sortingRules[2]).ThenBy(sortingRules[3]);
                    break;
            }
            return iq.ToList();
        }
        #endregion Sorting
        #endregion Methods
    }
}
