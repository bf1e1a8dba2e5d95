using System;
using System.Collections.Generic;
using System.Linq;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// Summary description for CSummary.
    /// </summary>
    public class CSummary : ICloneable
    {
        #region Properties

        public int ID
        {
            get;
            private set;
        }

        public int HeaderID { get; set; }                       // Primarily for WebServices
        public byte SubsIssued { get; set; }
        public byte SubsReturned { get; set; }
        public byte MinimumSubs { get; set; }
        /// <summary>
        /// This is SSheet.LocationDescription, kept here for the WebServices
        /// </summary>
        public string Warehouse { get; set; }                   // Primarily for WebServices
        public string Bin { get; set; }                         // Primarily for WebServices
        public string StockRef { get; set; }                    // Primarily for WebServices
        public string TraceableType { get; set; }               // Primarily for WebServices
        /// <summary>
        /// The value of 1 unit of the stock item.
        /// This is stored here so that summary recalcs can take place using
        /// an up-to-date value, i.e. after changing the value in SStockItems.
        /// </summary>
        public double ItemValueEach { get; set; } // Primarily for PocketPC
        /// <summary>
        /// Final quantity counted1, after possible split factor changes
        /// </summary>
        public decimal? Counted1 { get; set; }                  // Primarily for PocketPC
        public decimal? Counted2 { get; set; }                  // Primarily for PocketPC
        public decimal? Counted3 { get; set; }                  // Primarily for PocketPC
        public string Operative1 { get; set; }                  // Primarily for PocketPC
        public string Operative2 { get; set; }                  // Primarily for PocketPC
        public string Operative3 { get; set; }                  // Primarily for PocketPC
        public decimal Existing { get; set; }                   // Primarily for WebServices
        public decimal DiscrepancyPC { get; set; }              // Primarily for PocketPC
        public decimal TolerancePC { get; set; }                // Primarily for PocketPC
        public double DiscrepancyValue { get; set; }            // Primarily for PocketPC
        public short? SubID1 { get; set; }                       // Primarily for PocketPC
        public short? SubID2 { get; set; }                       // Primarily for PocketPC
        public short? SubID3 { get; set; }                       // Primarily for PocketPC
        /// <summary>
        /// Factor converting from stock keeping units (SKU) to base units.
        /// If Base UoM is "Each" and SKU is "Box" of 12, then factor is 12.
        /// This value becomes the split factor wherever possible.
        /// The base value is stored in Factor field in SSheetLines and SStockItems tables.
        /// </summary>
        public int Factor { get; set; }                         // Primarily for PocketPC
        public bool FactorSplit { get; set; }                   // Primarily for WebServices
        /// <summary>
        /// Decimal places to give to base units.
        /// That is, item is counted in boxes, but can have fractional boxes with 2 dps, e.g. 100 and 3.33
        /// The base value is stored in DPs field in SSheetLines and SStockItems tables.
        /// This value becomes the split DPs wherever possible.
        /// </summary>
        public int DPs { get; set; }                            // Primarily for PocketPC
        public string Status { get; set; }                      // Primarily for PocketPC
        public decimal? ChosenCount { get; set; }               // Primarily for PocketPC
        public short? ChosenSub { get; set; }                    // Primarily for WebServices
        public string ChosenOperative { get; set; }             // Primarily for PocketPC
        public byte CostBasis { get; set; }              // Primarily for PocketPC
        public bool GridSelect { get; set; }                    // Primarily for MainWindow.xaml
        public List<CBatchSerial> TraceableNumbers { get; set; } // Primarily for PocketPC but also PocketPCWS. Expendable property if SBatchSerials were saved to server
        public decimal? OperaIncrease { get; set; } // Primarily for MainWindow.xaml
        public bool NeedsResolution
        {
            // Primarily for PocketPC
            get
            {
                // These are the statuses a user must resolve. A marks one already resolved.
                return ((Status == "R") || (Status == "D") || (Status == "S"));
            }
        }
        public bool NeedsOrHadResolution
        {
            // Primarily for PocketPC
            get
            {
                return (NeedsResolution || (Status == "A"));
            }
        }
        public string StatusText
        {
            // Primarily for PocketPC
            get
            {
                switch (Status)
                {
                    case "W":
                        if (ChosenCount.HasValue)
                            return $"Opera 3 updated, quantity={ChosenCountText}";
                        else
                            return "Opera 3 updated";

                    case "E":
                        if (ChosenCount.HasValue)
                            return $"Opera 3 updated, with exceptions, quantity={ChosenCountText}";
                        else
                            return "Opera 3 updated, with exceptions";

                    case "Z":
                        return "Opera 3 Update Impossible";

                    case "P":
                    {
                        var result = "Pending on";
                        // Only display pending names if they are actually still pending
                        if ((SubID1 > 0) && !Counted1.HasValue)
                            result += $" [{SubID1:0000}]";
                        if ((SubID2 > 0) && !Counted2.HasValue)
                            result += $" [{SubID2:0000}]";
                        if ((SubID3 > 0) && !Counted3.HasValue)
                            result += $" [{SubID3:0000}]";

                        // No slot is still awaiting a count, so the bare label is shown.
                        if (result == "Pending on")
                        {
                            // It's possible that another PDA resolved the discrepancy
                            result = "Pending";
                        }

                            return result;
                    }

                case "U":
                        // For example, MinimumSubs 2 with SubsIssued 1 gives "1 to go".
                        return $"Unassigned ({MinimumSubs - SubsIssued} to go)";

                    case "R":
                        return "Out of Range";

                    case "S":
                        return "Split Pack Not Allowed";

                    case "D":
                    {
                        var result = "Discrepancy on";
                        // Only display discrepancy names if they actually counted
                        // Maybe someone else has resolved the discrepancy
                        if ((SubID1 > 0) && Counted1.HasValue)
                            result += $" [{SubID1:0000}]";
                        if ((SubID2 > 0) && Counted2.HasValue)
                            result += $" [{SubID2:0000}]";
                        if ((SubID3 > 0) && Counted3.HasValue)
                            result += $" [{SubID3:0000}]";

                        return result;
                    }
                case "A":
                        if (ChosenCount.HasValue)
                            return $"Resolved, quantity={ChosenCountText}";
                        else
                            return "Resolved";

                    default:
                        return "Ready";
                }
            }
        }
        /// <summary>
        /// Rows can be ticked only while the stocktake is open and the summary is not finished.
        /// </summary>
        public object GridCanSelect
        {
            // For MainWindow.xaml
            // Can only tick if open
            get { return (SGlobals.IsOpen && !Finished); }
        }
        public string StockRefAndDescription
        {
            // For MainWindow.xaml
            get { return SStockItems.GetStockDescriptionFromRef(StockRef); }
        }
        public string ExistingText
        {
            // For MainWindow.xaml
            get
            {
                CQty qtyExisting = new CQty((double)Existing, Factor, DPs);
                return qtyExisting.QtyFormatted;
            }
        }
        public string Counted1Text
        {
            // For MainWindow.xaml
            get
            {
                CQty qtyCounted1 = new CQty((double?)Counted1, Factor, DPs);
                return qtyCounted1.QtyFormatted;
            }
        }
        public string Counted2Text
        {
            // For MainWindow.xaml
            get
            {
                CQty qtyCounted2 = new CQty((double?)Counted2, Factor, DPs);
                return qtyCounted2.QtyFormatted;
            }
        }
        public string Counted3Text
        {
            // For MainWindow.xaml
            get
            {
                CQty qtyCounted3 = new CQty((double?)Counted3, Factor, DPs);
                return qtyCounted3.QtyFormatted;
            }
        }
        public string Operative1Text
        {
            // For MainWindow.xaml
            get
            {
                if (Operative1 != string.Empty)
                {
                    return Operative1;
                }
                else
                {
                    if (SubID1 == null)
                        return string.Empty;
                    else
                        return $"[{SubID1:0000}]";
                }
            }
        }
        public string Operative2Text
        {
            // For MainWindow.xaml
            get
            {
                if (Operative2 != string.Empty)
                {
                    return Operative2;
                }
                else
                {
                    if (SubID2 == null)
                        return string.Empty;
                    else
                        return $"[{SubID2:0000}]";
                }
            }
        }
        public string Operative3Text
        {
            // For MainWindow.xaml
            get
            {
                if (Operative3 != string.Empty)
                {
                    return Operative3;
                }
                else
                {
                    if (SubID3 == null)
                        return string.Empty;
                    else
                        return $"[{SubID3:0000}]";
                }
            }
        }
        public string ChosenCountText
        {
            // For MainWindow.xaml
            get
            {
                CQty qtyChosenCount = new CQty((double?)ChosenCount, Factor, DPs);
                return qtyChosenCount.QtyFormatted;
            }
        }
        public bool FullyAllocated
        {
            // Three is the number of count slots, so all slots are filled.
            get { return (SubsIssued == 3); }
        }
        public bool FullyAllocatedOrFinished
        {
            get { return (FullyAllocated || Finished); }
        }
        /// <summary>
        /// Finished statuses are the update outcomes W, E and Z. Recalc leaves them untouched.
        /// </summary>
        public bool Finished
        {
            get { return ((Status == "W") || (Status == "Z") || (Status == "E")); }
        }
        public string TraceableNote
        {
            // For MainWindow.xaml
            get
            {
                switch (TraceableType)
                {
                    case "N": return string.Empty;
                    case "S": return "Serial item";
                    case "B": return "Batch item";
                    default: return string.Empty;
                }
            }
        }
        #endregion

        public CSummary()
        {
            // Called for a new Summary
            ID = 0;
            Operative1 = string.Empty;
            Operative2 = string.Empty;
            Operative3 = string.Empty;
            ItemValueEach = 0;
            SubsIssued = 0;
            SubsReturned = 0;
            Existing = 0;
            TolerancePC = 0;
            DiscrepancyPC = 0;
            DiscrepancyValue = 0;
            // At least one count is required before the summary leaves unassigned.
            MinimumSubs = 1;
            ChosenOperative = string.Empty;
            // A new summary starts as unassigned until SubIDs are issued and Recalc runs.
            Status = "U";
            TraceableNumbers = new List<CBatchSerial>();
        }
        internal void SetID(int newID)
        {
            // Called for a new Summary found online to link it to its table row
            if (ID != newID)
            {
                // Setting ID
                if (ID == 0)
                {
                    // It hadn't been already
                    ID = newID;
                }
                else
                {
                    // Trying to change an existing value!
                    throw new InvalidOperationException("parentID cannot be changed after it has been set.");
                }
            }
        }
        /// <summary>
        /// Compares all three nullable counts directly. Two missing counts are equal, so 5, 5, null
        /// does not agree, but null, null, null does. Passing true skips the check.
        /// </summary>
        public bool CountsAgree(bool ignoreMismatched)
        {
            if (!ignoreMismatched)
            {
                // Count1 equals count2 and count2 equals count3
                return (Counted1 == Counted2) && (Counted2 == Counted3);
            }
            else
            {
                return true;
            }
        }
        /// <summary>
        /// Takes three counts and, for each, a flag that the count is missing. Only the counts
        /// actually present are compared, and a summary with fewer than two counts never disagrees.
        /// </summary>
        private static bool Discrepancy(decimal? count1, decimal? count2, decimal? count3, bool mtop1, bool mtop2, bool mtop3)
        {
            var resultDescrepancy = true; // If we fail to pass through any of the logical gates, then this item is questionable (has a descrepancy)

            // Builds a 3-bit mask with a set bit for each present count. For example, counts 1 and
            // 3 present with 2 missing gives 4+0+1 = 5, which compares count1 with count3.
            int discrepancyMode = (mtop1 ? 0 /*000*/ : 4 /*100*/) +
                (mtop2 ? 0 /*000*/ : 2 /*010*/) +
                (mtop3 ? 0 /*000*/ : 1 /*001*/);
            switch (discrepancyMode)
            {
                case 3: resultDescrepancy = count2 != count3; break; //011 (SubID) has 2 counts and they do not agree
                case 0: case 1: case 2: case 4: resultDescrepancy = false; break; //000, 001, 010, 100 (SubID) has at most 1 count
                case 5: resultDescrepancy = count1 != count3; break; //101 (SubID) has 2 counts and they do not agree
                case 6: resultDescrepancy = count1 != count2; break; //110 (SubID) has 2 counts and they do not agree
                case 7: resultDescrepancy = (count1 != count2) || (count1 != count3); break; //111 (SubID) has 3 counts and they do not all agree
                // Unreachable with three booleans (range 0 to 7). It still returns true so an
                // unexpected mask is treated as a discrepancy.
                default: resultDescrepancy = true; break; //Unknown case - force investigation if this presents
            }
            return resultDescrepancy; // The escape path straight back to consumer
        }
        /// <summary>
        /// An empty name always matches. Otherwise the name must be one of the three operative
        /// slots, compared case-sensitively.
        /// </summary>
        public bool NameUsed(string operative)
        {
            // Blank operative is OK, to let users update old records
            return (operative == string.Empty) ||
                (operative == Operative1) ||
                (operative == Operative2) ||
                (operative == Operative3);
        }
        /// <summary>
        /// -2 asks whether nothing has been issued. -1 always returns true. Any other value is
        /// matched against the three SubID slots, and an empty slot never matches.
        /// </summary>
        public bool SubUsed(int subID)
        {
            // -2 as a parameter = means only return true if this object is not yet used
            // -1 as a parameter = Do not check
            // X >= 0         as a parameter = Check whether the SubIDX is actually used or not
            if (subID == -2)
            {
                return SubsIssued == 0;
            }
            else if (subID == -1)
            {
                return true;
            }
            else
            {
                if ((subID == SubID1) || (subID == SubID2) || (subID == SubID3))
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Returns true when the flag is set, when no subs have been issued, or when issued and
        /// returned counts differ.
        /// </summary>
        public bool IsOutstanding(bool ignoreOutstanding)
        {
            // Assume the worst as default state
            bool isNoOutstandingSubIDs = false;

            // Do we allow to ignore the outstanding checks
            if (ignoreOutstanding)
            {
                isNoOutstandingSubIDs = true;
            }
            else
            {
                // Check if there are outstanding SubIDs.
                if (((SubsIssued != SubsReturned) | (SubsIssued == 0)))
                {
                    isNoOutstandingSubIDs = true;
                }
            }

            return isNoOutstandingSubIDs;
        }
        /// <summary>
        /// Status, Bin, TolerancePC, MinimumSubs, the chosen fields and TraceableNumbers are not
        /// copied. The clone keeps the constructor defaults for these, so its status starts as U
        /// and its batch/serial list is new and empty.
        /// </summary>
        public object Clone()
        {
            CSummary cloned = new CSummary();
            cloned.ID = ID;
            cloned.HeaderID = HeaderID;
            cloned.SubsIssued = SubsIssued;
            cloned.SubsReturned = SubsReturned;
            cloned.Warehouse = Warehouse;
            cloned.StockRef = StockRef;
            cloned.TraceableType = TraceableType;
            cloned.ItemValueEach = ItemValueEach;
            cloned.Counted1 = Counted1;
            cloned.Counted2 = Counted2;
            cloned.Counted3 = Counted3;
            cloned.Operative1 = Operative1;
            cloned.Operative2 = Operative2;
            cloned.Operative3 = Operative3;
            cloned.Existing = Existing;
            cloned.DiscrepancyPC = DiscrepancyPC;
            cloned.DiscrepancyValue = DiscrepancyValue;
            cloned.SubID1 = SubID1;
            cloned.SubID2 = SubID2;
            cloned.SubID3 = SubID3;
            cloned.Factor = Factor;
            cloned.FactorSplit = FactorSplit;
            cloned.DPs = DPs;
            cloned.CostBasis = CostBasis;
            return cloned;
        }
        /// <summary>
        /// Recomputes subs, status and chosen count, but only while the summary is unassigned,
        /// pending, disagreeing, out of range, split-blocked or ready. Finished statuses (W, E, Z)
        /// and accepted ones (A) are never touched here.
        /// </summary>
        internal void Recalc()
        {

        // Performs the main recalc and selects mode (status)

            if ((Status == "U") || (Status == "P") || (Status == "D") || (Status == "R") || (Status == "S") || (Status == string.Empty))
            {
                // Is only interested in unassigned or out of range or discrepancy
                bool isNotSerialItem = (TraceableType == "N");
                // Each batch/serial number is recalculated against just the detail lines pointing
                // at it. A TraceableType N item with no numbers skips this step entirely.
                if (TraceableNumbers.Count > 0)
                {
                    // Serial/Batch numbers need reallocation
                    List<CDetail> details = SDetails.GetDetailsOnSummary(ID);

                    foreach (var oneTraceable in TraceableNumbers)
                    {
                        // The copy into cb gives the predicate a fixed reference for this
                        // iteration's number.
                        CBatchSerial cb = oneTraceable;
                        Predicate<CDetail> compare = delegate (CDetail x) { return x.TraceablelID == cb.ID; };
                        oneTraceable.Recalc(details.FindAll(compare));
                    }
                    // Serial/Batch item that is out of balance cannot be accepted
                    isNotSerialItem = !TraceableNumbers.Exists(delegate (CBatchSerial x) { return x.Status == "D"; });
                }

                // Update Counted1 from sheet row Counted
                this.Counted1 = SubID1 != null ? SDetails.GetDetailsOnWorksheet(SubID1.Value).FindAll(x => !x.Dropped && x.SummaryID == this.ID).Sum(x => x.Counted) : (decimal?)null;

                // Update Counted2 from sheet row Counted
                this.Counted2 = SubID2 != null ? SDetails.GetDetailsOnWorksheet(SubID2.Value).FindAll(x => !x.Dropped && x.SummaryID == this.ID).Sum(x => x.Counted) : (decimal?)null;

                // Update Counted3 from sheet row Counted
                this.Counted3 = SubID3 != null ? SDetails.GetDetailsOnWorksheet(SubID3.Value).FindAll(x => !x.Dropped && x.SummaryID == this.ID).Sum(x => x.Counted) : (decimal?)null;

                // Recalc number of subs returned on this summary
                SubsReturned =
                    (byte)((Counted1 != null ? 1 : 0) +
                    (Counted2 != null ? 1 : 0) +
                    (Counted3 != null ? 1 : 0));

                // Recalc number of subs issued for this summary
                SubsIssued =
                    (byte)((SubID1 != null ? 1 : 0) +
                    (SubID2 != null ? 1 : 0) +
                    (SubID3 != null ? 1 : 0));

                // Start with the status empty
                string status = string.Empty;

                // Later checks overwrite earlier ones. Precedence is therefore D over S over R. P
                // blocks R, S and D, while U only blocks P, so R, S or D can still replace U.
                if (StatusUnassigned())
                {
                    status = "U";
                }
                if ((status != "U") && StatusPending())
                {
                    status = "P";
                }
                else
                {
                    if (StatusRange())
                    {
                        status = "R";
                    }
                    if (StatusNoSplit())
                    {
                        status = "S";
                    }
                    // Counts are compared for type N, and for traceable items only when a number
                    // is imbalanced; isNotSerialItem is true when all their numbers balance.
                    if ((TraceableType == "N" || !isNotSerialItem) && StatusDisagree())
                    {
                        status = "D";
                    }
                }
                Status = status;

                // The first non-null count wins. For example, Counted1 null and Counted2 5 gives
                // ChosenCount 5.
                if (status == "")
                {
                    // Summary is done, so accept
                    ChosenCount = Counted1 ?? Counted2 ?? Counted3;
                }
                else
                {
                    // Summary has discrepancy, so not accepted
                    ChosenCount = null;
                }
            }
        }
        private bool StatusUnassigned()
        {
            return (SubsIssued < MinimumSubs);
        }
        private bool StatusPending()
        {
            return SDetails.GetDetailsOnSummary(ID).Exists(x => x.Status == "P");
        }
        private bool StatusDisagree()
        {
            return Discrepancy(Counted1, Counted2, Counted3, Counted1 == null, Counted2 == null, Counted3 == null);
        }
        private bool StatusRange()
        {
            return SDetails.GetDetailsOnSummary(ID).Exists(x => x.Status == "R");
        }
        private bool StatusNoSplit()
        {
            return SDetails.GetDetailsOnSummary(ID).Exists(x => x.Status == "S");
        }
        private bool StatusAccepted()
        {
            return ChosenCount != null;
        }
        internal void AddTraceable(CBatchSerial newTraceable)
        {
            TraceableNumbers.Add(newTraceable);
        }
        /// <summary>
        /// Empty status maps to "+" because Contains("") is always true. For example, "+PR" matches
        /// Ready, Pending or Out of Range.
        /// </summary>
        internal bool StatusIsOneOfThese(string possibleStatuses)
        {
            string s = (Status == string.Empty) ? "+" : Status;
            return possibleStatuses.Contains(s);
        }
    }
}
