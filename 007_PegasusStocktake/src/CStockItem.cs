using System;

namespace Pegasus.Stocktake
{
	/// <summary>
	/// Summary description for CStockItem.
	/// </summary>
	internal class CStockItem
	{
        #region Properties
        internal int ID
        {
            get;
            private set;
        }

        internal string StockRef { get; set; }
        internal string Description { get; set; }
        internal decimal TolerancePC { get; set; }
        internal decimal ToleranceQty { get; set; }
        internal string Unit { get; set; }
        internal string Category { get; set; }
        internal bool Hazardous { get; set; }
        internal bool Bonded { get; set; }
        internal decimal WeightEach { get; set; }
        internal decimal VolumeEach { get; set; }
        internal decimal ValueEach { get; set; }
        internal decimal MinAcceptable { get; set; }
        internal decimal MaxAcceptable { get; set; }
        internal string CountFrequency { get; set; }
        internal string MinLife { get; set; }
        internal decimal Turnover { get; set; }
        internal DateTime? LastCount { get; set; }
        internal string Barcode { get; set; }
        /// <summary>
        /// Factor converting from stock keeping units (SKU) to base units.
        /// If Base UoM is "Each" and SKU is "Box" of 12, then factor is 12
        /// </summary>
        internal int Factor { get; set; }
        /// <summary>
        /// Decimal places to give to base units.
        /// That is, item is counted in boxes, but can have fractional boxes with 2 dps, e.g. 100 and 3.33
        /// </summary>
        internal int DPs { get; set; }
        internal int CompanyID { get; set; }
        /// <summary>
        /// For example, StockRef "AB1" and Description "Bolt" give "AB1 (Bolt)". A null part gives
        /// an empty string inside the format.
        /// </summary>
        internal string StockRefAndDescription
        {
            get { return string.Format("{0} ({1})", StockRef, Description); }
        }
        #endregion

        /// <summary>
        /// An ID of 0 marks a stock item not yet stored.
        /// </summary>
        internal CStockItem()
        {
            // Called for a new Stock Item
            ID = 0;
        }
        /// <summary>
        /// Links the object to its table row once. Setting the same ID again is a no-op, and any
        /// other change after a non-zero ID throws.
        /// </summary>
        internal void SetID(int newID)
        {
            // Called for a new Stock Item found online to link it to its table row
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
    }
}
