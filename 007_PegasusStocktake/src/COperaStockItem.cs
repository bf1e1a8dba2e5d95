/*
 * Holds one stock item's record in one warehouse for a stocktake, with two read-only texts built
 * from it for display. Note turns LastDate, Interval and the Due flag into a due message, and
 * replaces it when ProfileCode carries the "****" prefix; TraceableNote turns the traceable type
 * code into a label.
 */
using System;

namespace Pegasus.Stocktake
{
    public class COperaStockItem
    {
        public string WarehouseRef { get; set; }
        public string StockRef { get; set; }
        public string Bin { get; set; }
        public string TraceableType { get; set; }
        public string StockDescription { get; set; }
        public string WarehouseDescription { get; set; }
        public string Unit { get; set; }
        public int Factor { get; set; }
        public bool FactorSplit { get; set; }
        public int DPs { get; set; }
        public string Category { get; set; }
        public string CategoryDescription { get; set; }
        public double Existing { get; set; }
        public Nullable<DateTime> LastDate { get; set; }
        public string ProfileCode { get; set; }
        public decimal TolerancePC { get; set; }
        public bool NoCount { get; set; }
        public Int32 Interval { get; set; }
        public Byte RequiredSheets { get; set; }
        public Byte CostBasis { get; set; }
        public Boolean Due { get; set; }
        public Boolean GridSelect { get; set; }
        public Boolean LastGridSelect { get; set; }

        public string Note
        {
            get
            {
                string result = string.Empty;

                // Due is read, not worked out, here: it only picks the wording, and both branches
                // show LastDate plus Interval days, e.g. last counted 1 March with Interval 30
                // shows 31 March. ProfileCode must not be null, since StartsWith is called on it.
                if (!LastDate.HasValue) result = "Due (never counted)";
                else if (Due) result = string.Format("Due since {0:d}", LastDate.Value.AddDays(Interval).Date);
                else result = string.Format("Not due until {0:d}", LastDate.Value.AddDays(Interval).Date);

                // A "****" prefix marks a missing profile. It replaces the due text and shows the
                // profile code that follows the prefix.
                if (this.ProfileCode.StartsWith("****")) result = string.Format("Stocktake profile '{0}' missing in Opera 3", this.ProfileCode.Substring(4));

                return result;
            }
        }

        public string TraceableNote
        {
            get
            {
                // Only "S" and "B" give a label; "N", null and any other code give empty text.
                switch (this.TraceableType)
                {
                    case "N": return string.Empty;
                    case "S": return "Serial item";
                    case "B": return "Batch item";
                    default: return string.Empty;
                }
            }
        }
    }
}
