/*
 * View model for the stocktake creation options: it loads five settings from the CreateStocktake
 * preference group, exposes them for binding, and writes them back only when accepted. Booleans
 * are stored as "1" or "0" strings, and the operative assignment mode is one of the lookup codes
 * O, M or N. Exit and Accept both broadcast "This¬Close", which a window using this model as data
 * context rebroadcasts without the prefix; Exit leaves edits unsaved because only DoAccept writes
 * preferences.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Pegasus.Stocktake
{
    public class VMOptions : ViewModelBase
    {
        /// <summary>
        /// Preference group name used by every read and write in this class.
        /// </summary>
        public const string GROUP = "CreateStocktake";

        //Commands
        public RelayCommand CommandExit { get; private set; }
        public RelayCommand CommandAccept { get; private set; }

        //Bindings
        public bool ZeroQtyBatches { get; set; }
        public bool UnassignedBatches { get; set; }
        public bool UnassignedSerials { get; set; }
        public List<SimpleLookup> OperativesList { get; private set; }
        public string AssignOperativesText
        {
            get
            {
                // The label keeps the underscore access key and translates the operative term at
                // run time, while the designer gets a fixed English string.
                if (!IsInDesignMode)
                    return "_Assign " + SGlobals.Translate("Operatives") + ":";
                return "_Assign Operatives:";
            }
        }
        public string AssignOperatives { get; set; }
        public bool NegativeQtyItems { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public VMOptions()
        {
            // In design mode the commands and lookup list stay null and no preferences are read.
            if (IsInDesignMode)
                return;

            //Commands
            CommandExit = new RelayCommand(DoExit);
            CommandAccept = new RelayCommand(DoAccept);

            //Bindings
            ZeroQtyBatches = SPreferences.GetPreference(GROUP, "ZeroQtyBatches") == "1";
            UnassignedBatches = SPreferences.GetPreference(GROUP, "UnassignedBatches") == "1";
            UnassignedSerials = SPreferences.GetPreference(GROUP, "UnassignedSerials") == "1";
            NegativeQtyItems = SPreferences.GetPreference(GROUP, "NegativeQtyItems") == "1";

            CSimpleLookup Lookup = new CSimpleLookup();
            Lookup.Reset();
            Lookup.Add("O", "1", "Optional");
            Lookup.Add("M", "2", "Mandatory");
            Lookup.Add("N", "2", "Not Allowed");
            OperativesList = Lookup.GetLookup();
            RaisePropertyChanged(nameof(OperativesList));

            AssignOperatives = SPreferences.GetPreference(GROUP,"AssignOperatives");
            // An empty stored value defaults the mode to "O", Optional.
            if (AssignOperatives == string.Empty)AssignOperatives = "O";

        }

        /// <summary>
        /// Broadcast the close request
        /// </summary>
        private void DoExit()
        {
            SUtilities.Broadcast(this, "This¬Close");
        }

        /// <summary>
        /// Save settings and closed
        /// </summary>
        private void DoAccept()
        {
            SPreferences.SetPreference(GROUP, "ZeroQtyBatches", ZeroQtyBatches ? "1" : "0");
            SPreferences.SetPreference(GROUP, "UnassignedBatches", UnassignedBatches ? "1" : "0");
            SPreferences.SetPreference(GROUP, "UnassignedSerials", UnassignedSerials ? "1" : "0");
            SPreferences.SetPreference(GROUP, "NegativeQtyItems", NegativeQtyItems ? "1" : "0");
            SPreferences.SetPreference(GROUP, "AssignOperatives", AssignOperatives);
            SUtilities.Broadcast(this, "This¬Close");
        }
    }
}
