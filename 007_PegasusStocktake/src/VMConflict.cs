using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using System.Collections.Generic;
using System.Linq;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// View model for resolving conflicting counts by accepting a quantity or deleting lines, then
    /// writing changed summaries back.
    /// </summary>
    public class VMConflict : ViewModelBase
    {
        #region ViewModel Constructor & Catchbacks

        /// <summary>
        /// This ViewModel is not automatically instantiated - it's done in the 
        /// ViewModelLocator class instead, inside a couple of the locators.
        /// </summary>
        public VMConflict()
        {
            if (IsInDesignMode)
            {
            }
            else
            {
                CommandExit = new RelayCommand(DoExit);
                CommandAccept = new RelayCommand(DoAccept);
            }
        }

        #endregion ViewModel Constructor & Catchbacks

        #region Public Properties

        public List<CConflict> ConflictItems { get; private set; }
        public RelayCommand CommandExit { get; private set; }
        public RelayCommand CommandAccept { get; private set; }
        #endregion Public Properties

        #region Public Methods

        internal void SetItemIDs()
        {
            ConflictItems = SConflicts.Conflicts;
            RaisePropertyChanged("ConflictItems");
        }

        #endregion Public Methods

        #region Private Methods

        private void DoExit()
        {
            SUtilities.Broadcast(this, "This¬Close");
        }

        private void DoAccept()
        {
            // Run through the list of lines again.
            // If a traceable, and DeleteChecked, set the status to 'L'.
            // Else (including not traceable), potentially set the quantity.
            // Broadcast the summary items for write back.

            if (TraceablesAreConsistent())
            {
                List<CSummary> writeback = new List<CSummary>();
                List<CSummary> deleteback = new List<CSummary>();
                // A line counts only if it is ticked for delete or has an accepted quantity;
                // others are left untouched.
                foreach (CConflict oneConflict in ConflictItems.FindAll(x => x.DeleteChecked || x.Chosen.QtyRaw != null))
                {
                    if (oneConflict.Chosen.QtyRaw != null)
                    {
                        CSummary writebackItem = SSummaries.GetSummary(oneConflict.ID);
                        // "N" marks a non-traceable summary, where the quantity lives on the
                        // summary itself; otherwise it goes on the matching batch or serial
                        // record.
                        if (writebackItem.TraceableType == "N")
                        {
                            writebackItem.ChosenCount = oneConflict.Chosen.QtyRaw == null ? (decimal?)null : (decimal)(double)oneConflict.Chosen.QtyRaw;
                            writebackItem.Status = "A";
                        }
                        else
                        {
                            CBatchSerial t = writebackItem.TraceableNumbers.Find(y => y.ID == oneConflict.TraceableID);
                            t.Chosen = (decimal?)oneConflict.Chosen.QtyRaw;
                            t.Status = "A";
                        }
                        // Several conflict lines can share one summary, so each summary is added
                        // to the write back list once.
                        if (!writeback.Exists(x => x.ID == writebackItem.ID))
                        {
                            writeback.Add(writebackItem);
                        }
                    }
                    // A line with both a quantity and delete set is added to both lists.
                    if (oneConflict.DeleteChecked)
                    {
                        CSummary deleteItem = SSummaries.GetSummary(oneConflict.ID);
                        if (deleteItem.TraceableType == "N")
                        {
                            deleteItem.Status = "L";
                        }
                        else
                        {
                            CBatchSerial t = deleteItem.TraceableNumbers.Find(y => y.ID == oneConflict.TraceableID);
                            t.Status = "L";
                        }
                        // The same de-duplication by summary ID applies to the delete list.
                        if (!deleteback.Exists(x => x.ID == deleteItem.ID))
                        {
                            deleteback.Add(deleteItem);
                        }
                    }
                }

                // Tell WriteBack about the summary that we've updated.
                int auditID = SSummaries.ForceWriteBackSummaries(writeback);

                // Release the missing summaries.
                SSummaries.ReleaseSummaries(deleteback, false);

                // Immediately show the audit trail for the update if anything done.
                if (auditID > 0)
                {
                    // A positive audit ID means write back did something, so its audit group is
                    // shown at once.
                    SUtilities.Broadcast(ViewModelLocator.ConflictStatic, string.Format("This¬ShowWindowModal¬AuditGroup¬{0}", auditID));
                }

                // The window closes only once the consistency check has passed, so an inconsistent
                // selection stays open for correction.
                SUtilities.Broadcast(this, "This¬Close");
            }
        }

        /// <summary>
        /// Requires every line of a touched summary to be resolved; partly handled summaries block
        /// the whole update.
        /// </summary>
        private bool TraceablesAreConsistent()
        {
            bool ok = true;

            // List of summaries that are touched by the selections.
            List<int> touchedSummaries = ConflictItems.FindAll(x => x.DeleteChecked || x.Chosen.QtyRaw != null).Select(x => x.ID).Distinct().ToList();

            // List of summaries that contain conflicts that aren't accounted for.
            List<int> summariesWithUnaccountedConflicts = new List<int>();

            foreach (int conflictId in touchedSummaries)
            {
                if (ConflictItems.Exists(x => x.ID == conflictId && !x.DeleteChecked && x.Chosen.QtyRaw == null))
                {
                    summariesWithUnaccountedConflicts.Add(conflictId);
                }
            }

            if (summariesWithUnaccountedConflicts.Count > 0)
            {
                string s = "All batch or serial stock items that are held in the same warehouse must be processed.\n\nPlease either enter an Accepted quantity or select Delete for each item.";
                SStandardDialogs.MessageBoxOKOnly("Update Opera 3", s);
                ok = false;
            }

            return ok;
        }

        #endregion Private Methods
    }
}
