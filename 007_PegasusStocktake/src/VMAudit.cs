/*
 * Backs the audit trail window, which lists audit lines loaded by SAudit and can write them to a
 * text file. SetForAll loads every audit line, builds the stocktake and event-type filter lists
 * and shows the filter row. SetForGroup loads one audit group and hides the filter row. Each
 * change to a Selected filter property reruns RepopulateGrid, which filters SAudit's loaded lines
 * afresh and publishes the result as AuditLines. The exit and export commands are created only
 * outside design mode.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;

namespace Pegasus.Stocktake
{
    public class VMAudit : ViewModelBase
    {
        #region ViewModel Constructor & Catchbacks

        /// <summary>
        /// This ViewModel is not automatically instantiated - it's done in the 
        /// ViewModelLocator class instead, inside a couple of the locators.
        /// </summary>
        public VMAudit()
        {
            if (IsInDesignMode)
            {
            }
            else
            {
                CommandExit = new RelayCommand(DoExit);
                CommandExport = new RelayCommand(DoExport);
            }
        }

        #endregion ViewModel Constructor & Catchbacks

        #region Public Properties

        // Children
        public List<CAuditLine> AuditLines { get; private set; }
        public List<SimpleLookup> StocktakesList { get; private set; }
        public List<SimpleLookup> EventTypesList { get; private set; }

        // Commands
        public RelayCommand CommandExit { get; private set; }
        public RelayCommand CommandExport { get; private set; }

        // One-offs
        public object FilterVisibility
        {
            get
            {
                // The filter row is shown only in the all mode or in the designer, so a single
                // audit group is listed unfiltered.
                return IsForAll || IsInDesignMode ? Visibility.Visible : Visibility.Hidden;
            }
        }
        public string FilterHeight
        {
            get
            {
                // Row height in the layout: "0" removes the space that Hidden alone would still
                // reserve for the filter row.
                return IsForAll || IsInDesignMode ? "32" : "0";
            }
        }
        public bool IsForAll { get; private set; }
        /// <summary>
        /// Export is offered only when the current, filtered list holds at least one line.
        /// </summary>
        public object CanExport
        {
            get
            {
                return AuditLines != null && AuditLines.Count > 0;
            }
        }

        #endregion Public Properties

        #region Backings for Public Properties
        /// <summary>
        /// "-1" stands for all stocktakes; any other value is a header ID as text, which
        /// RepopulateGrid parses.
        /// </summary>
        private string backingStocktake = "-1";
        /// <summary>
        /// "A" shows all event types; "E" keeps only lines whose TypeCategory is "Failure".
        /// </summary>
        private string backingEventTypes = "A";
        private DateTime? backingDateFrom = null;
        private DateTime? backingDateTo = null;
        #endregion Backings for Public Properties

        #region ViewModel Statics

        // No ViewModel statics as yet

        #endregion ViewModel Statics

        #region Public Methods

        internal void SetForAll()
        {
            IsForAll = true;
            
            CSimpleLookup items = new CSimpleLookup();
            items.Reset();
            items.Add("-1", "000", "All Stocktakes");
            foreach (CHeader header in SHeaders.GetAllHeaders())
            {
                // The keys are header IDs as text, matching what RepopulateGrid parses. The middle
                // value pads the ID to four digits, so 7 gives "0007".
                items.Add(header.ID.ToString(), string.Format("{0:0000}", header.ID), header.Description);
            }
            StocktakesList = items.GetLookup();

            items.Reset();
            items.Add("A", "0", "All Event Types");
            items.Add("E", "1", "Errors and Warnings Only");
            EventTypesList = items.GetLookup();

            // The lines are loaded before RepopulateGrid runs, which reads them back through
            // SAudit.GetAuditLines and applies the current filter backings.
            SAudit.LoadAuditAll();

            RaisePropertyChanged("StocktakesList");
            RaisePropertyChanged("SelectedStocktake");
            RaisePropertyChanged("EventTypesList");
            RaisePropertyChanged("FilterVisibility");
            RaisePropertyChanged("FilterHeight");
            RaisePropertyChanged("IsForAll");
            
            RepopulateGrid();
        }

        /// <summary>
        /// Shows all lines of one audit group as loaded, without applying the filter backings that
        /// RepopulateGrid uses.
        /// </summary>
        internal void SetForGroup(int groupID)
        {
            IsForAll = false;

            SAudit.LoadAuditForGroup(groupID);
            AuditLines = SAudit.GetAuditLines();

            RaisePropertyChanged("AuditLines");
            RaisePropertyChanged("FilterVisibility");
            RaisePropertyChanged("FilterHeight");
            RaisePropertyChanged("IsForAll");
            RaisePropertyChanged("CanExport");
        }

        #endregion Public Methods

        #region Public Property Actions

        public object SelectedStocktake
        {
            get { return backingStocktake; }
            set
            {
                // A null selection becomes "-1", all stocktakes, so RepopulateGrid never parses it
                // as a stocktake ID.
                backingStocktake = (value ?? "-1").ToString();
                RepopulateGrid();
            }
        }

        public object SelectedEventTypes
        {
            get { return backingEventTypes; }
            set
            {
                // As with SelectedStocktake, a null selection means all, here "A".
                backingEventTypes = (value ?? "A").ToString();
                RepopulateGrid();
            }
        }

        public object SelectedDateFrom
        {
            get { return backingDateFrom; }
            set
            {
                if (value == null)
                {
                    backingDateFrom = null;
                }
                else
                {
                    backingDateFrom = (DateTime?)value;
                }
                RepopulateGrid();
            }
        }

        public object SelectedDateTo
        {
            get { return backingDateTo; }
            set
            {
                if (value == null)
                {
                    backingDateTo = null;
                }
                else
                {
                    backingDateTo = (DateTime?)value;
                }
                RepopulateGrid();
            }
        }

        #endregion Public Property Actions

        #region Private properties

        // None yet

        #endregion Private properties

        #region Private Methods

        private void RepopulateGrid()
        {
            // The filters combine, each one narrowing the previous result: stocktake 12 with "E"
            // keeps only failures from stocktake 12.
            List<CAuditLine> al = SAudit.GetAuditLines();
            if (backingStocktake != "-1")
            {
                al = al.FindAll(x => x.HeaderID == int.Parse(backingStocktake));
            }
            if (backingDateFrom != null)
            {
                al = al.FindAll(x => x.Timestamp >= backingDateFrom);
            }
            if (backingDateTo != null)
            {
                // Subtracting a day makes the end date inclusive. With a To date of the 10th at
                // midnight, 15:00 on the 10th shifts to the 9th and is kept, while midnight on the
                // 11th shifts to the 10th and is dropped.
                al = al.FindAll(x => x.Timestamp.AddDays(-1) < backingDateTo);
            }
            if (backingEventTypes == "E")
            {
                al = al.FindAll(x => x.TypeCategory == "Failure");
            }
            AuditLines = al;

            RaisePropertyChanged("AuditLines");
            RaisePropertyChanged("CanExport");
        }

        private void DoExit()
        {
            // Broadcasts the close message with this view model as the sender.
            SUtilities.Broadcast(this, "This¬Close");
        }

        private void DoExport()
        {
            string destination = SStandardDialogs.NewFileDialog(string.Empty);
            // An empty path means the dialog returned no file, and nothing is written.
            if (destination != string.Empty)
            {
                // Any existing file is removed first, so the export replaces it rather than adding
                // to it.
                if (File.Exists(destination))
                {
                    File.Delete(destination);
                }
                StreamWriter outFile = new FileInfo(destination).CreateText();
                foreach (CAuditLine ed in AuditLines)
                {
                    // Writes one line per audit entry: the timestamp in general date and time
                    // form, the stocktake, the category and type in brackets, then the text.
                    outFile.WriteLine($"{ed.Timestamp:G} {ed.Stocktake} ({ed.TypeCategory}/{ed.TypeText}) {ed.Text}");
                    if (ed.Internal != string.Empty)
                    {
                        // Internal detail follows on lines of its own, with every line after an
                        // embedded newline also indented by four spaces.
                        outFile.WriteLine($"    {ed.Internal.Replace("\n", "\n    ")}");
                    }
                }
                // Closing the writer flushes the buffered text to the file.
                outFile.Close();
            }
        }

        #endregion Private Methods
    }
}
