/*
 * Holds one stocktake header row, as loaded or created by SHeaders, and turns its one-letter codes
 * and raw values into display text. HeaderType and Status become captions, year and period become
 * a padded label, and the nullable start and finish dates become short date strings. CompanyName
 * and SystemName are looked up through SCompanies on every read, keyed by CompanyID. The ID can be
 * assigned once through SetID, so a header can be numbered after its insert but never renumbered.
 */
using System;

namespace Pegasus.Stocktake
{
    public class CHeader
    {
        /// <summary>
        /// Zero means the header has not been saved yet; only SetID can change it, and only away
        /// from zero.
        /// </summary>
        public int ID { get; private set; }
        
        public string HeaderType { get; set; }

        public short HeaderYear { get; set; }

        public byte HeaderPeriod { get; set; }

        public string AssignOperatives { get; set; }

        public bool ListSerial { get; set; }

        public bool ShowExisting { get; set; }

        public bool ProcessValues { get; set; }

        public decimal SheetTolerancePC { get; set; }

        public decimal ExpectedValue { get; set; }

        public DateTime? Started { get; set; }

        public DateTime? Finished { get; set; }

        public bool Completed { get; set; }

        public decimal GrossValue { get; set; }

        public decimal GrossAccuracy { get; set; }

        public decimal NetAccuracy { get; set; }

        public int CompanyID { get; set; }

        public string Description { get; set; }

        public bool UseWarehouse { get; set; }

        public bool UseCategory { get; set; }

        public string Status { get; set; }

        /// <summary>
        /// Not stored: each read goes back to SCompanies with the current CompanyID, so changing
        /// CompanyID changes this name at once.
        /// </summary>
        public string CompanyName => SCompanies.GetCompany(CompanyID).CompanyName;

        public int SystemID { get; private set; }
       
        public string SystemName => SCompanies.GetCompany(CompanyID).SystemName;

        /// <summary>
        /// Example: HeaderYear 24 and HeaderPeriod 3 give "0024/03", with the year padded to four
        /// digits and the period to two.
        /// </summary>
        public string YearPeriod => $"{HeaderYear:0000}/{HeaderPeriod:00}";

        /// <summary>
        /// The codes are those in SGlobals.StocktakeTypes; any other code, including an empty or
        /// null one, shows as empty text.
        /// </summary>
        public string HeaderTypeText
        {
            get
            {
                switch ( HeaderType)
                {
                    case "F":
                        return "Full";
                    case "P":
                        return "Partial";
                    default:
                        return string.Empty;
                }
            }
        }

        /// <summary>
        /// The "d" format is the short date pattern of the current culture, and a null date gives
        /// an empty string.
        /// </summary>
        public string StartedText => Started != null ? Started.Value.ToString ( "d" ) : string.Empty;

        public string FinishedText => Finished != null ? Finished.Value.ToString ( "d" ) : string.Empty;
        
        /// <summary>
        /// The codes are those in SGlobals.StocktakeStatus. The empty code means Ready and is kept
        /// apart from an unknown code, which gives empty text; a null Status also falls to the
        /// default.
        /// </summary>
        public string StatusText
        {
            get
            {
                switch ( Status )
                {
                    case "P":
                        return "In progress";
                    case "":
                        return "Ready";
                    case "W":
                        return "Closed (Complete)";
                    case "I":
                        return "Closed (Incomplete)";
                    default:
                        return string.Empty;
                }
            }
        }

        /// <summary>
        /// Internal, so only this assembly creates headers. Status and AssignOperatives stay null
        /// until they are set.
        /// </summary>
        internal CHeader ( )
        {
            HeaderType = string.Empty;
            Description = string.Empty;
            ID = 0;
        }

        /// <summary>
        /// Setting the same ID again does nothing, and setting it from zero succeeds once; any
        /// other change throws. SHeaders calls this after reading a row and after an insert returns
        /// the new identity.
        /// </summary>
        internal void SetID(int newID)
        {
            if ( ID != newID )
            {
                if ( ID == 0 )
                {
                    ID = newID;
                    return;
                }
                throw new InvalidOperationException ( "parentID cannot be changed after it has been set." );
            }
        }
    }
}
