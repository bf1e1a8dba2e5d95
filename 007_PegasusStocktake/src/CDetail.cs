using System;
using System.Linq;
using System.Windows;

namespace Pegasus.Stocktake
{
    /// <summary>
	/// Summary description for CDetail.
	/// </summary>
	public class CDetail
    {
        #region Properties

        public int ID
        {
            get;
            private set;
        }

        public int HeaderID { get; set; }                       // Primarily for WebServices
        public short SubID { get; set; }
        public int SummaryID { get; set; }
        public string Operative { get; set; }
        public string StockRef { get; set; }
        public string Warehouse { get; set; }                   // Primarily for WebServices
        public string Bin { get; set; }
        public bool Dropped { get; set; }
        public string Unit { get; set; }                        // Primarily for WebServices
        /// <summary>
        /// Final quantity existing, after possible split factor change
        /// </summary>
        public CQty QtyExisting { get; set; }                   // Primarily for WebServices
        /// <summary>
        /// Preferably use QtyExisting, but sometimes this is needed instead
        /// </summary>
        public decimal Existing { get; set; }                   // Primarily for WebServices
        /// <summary>
        /// Final quantity counted, after possible split factor change
        /// </summary>
        public CQty QtyCounted { get; set; }
        /// <summary>
        /// Preferably use QtyCounted, but sometimes this is needed instead
        /// </summary>
        public decimal? Counted { get; set; }                   // Primarily for PocketPC, for no strange repercussions from baseFactor/baseDPs/factorSplit
        public DateTime? Entered { get; set; }                  // Primarily for PocketPC, for no strange repercussions from time zones
        public string Observations { get; set; }
        public string ObservationsTemp { get; set; }            // Primarily for WaitingWindow
        public decimal? CountedExpired { get; set; }
        public decimal? CountedNearExpiry { get; set; }
        public string MinLife { get; set; }                     // Primarily for WaitingWindow
        public decimal? CountedUnusableOther { get; set; }
        public DateTime? RecordedTime { get; set; }             // Primarily for PocketPC, for no strange repercussions from time zones
        public bool Submitted { get; set; }
        public bool Accepted { get; set; }
        public string Description { get; set; }
        public string Barcode { get; set; }
        public string TraceBarcode { get; set; }
        public int Factor { get; set; }
        public int DPs { get; set; }                            // Primarily for PocketPC
        public string Status { get; set; }                      // Primarily for PocketPC
        public int? TraceablelID { get; set; }
        public string TraceableText { get; set; }
        public string TraceableType { get; set; }
        /// <summary>
        /// Only an exactly empty string shows the placeholder.
        /// </summary>
        public string TraceableTextForDisplay
        {
            // Primarily for WaitingWindow
            get { return (TraceableText != string.Empty) ? TraceableText : "(unassigned)"; }
        }
        /// <summary>
        /// Unknown or empty codes fall through to "Ready". This matches IsReady only for the empty
        /// code.
        /// </summary>
        public string StatusText
        {
            get
            {
                // Primarily for PocketPC
                switch (Status)
                {
                    case "W": return "Opera 3 Updated";
                    case "Z": return "Opera 3 Update Impossible";
                    case "P": return "Pending";
                    case "U": return "Unassigned";
                    case "R": return "Out of Range";
                    case "L": return "Deleted";
                    case "J": return "Rejected";
                    case "A": return "Accepted";
                    case "S": return "Split Pack Not Allowed";
                    default: return "Ready";
                }
            }
        }
        public string TraceableNote
        {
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
        /// <summary>
        /// "0" collapses the traceable row in the grid for non-traceable items. "*" lets it fill
        /// the remaining space.
        /// </summary>
        public string TraceableHeight
        {
            // Used in MainWindow.xaml
            get { return (TraceableType == "N") ? "0" : "*"; }
        }
        public object ObservationsVisibility
        {
            // For WaitingWindow
            get { return (Observations != string.Empty) ? Visibility.Visible : Visibility.Collapsed; }
        }
        public bool IsSerialItem
        {
            // Used in WaitingWindow.xaml.cs
            get
            {
                // A line counts as serial only when it is type S and already has a number
                // assigned, with both an ID and non-empty text.
                return (TraceableType == "S") && (TraceablelID != null) && (TraceableText != string.Empty);
            }
        }
        public bool IsReady
        {
            // Empty status means Ready, and accepted lines count as ready too. Every other status
            // code returns false.
            get { return ((Status == "A") || (Status == string.Empty)); }
        }
        #endregion

        /// <summary>
        /// Strings start as empty rather than null. The checks against string.Empty in
        /// TraceableTextForDisplay, ObservationsVisibility, IsSerialItem and IsReady rely on this.
        /// </summary>
        public CDetail()
        {
            // Called for a new Detail
            ID = 0;
            Bin = string.Empty;
            Dropped = false;
            Existing = 0;
            TraceableText = string.Empty;
            Observations = string.Empty;
            MinLife = string.Empty;
            Submitted = false;
            Accepted = false;
            Barcode = string.Empty;
            TraceBarcode = string.Empty;
            Status = string.Empty;
        }
        /// <summary>
        /// Links the object to its table row once. Setting the same ID again is a no-op, and any
        /// other change after a non-zero ID throws.
        /// </summary>
        internal void SetID(int newID)
        {
            // Called for a new Detail found online to link it to its table row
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
        /// Re-derives only the count-level statuses P, R, S and empty. Statuses set elsewhere (A,
        /// J, L, W, Z, U) are left as they are. The tolerance comes from the parent summary, so
        /// SummaryID must resolve through SSummaries.
        /// </summary>
        internal void Recalc()
        {
            // A line in status S can be reset to empty or R here, because S is not re-derived at
            // this level.
            if ((Status == "P") || (Status == "R") || (Status == "S") || (Status == string.Empty))
            {
                // A null Counted means nothing has been entered yet. Zero is a real count and goes
                // through the range check.
                if (Counted == null)
                {
                    // Nothing counted yet, so must have been changed after already imported to summaries
                    Status = "P";
                }
                else
                {
                    // Something counted, so must have been changed after already imported to summaries
                    // Job out variables
                    double tolerancePC = (double)SSummaries.GetSummary(SummaryID).TolerancePC;

                    //Job out current status
                    if (CQty.InRange((double)Existing, (double)Counted.Value, tolerancePC))
                    {
                        // Range is OK
                        Status = string.Empty;
                    }
                    else
                    {
                        // Out of range
                        Status = "R";
                    }
                }
            }
        }
    }
}
