using System.Collections.Generic;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// View model for resolving discrepancies: one line per summary ("S&lt;id&gt;") or per batch or
    /// serial number of a summary ("T&lt;summary&gt;|&lt;traceable&gt;"), as VMSummaries.DoResolve sends them.
    /// Accept applies the chosen quantities as accepted ("A"), on the summary and on its detail lines.
    /// </summary>
    public class VMResolve : ViewModelBase
    {
        public List<CResolve> ResolveItems { get; private set; }
        public RelayCommand CommandAccept { get; private set; }
        public RelayCommand CommandExit { get; private set; }

        public VMResolve()
        {
            if (!IsInDesignMode)
            {
                CommandAccept = new RelayCommand(DoAccept);
                CommandExit = new RelayCommand(DoExit);
            }
        }

        internal void SetItemIDs(string commaSeparatedIDs)
        {
            // CResolve reads the details of each summary.
            SDetails.LoadDetailsForHeader(SGlobals.ActiveHeader);
            ResolveItems = new List<CResolve>();
            foreach (string item in commaSeparatedIDs.Split(','))
            {
                if (item.StartsWith("S"))
                {
                    ResolveItems.Add(new CResolve(SSummaries.GetSummary(int.Parse(item.Substring(1)))));
                }
                else if (item.StartsWith("T"))
                {
                    string[] ids = item.Substring(1).Split('|');
                    ResolveItems.Add(new CResolve(SSummaries.GetSummary(int.Parse(ids[0])), int.Parse(ids[1])));
                }
            }
            RaisePropertyChanged("ResolveItems");
        }

        private void DoAccept()
        {
            List<CSummary> changed = new List<CSummary>();
            foreach (CResolve line in ResolveItems.FindAll(x => x.Changed && x.Chosen.QtyRaw != null))
            {
                CSummary summary = SSummaries.GetSummary(line.ID);
                if (line.TraceableID == null)
                {
                    summary.ChosenCount = (decimal)line.Chosen.QtyRaw.Value;
                    summary.Status = "A";
                }
                else
                {
                    CBatchSerial traceable = summary.TraceableNumbers.Find(x => x.ID == line.TraceableID);
                    traceable.Chosen = (decimal)line.Chosen.QtyRaw.Value;
                    traceable.Status = "A";
                    // The summary is accepted once none of its numbers still needs resolution.
                    if (!summary.TraceableNumbers.Exists(x => x.NeedsResolution))
                        summary.Status = "A";
                }
                // The lines on each counted sheet are accepted where its count is the chosen
                // quantity and rejected where it is not; the first accepted sheet is the chosen one.
                decimal chosen = (decimal)line.Chosen.QtyRaw.Value;
                CQty[] counts = { line.Counted1, line.Counted2, line.Counted3 };
                short?[] subs = { summary.SubID1, summary.SubID2, summary.SubID3 };
                string[] operatives = { summary.Operative1, summary.Operative2, summary.Operative3 };
                List<CDetail> details = SDetails.GetDetailsOnSummary(summary.ID).FindAll(x => line.TraceableID == null || x.TraceablelID == line.TraceableID);
                bool chosenFound = false;
                for (int slot = 0; slot < 3; slot++)
                {
                    if (subs[slot] == null || counts[slot].QtyRaw == null)
                        continue;
                    bool accepted = (decimal)counts[slot].QtyRaw.Value == chosen;
                    if (accepted && !chosenFound)
                    {
                        summary.ChosenSub = subs[slot];
                        summary.ChosenOperative = operatives[slot];
                        chosenFound = true;
                    }
                    foreach (CDetail detail in details.FindAll(x => x.SubID == subs[slot]))
                    {
                        detail.Status = accepted ? "A" : "J";
                        SDetails.UpdateDetail(detail);
                    }
                }
                if (!changed.Contains(summary))
                    changed.Add(summary);
            }
            foreach (CSummary summary in changed)
                SSummaries.UpdateSummary(summary);
            SWorksheets.RecalcAndUpdateWorksheets(changed);
            SUtilities.Broadcast(this, "This¬Close");
        }

        private void DoExit()
        {
            SUtilities.Broadcast(this, "This¬Close");
        }
    }
}
