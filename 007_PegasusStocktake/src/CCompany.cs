using System;

namespace Pegasus.Stocktake
{
    /// <summary>
	/// Summary description for CCompany.
	/// </summary>
	public class CCompany
    {
        #region Properties

        /// <summary>
        /// The setter is private, so SetID is the only way to change the ID after construction.
        /// </summary>
        public int ID
        {
            get;
            private set;
        }

        public string Variant { get; set; }

        /// <summary>
        /// Loaded from a company record and not validated here.
        /// </summary>
        public string CompanyLetter { get; set; }
        public string CompanyName { get; set; }
        public int CompanySystem { get; set; }
        public string SystemName { get; set; }
        public bool ByBin { get; set; }
        public bool ListSerial { get; set; }
        public bool ShowExisting { get; set; }
        public bool AssignOperatives { get; set; }
        public DateTime? LastPartialDate { get; set; }
        public int? LastPartialID { get; set; }
        public DateTime? LastFullDate { get; set; }
        public int? LastFullID { get; set; }
        public decimal SheetTolPC { get; set; }
        public string ServerName { get; set; }              // end of DBC
        public string DatabaseName { get; set; }            //    "
        public string DBCPath { get; set; }                 //    "
        #endregion

        /// <summary>
        /// An ID of 0 means no table row yet, which is what allows SetID to assign one later.
        /// </summary>
        public CCompany()
        {
            // Called for a new Company
            ID = 0;
        }
        /// <summary>
        /// Links the object to its table row once. Setting the same ID again is a no-op, and any
        /// other change after a non-zero ID throws. A new ID of 0 on a fresh object leaves it
        /// unlinked.
        /// </summary>
        internal void SetID(int newID)
        {
            // Called for a new Company found online to link it to its table row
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
