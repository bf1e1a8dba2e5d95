/*
 * View model for a stocktake worksheet screen. It loads the worksheets and detail lines for one
 * parent header, filters the list by a display mode and tracks the selected sheet. From the
 * selected sheet's status it derives enable flags for each action. Commands either broadcast
 * ¬-separated message strings to open modal windows or close the view, or delete and print through
 * the static SWorksheets store. SetParentID must run first, because the mode and selection setters
 * read whatever SWorksheets and SDetails hold.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;

namespace Pegasus.Stocktake
{
    public class VMWorksheets : ViewModelBase
    {
        /// <summary>
        /// Cached worksheet for backingSelectedID. It is set to null whenever the ID is negative,
        /// so any reader must check the ID first, as the Can* properties do.
        /// </summary>
        private CWorksheet thisSheet;

        public List<CWorksheet> WorksheetList { get; private set; }
        public List<CDetail> WorksheetItems { get; private set; }
        public List<SimpleLookup> ModeList { get; private set; }

        public RelayCommand CommandExit { get; private set; }
        public RelayCommand CommandEnter { get; private set; }
        public RelayCommand CommandReset { get; private set; }
        public RelayCommand CommandDuplicate { get; private set; }
        public RelayCommand CommandDelete { get; private set; }
        public RelayCommand CommandAcceptThis { get; private set; }
        public RelayCommand CommandResolve { get; private set; }
        public RelayCommand CommandUpdateO3 { get; private set; }
        public RelayCommand CommandUpdateO3Now { get; private set; }
        public RelayCommand CommandPrintThis { get; private set; }
        public RelayCommand CommandPrintAll { get; private set; }

        public string BinText => IsInDesignMode ? "Bin" : SGlobals.Translate("Bin");
        public string WorksheetText => IsInDesignMode ? "Worksheet" : SGlobals.Translate("Sheet");
        public string OperativeText => IsInDesignMode ? "Operative" : SGlobals.Translate("Operative");
        public string OperativeTextLabel => IsInDesignMode ? "O_perative:" : SGlobals.Translate("O_perative") + ":";
        public string CountedText => IsInDesignMode ? "Counted" : SGlobals.Translate("Counted");

        public string MenuTextDuplicateWorksheet => IsInDesignMode ? "_Duplicate Sheet" : "_Duplicate " + SGlobals.Translate("Sheet");
        public string MenuTextDeleteWorksheet => IsInDesignMode ? "De_lete Sheet" : "De_lete " + SGlobals.Translate("Sheet");
        public string MenuTextPrintWorksheet => IsInDesignMode ? "_Print Sheet" : "_Print " + SGlobals.Translate("Sheet");
        public string MenuTextPrintUnprinted => IsInDesignMode ? "Pr_int All Unprinted Sheets" : "Pr_int All Unprinted " + SGlobals.Translate("Sheets");

        public string FormTitle => IsInDesignMode ? "Sheets" : SGlobals.Translate("Sheets");
        public string SheetsToViewText => IsInDesignMode ? "Sheets To _Display:" : SGlobals.Translate("Sheets") + " To _Display:";
        public string SheetTextLabel => IsInDesignMode ? "Sheet:" : SGlobals.Translate("Sheet") + ":";

        /// <summary>
        /// Starts at 1, the key of the "Completed and Outstanding" entry, so the filter passes true
        /// to IsOutstanding until the user changes mode.
        /// </summary>
        private int backingSelectedMode = 1;
        /// <summary>
        /// -1 means nothing is selected. The setter, the Can* flags and DoEnter all rely on a
        /// negative value here.
        /// </summary>
        private int backingSelectedID = -1;

        /// <summary>
        /// Commands are created only outside the designer, so at design time every command property
        /// stays null.
        /// </summary>
        public VMWorksheets()
        {
            if (!IsInDesignMode)
            {
                CommandExit = new RelayCommand(DoExit);
                CommandEnter = new RelayCommand(DoEnter);
                CommandReset = new RelayCommand(DoReset);
                CommandDuplicate = new RelayCommand(DoDuplicate);
                CommandDelete = new RelayCommand(DoDelete);
                CommandAcceptThis = new RelayCommand(DoAcceptThis);
                CommandResolve = new RelayCommand(DoResolve);
                CommandUpdateO3 = new RelayCommand(DoUpdateO3);
                CommandUpdateO3Now = new RelayCommand(DoUpdateO3Now);
                CommandPrintThis = new RelayCommand(DoPrintThis);
                CommandPrintAll = new RelayCommand(DoPrintAll);
            }
        }

        /// <summary>
        /// Loads worksheets and details for the header, then shows the full unfiltered worksheet
        /// list even though backingSelectedMode is 1. Filtering first happens when SelectedMode is
        /// set.
        /// </summary>
        internal void SetParentID(int parentID)
        {
            SWorksheets.LoadWorksheetsForHeader(parentID);
            SDetails.LoadDetailsForHeader(parentID);

            WorksheetList = SWorksheets.GetWorksheets();

            // The lookup keys "1" and "2" are the strings that the SelectedMode setter parses back
            // to an int.
            var SL = new CSimpleLookup();
            SL.Reset();
            SL.Add("1", "1", "Completed and Outstanding");
            SL.Add("2", "2", "Outstanding only");

            ModeList = SL.GetLookup();

            RaisePropertyChanged("ModeList");
            RaisePropertyChanged("WorksheetList");
            RaisePropertyChanged("SelectedMode");
        }

        public object SelectedMode
        {
            get { return backingSelectedMode; }
            set
            {
                // A bound value arrives as an object and is parsed through ToString, with null
                // becoming -1. A non-numeric value throws FormatException. For example, "2" gives
                // mode 2, so IsOutstanding(false) is used; -1 also passes false.
                backingSelectedMode = int.Parse((value ?? "-1").ToString());
                WorksheetList = SWorksheets.GetWorksheets().FindAll(x => x.IsOutstanding(backingSelectedMode == 1));
                RaisePropertyChanged("WorksheetList");
            }
        }

        public object SelectedID
        {
            get { return backingSelectedID; }
            set
            {
                backingSelectedID = int.Parse((value ?? "-1").ToString());
                // For a positive ID, the detail lines are fetched by that worksheet's Sub value,
                // narrowed to short. Otherwise -1 is passed.
                int id = (backingSelectedID > 0 ? SWorksheets.GetWorksheet(backingSelectedID).Sub : -1);
                WorksheetItems = SDetails.GetDetailsOnWorksheet((short)id);
                if (backingSelectedID >= 0)
                    thisSheet = SWorksheets.GetWorksheet(backingSelectedID);
                else
                    thisSheet = null;

                // Every Can* flag depends on backingSelectedID and thisSheet, so all of them are
                // re-raised after any selection change.
                RaisePropertyChanged("WorksheetItems");
                RaisePropertyChanged("CanEnter");
                RaisePropertyChanged("CanReset");
                RaisePropertyChanged("CanDuplicate");
                RaisePropertyChanged("CanDelete");
                RaisePropertyChanged("CanAcceptThis");
                RaisePropertyChanged("CanResolve");
                RaisePropertyChanged("CanUpdateO3");
                RaisePropertyChanged("CanUpdateO3Now");
                RaisePropertyChanged("CanPrintThis");
                RaisePropertyChanged("CanPrintAll");
            }
        }

        /// <summary>
        /// With &amp;&amp;, the ID test runs before thisSheet.Status is read, so with no selection
        /// the flag is false and the null sheet is never touched. Status "W" blocks enter, reset
        /// and delete. "X" enables accept and resolve. An empty status together with a live
        /// connection enables both O3 updates.
        /// </summary>
        public object CanEnter => ((SGlobals.IsOpen && (backingSelectedID >= 0)) && (thisSheet.Status != "W"));
        public object CanReset => ((SGlobals.IsOpen && (backingSelectedID >= 0)) && (thisSheet.Status != "W"));
        public object CanDuplicate => (SGlobals.IsOpen && (backingSelectedID >= 0));
        public object CanDelete => ((SGlobals.IsOpen && (backingSelectedID >= 0)) && (thisSheet.Status != "W"));
        public object CanAcceptThis => ((SGlobals.IsOpen && (backingSelectedID >= 0)) && (thisSheet.Status == "X"));
        public object CanResolve => ((SGlobals.IsOpen && (backingSelectedID >= 0)) && (thisSheet.Status == "X"));
        public object CanUpdateO3 => ((((SGlobals.IsOpen && (backingSelectedID >= 0)) && (thisSheet.Status == "")) && SGlobals.IsConnected));
        public object CanUpdateO3Now => ((((SGlobals.IsOpen && (backingSelectedID >= 0)) && (thisSheet.Status == "")) && SGlobals.IsConnected));
        /// <summary>
        /// Printing one sheet needs an ID of at least 1, stricter than the &gt;= 0 test used by the
        /// other flags. Printing all is always offered.
        /// </summary>
        public object CanPrintThis => (backingSelectedID >= 1);
        public object CanPrintAll => (true);

        #region Command methods

        private void DoExit()
        {
            SUtilities.Broadcast(this, "This¬Close");
        }

        private void DoEnter()
        {
            // Asks for a modal data-entry window for the selected ID. Afterwards it reloads
            // details and summaries for the sheet's header.
            SUtilities.Broadcast(this, string.Format("This¬ShowWindowModal¬DataEntryWorksheet¬{0}", backingSelectedID));
            // thisSheet.Header must be read before SelectedID is reset below, because that setter
            // sets thisSheet to null.
            SDetails.LoadDetailsForHeader(thisSheet.Header);
            SSummaries.LoadSummariesForHeader(thisSheet.Header);
            WorksheetList = new List<CWorksheet>();
            RaisePropertyChanged("WorksheetList");
            // The list is refiltered with the current mode so status changes made during entry
            // show up.
            WorksheetList = SWorksheets.GetWorksheets().FindAll(x => x.IsOutstanding(backingSelectedMode == 1));
            RaisePropertyChanged("WorksheetList");
            // Setting -1 through the property clears thisSheet, loads items for -1 and re-raises
            // every Can* flag.
            SelectedID = -1;
            RaisePropertyChanged("SelectedID");
            // Replaces whatever the setter loaded with an empty item list.
            WorksheetItems = new List<CDetail>();
            RaisePropertyChanged("WorksheetItems");
        }

        private void DoReset()
        {
            SStandardDialogs.NotYetImplemented();
        }

        private void DoDuplicate()
        {
            // Opens the create window with the selected sheet's ID as its source, then refilters
            // the list. The selection is left as it is.
            SUtilities.Broadcast(this, string.Format("This¬ShowWindowModal¬SheetCreateWorksheet¬{0}", backingSelectedID));
            WorksheetList = new List<CWorksheet>();
            RaisePropertyChanged("WorksheetList");
            WorksheetList = SWorksheets.GetWorksheets().FindAll(x => x.IsOutstanding(backingSelectedMode == 1));
            RaisePropertyChanged("WorksheetList");
        }

        private void DoDelete()
        {
            // The sheet is deleted only when the user answers OK. Cancel leaves everything
            // unchanged.
            if (SStandardDialogs.MessageBoxOKCancel("Delete " + SGlobals.Translate("Sheet"), string.Format("This will permanently delete this {0}.\n\nClick OK to delete this {0}.", SGlobals.Translate("Sheet")), MessageIcon.Question) == MessageResult.OK)
            {
                // The worksheet is fetched while backingSelectedID still holds the selection,
                // before the reset further down.
                var ws = SWorksheets.GetWorksheet(backingSelectedID);
                SWorksheets.DeleteWorksheet(ws);
                WorksheetList = new List<CWorksheet>();
                RaisePropertyChanged("WorksheetList");
                WorksheetList = SWorksheets.GetWorksheets().FindAll(x => x.IsOutstanding(backingSelectedMode == 1));
                RaisePropertyChanged("WorksheetList");
                SelectedID = -1;
                RaisePropertyChanged("SelectedID");
                RaisePropertyChanged("WorksheetItems");
            }
        }

        private void DoAcceptThis()
        {
            SStandardDialogs.NotYetImplemented();
        }

        private void DoResolve()
        {
            SStandardDialogs.NotYetImplemented();
        }

        private void DoUpdateO3()
        {
            SStandardDialogs.NotYetImplemented();
        }

        private void DoUpdateO3Now()
        {
            SStandardDialogs.NotYetImplemented();
        }

        private void DoPrintThis()
        {
            // The SelectedID getter returns a boxed int, which the cast unboxes. The single sheet
            // is wrapped in a list for the shared PrintWorksheets call.
            SWorksheets.PrintWorksheets(new List<CWorksheet> { SWorksheets.GetWorksheet((int)SelectedID) });
        }

        private void DoPrintAll()
        {
            // Looks at every loaded worksheet, ignoring the display-mode filter. Only sheets whose
            // Printed flag is false are taken.
            var WSs = SWorksheets.GetWorksheets().FindAll(x => !x.Printed);
            if (WSs.Count == 0)
            {
                // With no unprinted sheets, the user only sees a notice and nothing is printed.
                SStandardDialogs.MessageBoxOKOnly("Print " + SGlobals.Translate("Sheets"), "There are no unprinted " + SGlobals.Translate("Sheets") + " to print");
            }
            else
            {
                // The count goes into the prompt; 3 unprinted sheets gives "There are 3 unprinted
                // Sheets to print.", with the translated word. Printing happens only on OK.
                if (SStandardDialogs.MessageBoxOKCancel("Print " + SGlobals.Translate("Sheets"), string.Format("There are {0} unprinted " + SGlobals.Translate("Sheets") + " to print.", WSs.Count), MessageIcon.Information) == MessageResult.OK)
                {
                    SWorksheets.PrintWorksheets(WSs);
                }
            }
        }

        #endregion
    }
}
