/*
 * Holds one batch or serial number line of a stock summary and works out its resolution status
 * from the count details recorded against it. Recalc reads the details it is given and sets Status
 * and Chosen. NeedsResolution and NeedsOrHadResolution turn the single-letter Status into the
 * flags that callers test. SetID fixes the record ID once the line has been stored.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Pegasus.Stocktake
{
    public class CBatchSerial
    {
        public CBatchSerial()
        {
            Batch = string.Empty;
            SerialNo = string.Empty;
            Split = 0;
            Bin = string.Empty;
            // A new line starts as "P", pending; Recalc replaces this once it is given details.
            Status = "P";
        }

        #region Public Properties

        public int ID { get; private set; }
        public string Batch { get; set; }
        public string SerialNo { get; set; }
        public short Split { get; set; }
        public CQty QtyExisting { get; set; }
        public decimal Existing { get; set; }
        public CQty QtyChosen { get; set; }
        public decimal? Chosen { get; set; }
        public string Bin { get; set; }
        public string Status { get; set; }
        public decimal? TolerancePC { get; set; }
        public bool FactorSplit { get; set; }
        public decimal? OperaIncrease { get; set; }

        #endregion Public Properties

        #region Calc Properties

        /// <summary>
        /// True for the three unresolved outcomes Recalc can set: "R" (a detail is "R"), "S" (a
        /// detail is "S") and "D" (counts disagree).
        /// </summary>
        public bool NeedsResolution
        {
            get
            {
                return Status == "R" || Status == "D" || Status == "S";
            }
        }

        /// <summary>
        /// Also counts "A", the status VMConflict sets when a quantity is accepted for this line.
        /// </summary>
        public bool NeedsOrHadResolution
        {
            get
            {
                return NeedsResolution || Status == "A";
            }
        }

        #endregion Calc Properties

        #region Internal Methods

        /// <summary>
        /// An ID of 0 means the line is not stored yet. The first non-zero value is kept, setting
        /// the same value again does nothing, and any different value after that throws.
        /// </summary>
        internal void SetID(int newID)
        {
            if (ID != newID)
            {
                if (ID == 0)
                {
                    ID = newID;
                }
                else
                {
                    throw new InvalidOperationException("parentID cannot be changed after it has been set.");
                }
            }
        }

        internal void Recalc(List<CDetail> detailsForTraceable)
        {
            // Only these statuses are recalculated. Any other, such as "A" or "L" set in
            // VMConflict, is left as it is, and Chosen is not touched.
            if (Status == "U" || Status == "P" || Status == "D" || Status == "R" || Status == "S" || Status == "")
            {
                // The checks run in priority order and the first match wins and clears Chosen: for
                // example, details with statuses "P" and "R" give "P", not "R".
                if (StatusPending(detailsForTraceable))
                {
                    Status = "P";
                    Chosen = null;
                    return;
                }
                if (StatusRange(detailsForTraceable))
                {
                    Status = "R";
                    Chosen = null;
                    return;
                }
                if (StatusNoSplit(detailsForTraceable))
                {
                    Status = "S";
                    Chosen = null;
                    return;
                }
                if (StatusDisagree(detailsForTraceable))
                {
                    Status = "D";
                    Chosen = null;
                    return;
                }
                // No check matched, so the line is resolved. With no details at all, Chosen stays
                // null rather than zero.
                Status = "";
                if (detailsForTraceable.Count == 0)
                {
                    Chosen = null;
                    return;
                }
                // Once StatusDisagree has passed, all counted details other than "A" and "J" agree,
                // so the first of those gives the count.
                Chosen = detailsForTraceable.FirstOrDefault(x => x.Counted != null && x.Status != "A" && x.Status != "J")?.Counted;
            }
        }

        private bool StatusPending(List<CDetail> detailsForTraceable)
        {
            return detailsForTraceable.Exists(x => x.Status == "P");
        }
        private bool StatusDisagree(List<CDetail> detailsForTraceable)
        {
            // Details with status "A" or "J", or with no count, are left out. For example, counts
            // 5, 5 and 7 give min 5 and max 7, so "D", while a single count can never disagree.
            List<decimal> counts = detailsForTraceable.Where(x => x.Counted != null && x.Status != "A" && x.Status != "J").Select(x => x.Counted.Value).ToList();
            if (counts.Count == 0)
            {
                return false;
            }
            return counts.Min() != counts.Max();
        }
        private bool StatusRange(List<CDetail> detailsForTraceable)
        {
            return detailsForTraceable.Exists(x => x.Status == "R");
        }
        private bool StatusNoSplit(List<CDetail> detailsForTraceable)
        {
            return detailsForTraceable.Exists(x => x.Status == "S");
        }
        #endregion Internal Methods
    }
}
