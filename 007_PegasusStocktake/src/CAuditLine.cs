using System;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// One row of the audit trail (the Audit table). A new line belongs to the active stocktake
    /// and user; SAudit stamps its group and time when it is added.
    /// </summary>
    public class CAuditLine
    {
        private string internalText = string.Empty;

        public CAuditLine()
        {
        }

        public CAuditLine(string type, string text)
        {
            Type = type;
            Text = text;
            HeaderID = SGlobals.ActiveHeader;
            User = SGlobals.ActiveUser;
        }

        public CAuditLine(string type, string text, string internalText)
            : this(type, text)
        {
            Internal = internalText;
        }

        public int ID { get; private set; }
        public int Group { get; set; }
        public string Type { get; set; }
        public int? HeaderID { get; set; }
        public int? SheetID { get; set; }
        public int? SummaryID { get; set; }
        public string StockRef { get; set; }
        public string Warehouse { get; set; }
        public int? DetailID { get; set; }
        public string BatchSerialText { get; set; }
        public short? Split { get; set; }
        public string Status { get; set; }
        public string QtyFormatted { get; set; }
        public string User { get; set; }
        public DateTime Timestamp { get; set; }
        public string Text { get; set; }

        /// <summary>
        /// Never null: a NULL column or value reads as an empty string.
        /// </summary>
        public string Internal
        {
            get { return internalText; }
            set { internalText = value ?? string.Empty; }
        }

        /// <summary>
        /// The description of the line's stocktake, when it has one.
        /// </summary>
        public string Stocktake { get; set; }

        public string TypeCategory => SAudit.AuditTypeCategory(Type);

        public string TypeText => SAudit.AuditTypeDescription(Type);

        internal void SetID(int newID)
        {
            ID = newID;
        }
    }
}
