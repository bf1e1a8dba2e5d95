using System;
using System.Collections.Generic;
using System.Windows;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;

namespace Pegasus.Stocktake
{
    // == Class CWorksheet ==

    public class CWorksheet
    {
        #region (other) Instance Properties

        public int ID { get; private set; }
        public int Header { get; set; }
        public Int16 Sub { get; set; }
        public string Operative { get; set; }
        public string Status { get; set; }
        public bool Printed { get; set; }

        #endregion     // Instance Properties

        #region Derived Instance Properties

        /// <summary>
        /// Sub is zero-padded to four digits, so 7 shows as "[0007]" and 1234 as "[1234]".
        /// </summary>
        public string SubText { get { return string.Format("[{0:0000}]", Sub); } }
        /// <summary>
        /// Only an empty string maps to "-"; a null Operative falls through and is returned as
        /// null.
        /// </summary>
        public string OperativeText { get { return (Operative == string.Empty) ? "-" : Operative; } }
        public string StatusText
        {
            get
            {
                // A blank Status is a real state meaning "Entered", distinct from an unknown code,
                // which yields an empty label.
                switch (Status)
                {
                    case "U":
                        return "Unassigned";

                    case "P":
                        return "Pending";

                    case "X":
                        return "Attention";

                    case "W":
                        return "Finished";

                    case "":
                        return "Entered";

                    default:
                        return string.Empty;
                }
            }
        }

        #endregion

        #region Methods



        /// <summary>
        /// The ID may be set once: setting the same value again is a no-op, but changing a non-zero
        /// ID throws.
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

        /// <summary>
        /// Works out the sheet status from its detail lines, which must already be loaded for the
        /// current header in SDetails. A sheet already at "W" is never recalculated.
        /// </summary>
        internal void Recalc()
        {
            if (Status != "W")
            {
                // ================================================== INITIAL ASSUMPTION ==================================================
                // So... assume that it's On Hold ("P") until we can prove otherwise..............
                Status = "P";
                // Lines are matched on Sub alone, so only the lines of the header last loaded into
                // SDetails are seen.
                List<CDetail> details = SDetails.GetDetailsOnWorksheet(Sub);
                // Lines at "W" or "Z" are set aside here so they cannot block the "Entered" or
                // "Attention" tests below.
                List<CDetail> unfilteredDetails = details.FindAll(delegate (CDetail x) { return x.Status != "W" && x.Status != "Z"; } );

                // If there are any "P"ending details on the worksheet, it's still On Hold - no-need to look any further...
                if (!details.Exists(delegate (CDetail x) { return x.Status == "P"; }))
                {
                    // If there are no details (and this won't happen!) or if all details are in "L"ine level, the Worksheet's "L"ine level as well
                    if ((details.Count == 0) || details.TrueForAll(delegate (CDetail x) { return x.Status == "L"; }))
                    {
                        // An empty sheet also lands here, because TrueForAll on an empty list is
                        // true.
                        Status = "L";
                    }
                    // If all remaining details are blank, "A"ssigned, "J" or in "L"ine level, the Worksheet is Entered (blank status)
                    else if(unfilteredDetails.TrueForAll(delegate (CDetail x) { return (x.Status == "") || (x.Status == "A") || (x.Status == "J") || (x.Status == "L"); }))
                    {
                        // If no line is left after the W/Z filter, this test is also true, but the
                        // finished check below then overrides it.
                        Status = "";
                    }
                    // If there is at least one line of detail in Discrepancy then the whole Worksheet is in Attention
                    else if (unfilteredDetails.Exists(delegate (CDetail x) { return x.Status == "D" || x.Status == "R" || x.Status == "S"; }))
                    {
                        // If none of the branches match, the status stays "P" from the initial
                        // assumption.
                        Status = "X";
                    }

                    // If all detail lines are in "Warehouse" (W), "Abandoned" (Z), "J" or "L", then it's Finished - mark it so...
                    if (details.TrueForAll(delegate (CDetail x) { return x.Status == "W" || x.Status == "Z" || x.Status == "J" || x.Status == "L"; }))
                    {
                        // But only if there's actually at least one line in W or Z
                        if (details.Exists(delegate (CDetail x) { return x.Status == "W" || x.Status == "Z"; }))
                        {
                            // This runs after the branches above, so it overrides "L", "" or "X".
                            // For example, lines at W, Z and L give "W", but lines all at L stay
                            // "L".
                            Status = "W";
                        }
                    }
                }
            }
        }

        /// <summary>
        /// When ignoreOutstanding is true every sheet counts as outstanding; otherwise only "U" and
        /// "P" do.
        /// </summary>
        public bool IsOutstanding(bool ignoreOutstanding)
        {
            return ignoreOutstanding || (Status == "U" || Status == "P");
        }

        #endregion
    }
}
