/*
 * Drives the form for recording batch or serial numbers found during a count that are not yet on a
 * stock summary. SetWorksheetID loads the worksheet, the stock items, the summaries and the
 * numbers already known, then NewItem clears the entry fields. Each Add checks the fields and, if
 * they pass, moves them into DiscoveredItems. Accept creates a traceable line and a count detail
 * on the summary for every discovered item, marks both "R", then recalculates and stores the
 * summary. Every later step uses the lists and quantity settings that SetWorksheetID fills, so it
 * must be called first.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace Pegasus.Stocktake
{
    public class VMDiscovery: ViewModelBase
    {
        #region ViewModel Constructor & Catchbacks

        /// <summary>
        /// This ViewModel is not automatically instantiated - it's done in the 
        /// ViewModelLocator class instead, inside a couple of the locators.
        /// </summary>
        public VMDiscovery()
        {
            if (IsInDesignMode)
            {
            }
            else
            {
                CommandAdd = new RelayCommand(DoAdd);
                CommandExit = new RelayCommand(DoExit);
                CommandAccept = new RelayCommand(DoAccept);
            }
        }

        #endregion ViewModel Constructor & Catchbacks

        #region Public Properties

        // Children
        public List<DiscoveredItem> DiscoveredItems { get; private set; }
        
        // One-offs
        public string Operative { get; set; }
        public string WorksheetID { get; private set; }
        public string Warehouse { get; private set; }
        public string DefaultLocation { get; private set; }
        public string StockRefAndDescription { get; private set; }
        public string StatusMessage { get; private set; }
        public string BatchSerialError { get; private set; }
        public string QuantityError { get; private set; }
        public string Location { get; set; }
        public string BatchSerial { get; set; }
        public string Observations { get; set; }
        public CQty Quantity { get; set; }
        public bool IsSerialItem { get; private set; }
        /// <summary>
        /// Quantity entry is enabled only for batch items; a serial item's quantity is fixed at 1
        /// by NewItem.
        /// </summary>
        public object QuantityEnabled
        {
            get
            {
                return !IsSerialItem;
            }
        }
        public string BinText
        {
            get
            {
                return IsInDesignMode ? "B_in:" : SGlobals.Translate("B_in") + ":";
            }
        }
        public string BatchSerialText
        {
            get
            {
                // The underscore marks the access key in the label text.
                return IsInDesignMode ? "Batch/Serial:" : IsSerialItem ? "Serial _Number:" : "Batch _Number:";
            }
        }

        // Commands
        public RelayCommand CommandAdd { get; private set; }
        public RelayCommand CommandExit { get; private set; }
        public RelayCommand CommandAccept { get; private set; }

        #endregion Public Properties

        #region Public Internal Classes

        public class DiscoveredItem
        {
            #region Internal Constructor

            public DiscoveredItem(string newLocation, string newBatchSerial, string newObservations, CQty newQuantity)
            {
                Location = newLocation;
                BatchSerial = newBatchSerial;
                Observations = newObservations;
                // Stores a separate CQty built from the entered raw quantity, factor and decimal
                // places.
                Quantity = new CQty(newQuantity.QtyRaw, newQuantity.Factor, newQuantity.DPs);
            }

            #endregion Internal Constructor

            #region Public Properties

            public string Location { get; set; }
            public string BatchSerial { get; set; }
            public string Observations { get; set; }
            public CQty Quantity { get; set; }

            #endregion Public Properties
        }

        #endregion Public Internal Classes

        #region Public Methods

        /// <summary>
        /// Keeps the worksheet and summary IDs for Accept, then fills the header fields from the
        /// worksheet and the summary.
        /// </summary>
        internal void SetWorksheetID(int worksheetID, int summaryID, string location)
        {
            internalWorksheetID = worksheetID;
            internalSummaryID = summaryID;
            CWorksheet ws = SWorksheets.GetWorksheet(worksheetID);
            subID = ws.Sub;
            WorksheetID = ws.SubText;
            Operative = ws.Operative;
            DefaultLocation = location;
            DefaultLocation = string.Empty;

            DiscoveredItems = new List<DiscoveredItem>();

            // We know the header ID, so get a list of all items for that company.
            CHeader header = SHeaders.GetHeader(SGlobals.ActiveHeader);
            // Stock items are loaded for the company of the active header, so Accept can look up
            // the description and unit by stock reference.
            SStockItems.LoadStockItemsForCompany(header.CompanyID);

            // We know the summary ID, because we were given the exact summary ID ourselves.
            // We can either:
            // (1) Search the summary records for all records that belong to this header and match against the given summary ID. This obtains a minimum dataset just containing the required summary. or...
            // (2) Load all summary records for this header into memory and search for the required summary. This loads more stuff into memory, but is faster because there's only one SQL buffer load.
            // We may not have been given an exact location, so use the first of the matching summary records.
            SSummaries.LoadSummariesForHeader(SGlobals.ActiveHeader);
            // The summary is looked up among the summaries just loaded for the active header.
            CSummary thisSummary = SSummaries.GetSummary(summaryID);
            if (thisSummary.SubID1 == ws.Sub)
            {
                internalSubID = 1;
            }
            if (thisSummary.SubID2 == ws.Sub)
            {
                internalSubID = 2;
            }
            if (thisSummary.SubID3 == ws.Sub)
            {
                internalSubID = 3;
            }
            StockRefAndDescription = thisSummary.StockRefAndDescription;
            Warehouse = thisSummary.Warehouse;
            // TraceableType "S" means serial; this form handles every other type as a batch item.
            IsSerialItem = thisSummary.TraceableType == "S";
            qtyFactor = thisSummary.Factor;
            qtyDPs = thisSummary.DPs;

            // Obtain the lists of all existing numbers for the summary.
            existingNumbers = thisSummary.TraceableNumbers.Select(x => x.Batch + x.SerialNo).ToList();
            // existingNumbers joins Batch and SerialNo for each line already on this summary. For
            // serial items, existingElsewhere also collects the serial numbers on other summaries
            // of the same stock reference, so a serial already in another warehouse is rejected.
            existingElsewhere = new List<string>();
            if (IsSerialItem)
            {
                var others = SSummaries.GetSummaries().FindAll(x => x.StockRef == thisSummary.StockRef && x.ID != thisSummary.ID);
                foreach (var s in others)
                {
                    existingElsewhere.AddRange(s.TraceableNumbers.Select(x => x.SerialNo).ToList());
                }
            }

            // NewItem needs DiscoveredItems, IsSerialItem and the factor and decimal places set
            // above, because it builds the blank quantity and the item count from them.
            NewItem();

            // Cause updated labels to be displayed.
            RaisePropertyChanged("IsSerialItem");
            RaisePropertyChanged("QuantityEnabled");
            RaisePropertyChanged("DiscoveredItems");
            RaisePropertyChanged("StockRefAndDescription");
            RaisePropertyChanged("Warehouse");
            RaisePropertyChanged("BinText");
            RaisePropertyChanged("BatchSerialText");
        }

        #endregion Public Methods

        #region Public Property Actions
        #endregion Public Property Actions

        #region Private properties
        
        // No private properties for this ViewModel.

        #endregion Private properties

        #region Private Methods

        private void NewItem()
        {
            if (IsSerialItem)
            {
                // A serial item always has a quantity of 1. A batch item starts with no quantity,
                // so one has to be typed before Add accepts it.
                Quantity = new CQty(1, qtyFactor, qtyDPs);
            }
            else
            {
                Quantity = new CQty((double?)null, qtyFactor, qtyDPs);
            }
            // Location starts from DefaultLocation, which AddItem sets to the location of the last
            // item added.
            Location = DefaultLocation;
            Observations = string.Empty;
            BatchSerial = string.Empty;
            // No items gives "0 items discovered"; one item gives "1 item discovered".
            StatusMessage = $"{DiscoveredItems.Count()} {Plural("item", "items")} discovered";
            BatchSerialError = string.Empty;
            QuantityError = string.Empty;

            RaisePropertyChanged("Quantity");
            RaisePropertyChanged("Location");
            RaisePropertyChanged("Observations");
            RaisePropertyChanged("BatchSerial");
            RaisePropertyChanged("StatusMessage");
            RaisePropertyChanged("QuantityError");
            RaisePropertyChanged("BatchSerialError");

            SUtilities.Broadcast(this, "This¬FocusSelect");
        }

        private bool AddItem()
        {
            bool ok = true;

            SUtilities.Broadcast(this, "This¬FocusSelect");

            // The fields are trimmed before checking, so a number made only of spaces counts as
            // empty and surrounding spaces can't make a duplicate look new.
            BatchSerial = BatchSerial.Trim();
            Location = Location.Trim();
            Observations = Observations.Trim();

            BatchSerialError = string.Empty;
            QuantityError = string.Empty;

            // Each failing check overwrites BatchSerialError, so only the last one is shown: a
            // number on this summary and on another shows the other-warehouse message.
            if (BatchSerial.Length == 0)
            {
                BatchSerialError = $"{(IsSerialItem ? "Serial" : "Batch")} Number required";
                ok = false;
            }

            // Existing number check.
            if (existingNumbers.Contains(BatchSerial) && BatchSerial != string.Empty)
            {
                BatchSerialError = $"{(IsSerialItem ? "Serial" : "Batch")} Number is already in this Warehouse";
                ok = false;
            }
            if (existingElsewhere.Contains(BatchSerial) && BatchSerial != string.Empty)
            {
                BatchSerialError = $"{(IsSerialItem ? "Serial" : "Batch")} Number is already in another Warehouse";
                ok = false;
            }

            // Zero Quantity check.
            if (Quantity.QtyRaw == null || Quantity.QtyRaw == 0)
            {
                QuantityError = "A non-zero Quantity must be entered";
                ok = false;
            }

            RaisePropertyChanged("BatchSerialError");
            RaisePropertyChanged("QuantityError");

            // Nothing is added unless every check passed. All failures found are reported
            // together, one per field.
            if (ok)
            {
                // Adding the number to existingNumbers rejects the same number if it is added
                // twice in one session.
                existingNumbers.Add(BatchSerial);
                DiscoveredItems.Add(new DiscoveredItem(Location, BatchSerial, Observations, Quantity));
                // The last location used becomes the default for the next item.
                DefaultLocation = Location;
                NewItem();
            }

            return ok;
        }

        /// <summary>
        /// Any count other than 1, including 0, takes the plural form.
        /// </summary>
        private string Plural(string singular, string plural)
        {
            return DiscoveredItems.Count() != 1 ? plural : singular;
        }

        private void DoAdd()
        {
            AddItem();
        }

        private void DoExit()
        {
            bool ok = true;
            // A MessageBoxYesNo result of 0 confirms the close. The second button is the default,
            // and declining keeps the form open with its unsaved items.
            if (DiscoveredItems.Count() > 0)
            {
                ok = SStandardDialogs.MessageBoxYesNo("Pegasus Stocktake", $"There {Plural("is", "are")} {DiscoveredItems.Count()} {Plural("item", "items")} discovered that {Plural("has", "have")} not been saved.\n\nAre you sure you want to close this form and lose your changes?", SConstants.ePegMessageBoxDefault.Second) == 0;
            }
            if (ok)
            {
                SUtilities.Broadcast(this, "This¬Close");
            }
        }

        private void DoAccept()
        {
            // Test whether there are details in the text boxes.
            if (BatchSerial != string.Empty)
            {
                // Only a non-empty batch or serial counts as pending input; a failing add keeps the
                // form open, with its errors shown, and saves nothing.
                if (SStandardDialogs.MessageBoxYesNo("Pegasus Stocktake", "You have not added these details to the list of discovered items.\n\nDo you want to add the item?", SConstants.ePegMessageBoxDefault.First) == 0)
                {
                    if (!AddItem()) return;
                }
            }

            // The summary is fetched once. Each item is attached to it, and the summary is
            // recalculated and stored after each one. With no discovered items nothing is written
            // and the form just closes.
            CSummary thisSummary = SSummaries.GetSummary(internalSummaryID);

            // Add summary records for each detail.
            foreach (DiscoveredItem item in DiscoveredItems)
            {
                // Add the traceable record.
                CBatchSerial t = new CBatchSerial();
                // The number goes into SerialNo or Batch according to the item type, leaving the
                // other field as the empty string the constructor set.
                if (IsSerialItem)
                {
                    t.SerialNo = item.BatchSerial;
                }
                else
                {
                    t.Batch = item.BatchSerial;
                }
                t.Bin = item.Location;
                // Chosen takes the entered quantity as a decimal, or null if there is none;
                // AddItem only accepts non-zero quantities.
                t.Chosen = item.Quantity.QtyRaw == null ? (decimal?)null : (decimal)item.Quantity.QtyRaw;
                t.QtyChosen = new CQty(item.Quantity.QtyRaw, qtyFactor, qtyDPs);
                t.Existing = 0;
                t.FactorSplit = thisSummary.FactorSplit;
                t.Split = (short)(IsSerialItem ? 0 : 1); // We should really base this calculation on whether the locations are different, or not, but we don't know about that here.
                // "R" gives a line for which NeedsResolution is true, with Existing at 0 because
                // the number was not on the summary before.
                t.Status = "R";
                t.TolerancePC = thisSummary.TolerancePC;
                // The new line's ID is still 0 here, so SetID takes the ID returned for the stored
                // line without throwing.
                t.SetID(SSummaries.AddTraceableToSummary(thisSummary, t));

                // Add the detail record.
                CStockItem stockItem = SStockItems.GetStockItem(thisSummary.StockRef);
                // The detail mirrors the traceable line: same status, count and bin, linked by
                // TraceablelID. CBatchSerial.Recalc over these details finds an "R" detail and
                // gives "R".
                CDetail newDetail = new CDetail();
                newDetail.TraceableText = item.BatchSerial;
                newDetail.SummaryID = internalSummaryID;
                newDetail.SubID = subID;
                newDetail.Bin = item.Location;
                newDetail.Counted = item.Quantity.QtyRaw == null ? (decimal?)null : (decimal)item.Quantity.QtyRaw;
                newDetail.Description = stockItem.Description;
                newDetail.DPs = qtyDPs;
                newDetail.Factor = qtyFactor;
                newDetail.Existing = 0;
                newDetail.Entered = DateTime.Now;
                newDetail.HeaderID = SGlobals.ActiveHeader;
                newDetail.Observations = item.Observations;
                // The operative comes from the data entry view model, not from this form's
                // Operative property.
                newDetail.Operative = ViewModelLocator.DataEntryStatic.Operative;
                newDetail.RecordedTime = newDetail.Entered;
                newDetail.Status = t.Status;
                newDetail.StockRef = thisSummary.StockRef;
                newDetail.TraceablelID = t.ID;
                newDetail.TraceableType = IsSerialItem ? "S" : "B";
                newDetail.Warehouse = Warehouse;
                newDetail.Unit = stockItem.Unit;
                SDetails.AddDetail(newDetail);

                // Update the summary record.
                thisSummary.Status = "P";
                // The summary was set back to "P" just before Recalc, and UpdateSummary stores it
                // after each item.
                thisSummary.Recalc();
                SSummaries.UpdateSummary(thisSummary);
            }

            SUtilities.Broadcast(this, "This¬Close");
        }
        #endregion Private Methods

        #region Backings for Public Properties
        /// <summary>
        /// Factor and decimal places of the summary's quantity, used for every CQty the form
        /// builds.
        /// </summary>
        private int qtyFactor;
        private int qtyDPs;
        /// <summary>
        /// Numbers that AddItem rejects; existingNumbers also grows with each item added.
        /// </summary>
        private List<string> existingNumbers;
        private List<string> existingElsewhere;
        /// <summary>
        /// These stay at -1 until SetWorksheetID runs. subID then holds the worksheet's Sub and
        /// goes into each detail, and internalSummaryID names the summary that Accept updates.
        /// </summary>
        private short subID = -1;
        private int internalWorksheetID = -1;
        private int internalSummaryID = -1;
        private short internalSubID = -1;
        #endregion Backings for Public Properties

        #region ViewModel Statics
        #endregion ViewModel Statics
    }
}
