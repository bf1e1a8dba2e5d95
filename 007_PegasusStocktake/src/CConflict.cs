using System;
using System.Collections.Generic;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// A counted quantity that the accounts data refused because the item changed there after
    /// the stocktake started: one per summary, or per batch/serial of a traceable summary.
    /// </summary>
    public class CConflict
    {
        public CConflict(CSummary summary, double countedPlusOpera, DateTime dateStarted)
        {
            ID = summary.ID;
            StockRef = summary.StockRef;
            Warehouse = summary.Warehouse;
            TraceableCode = string.Empty;
            DateStarted = dateStarted;
            CountedPlusOpera = new CQty(countedPlusOpera, summary.Factor, summary.DPs);
            Chosen = new CQty((double?)null, summary.Factor, summary.DPs);
        }

        /// <summary>
        /// The batch or serial is found on the summary by its code (batch followed by serial).
        /// </summary>
        public CConflict(CSummary summary, string traceableCode, double countedPlusOpera, DateTime dateStarted)
            : this(summary, countedPlusOpera, dateStarted)
        {
            TraceableCode = traceableCode.Trim();
            CBatchSerial traceable = summary.TraceableNumbers.Find(x => x.Batch + x.SerialNo == TraceableCode);
            if (traceable != null) TraceableID = traceable.ID;
        }

        /// <summary>
        /// The summary's ID.
        /// </summary>
        public int ID { get; private set; }
        public int TraceableID { get; private set; }
        public string StockRef { get; private set; }
        public string Warehouse { get; private set; }
        public string TraceableCode { get; private set; }
        public DateTime DateStarted { get; private set; }

        /// <summary>
        /// The count with the accounts data's movements since the start added.
        /// </summary>
        public CQty CountedPlusOpera { get; private set; }

        /// <summary>
        /// The quantity the user accepts; null until one is entered.
        /// </summary>
        public CQty Chosen { get; private set; }
        public bool DeleteChecked { get; set; }
    }

    /// <summary>
    /// The conflicts found by the latest write back.
    /// </summary>
    internal static class SConflicts
    {
        internal static List<CConflict> Conflicts { get; set; } = new List<CConflict>();
    }
}
