/*
 * A view model for entering stock counts against one worksheet. SetWorksheetID must run first: it
 * loads the worksheet, the summaries for its header and the details on its sub, and it gives each
 * detail its TraceableType and an editable copy of its observations. Selecting a row through
 * SelectedID decides whether the Found All and Discovery commands are enabled. DoAccept writes the
 * changed counts and observations back into details, summaries and the worksheet, then
 * recalculates the worksheet. DoFoundAll fills uncounted serial lines with 1 or 0, and DoDiscovery
 * reports how many details were added while its modal window was open.
 */
using System;
using System.Collections.Generic;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System.Linq;

namespace Pegasus.Stocktake
{
	public class VMDataEntry : ViewModelBase
	{
		/// <summary>
		/// The worksheet's Sub value, set in SetWorksheetID. It loads the details and picks which
		/// SubID1..3 slot of a summary gets the operative in DoAccept; it is -1 until then.
		/// </summary>
		private short subID = -1;
		private int internalWorksheetID = -1;
		/// <summary>
		/// -1 means no row is selected; CanFoundAll and CanDiscovery test this first, so they never
		/// search for a missing row.
		/// </summary>
		private int backingSelectedID = -1;

		public VMDataEntry()
		{
			// Commands are created only at runtime; in design mode they stay null.
			if (!IsInDesignMode)
			{
				CommandExit = new RelayCommand(DoExit);
				CommandAccept = new RelayCommand(DoAccept);
				CommandFoundAll = new RelayCommand(DoFoundAll);
				CommandDiscovery = new RelayCommand(DoDiscovery);
			}
		}

		/// <summary>
		/// Every other member assumes DataEntryItems and SummaryItems were loaded here.
		/// </summary>
		internal void SetWorksheetID(int worksheetID)
		{
			internalWorksheetID = worksheetID;
			CWorksheet worksheet = SWorksheets.GetWorksheet(worksheetID);
			subID = worksheet.Sub;
			WorksheetID = worksheet.SubText;
			Operative = worksheet.Operative;
			SSummaries.LoadSummariesForHeader(SWorksheets.GetWorksheet(worksheetID).Header);
			SummaryItems = SSummaries.GetSummaries();
			DataEntryItems = SDetails.GetDetailsOnWorksheet(subID);
			foreach (CDetail oneDetail in DataEntryItems)
			{
				// Lines with status "L" get TraceableType "N", which disables Discovery for them;
				// other lines take the type from their summary. Find returns null if no summary
				// has a matching ID, so each non-"L" detail needs its summary in SummaryItems.
				oneDetail.TraceableType = oneDetail.Status == "L" ? "N" : SummaryItems.Find(x => x.ID == oneDetail.SummaryID).TraceableType;
				// ObservationsTemp is the edited copy. DoAccept compares it with Observations to
				// detect a change and copies it back only on accept.
				oneDetail.ObservationsTemp = oneDetail.Observations;
			}
			RaisePropertyChanged("DataEntryItems");
			RaisePropertyChanged("WorksheetID");
			RaisePropertyChanged("Operative");
			SUtilities.Broadcast(this, "This¬PickFirst");
		}

		/// <summary>
		/// Finds the detail by ID, then its summary. Statuses "W", "Z" and "E" return false; that
		/// blocks writing in DoAccept and disables both row commands.
		/// </summary>
		private bool SummaryIsNotWrittenBack(int detailID)
		{
			string summaryStatus = SummaryItems.Find(x => x.ID == DataEntryItems.Find(y => y.ID == detailID).SummaryID).Status;
			return summaryStatus != "W" && summaryStatus != "Z" && summaryStatus != "E";
		}

		public List<CDetail> DataEntryItems { get; private set; }
		public List<CSummary> SummaryItems { get; private set; }
		public string Operative { get; set; }
		public string WorksheetID { get; private set; }
		public string DiscoveredText { get; private set; }
		public RelayCommand CommandExit { get; private set; }
		public RelayCommand CommandAccept { get; private set; }
		public RelayCommand CommandFoundAll { get; private set; }
		public RelayCommand CommandDiscovery { get; private set; }

		public object CanFoundAll
		{
			get { return backingSelectedID != -1 && DataEntryItems.Find(x => x.ID == backingSelectedID).IsSerialItem && SummaryIsNotWrittenBack(backingSelectedID); }
		}
		public object CanDiscovery
		{
			get { return backingSelectedID != -1 && DataEntryItems.Find(x => x.ID == backingSelectedID).TraceableType != "N" && SummaryIsNotWrittenBack(backingSelectedID); }
		}
		public object SelectedID
		{
			get
			{
				return backingSelectedID;
			}
			set
			{
				// Null becomes -1; a string such as "42" parses to 42, and non-numeric text makes
				// int.Parse throw.
				backingSelectedID = int.Parse((value ?? "-1").ToString());
				RaisePropertyChanged("CanFoundAll");
				RaisePropertyChanged("CanDiscovery");
			}
		}

		internal void SelectedIDChange(string newID)
		{
			SelectedID = newID;
		}

		private void DoExit()
		{
			SUtilities.Broadcast(this, "This¬Close");
		}

		private void DoAccept()
		{
			bool update = false;
			bool qtyCounted = false;
			CWorksheet worksheet = null;
			// Dropped lines are never written back.
			foreach (CDetail detail in DataEntryItems.FindAll(x => !x.Dropped))
			{
				decimal? dCounted = detail.Counted;
				decimal? SQtyCounted = (decimal?)detail.QtyCounted.QtyRaw;
				// A line counts as changed if the values differ or only one side has a value.
				// GetValueOrDefault alone would treat null and 0 as equal: with Counted null and
				// QtyRaw 0 the values match but HasValue differs. A change in observations text
				// also counts.
				if (dCounted.GetValueOrDefault() != SQtyCounted.GetValueOrDefault() || !(dCounted.HasValue == SQtyCounted.HasValue)
					|| detail.ObservationsTemp.CompareTo(detail.Observations) != 0)
				{
					CSummary smmry = SummaryItems.Find(x => x.StockRef == detail.StockRef && x.Warehouse == detail.Warehouse);
					if (SummaryIsNotWrittenBack(detail.ID))
					{
						// True only when the quantity itself changed, not just the observations;
						// only then is the batch/serial entry reset below.
						qtyCounted = detail.Counted != (decimal?)detail.QtyCounted.QtyRaw;
						detail.Counted = (decimal?)detail.QtyCounted.QtyRaw;
						detail.Entered = detail.Counted != null ? DateTime.Now : (DateTime?)null;
						detail.Operative = Operative;
						detail.Observations = detail.ObservationsTemp;
						// A summary can belong to up to three worksheet subs; the operative goes
						// into the slot whose SubID matches this worksheet's sub.
						if (smmry.SubID1 == subID)
							smmry.Operative1 = Operative;
						if (smmry.SubID2 == subID)
							smmry.Operative2 = Operative;
						if (smmry.SubID3 == subID)
							smmry.Operative3 = Operative;
						update = true;
						worksheet = SWorksheets.GetWorksheet(internalWorksheetID);
						worksheet.Operative = Operative;
						// Every detail that SDetails returns for this summary with the same
						// TraceablelID loses acceptance and status, is recalculated and is saved.
						foreach (CDetail detailx in SDetails.GetDetailsOnSummary(smmry.ID).FindAll(x => x.TraceablelID == detail.TraceablelID))
						{
							detailx.Accepted = false;
							detailx.Status = "";
							detailx.Recalc();
							SDetails.UpdateDetail(detailx);
						}
						if (smmry.TraceableType != "N")
						{
							if (qtyCounted)
							{
								CBatchSerial batser = smmry.TraceableNumbers.Find(x => x.ID == detail.TraceablelID);
								batser.Chosen = null;
								batser.Status = "P";
							}
						}
						// Clearing the chosen count and status means the summary has to be
						// resolved again after the recount.
						smmry.ChosenCount = null;
						smmry.Status = "";
						smmry.Recalc();
						SSummaries.UpdateSummary(smmry);
					}
				}
			}
			// worksheet is only assigned inside the same branch that sets update, so it is never null
			// when this runs.
			if (update)
				SWorksheets.RecalcAndUpdateWorksheets(worksheet);
			// The close is broadcast whether or not anything changed.
			SUtilities.Broadcast(this, "This¬Close");
		}

		private void DoFoundAll()
		{
			CDetail detail = DataEntryItems.Find(x => x.ID == backingSelectedID);
			int sumID = detail.SummaryID;
			string questionToAsk;

			// The first wording adds the note about the unassigned quantity only when a line on
			// this summary has empty TraceableText.
			if (DataEntryItems.Exists(x => x.SummaryID == sumID && x.TraceableText == string.Empty))
				questionToAsk = string.Format("This is a convenient way to update all {0} in warehouse {1}\nwithout a quantity to either 1 (item has been found) or 0 (item has not been found).\n\nNote: This will not affect the unassigned quantity.\n\nSelect either the Found (1) or Not Found (0) button as appropriate.", detail.StockRef + " - " + detail.Description, detail.Warehouse);
			else
				questionToAsk = string.Format("This is a convenient way to update all {0} in warehouse {1}\nwithout a quantity to either 1 (item has been found) or 0 (item has not been found).\n\nSelect either the Found (1) or Not Found (0) button as appropriate.", detail.StockRef + " - " + detail.Description, detail.Warehouse);
			// The code treats the result as the button index: Found (0) sets 1 - 0 = 1, Not Found
			// (1) sets 0, and any other value does nothing.
			int action = SStandardDialogs.MessageBox("Pegasus Stocktake", questionToAsk, new string[] { "Found (_1)", "Not Found (_0)", "_Cancel" }, 0);

			if (action == 1 || action == 0)
			{
				// Only serial lines on the same summary with no quantity yet are filled; nothing
				// is saved until Accept.
				DataEntryItems.FindAll(x => x.SummaryID == sumID && x.QtyCounted.QtyRaw == null && x.IsSerialItem).ForEach(x => x.QtyCounted.QtyRaw = 1 - action);

				SUtilities.Broadcast(this, "DataEntryItemsRepaint");
			}
		}

		private void DoDiscovery()
		{
			string whse = DataEntryItems.Find(x => x.ID == backingSelectedID).Bin;
			int sumID = DataEntryItems.Find(x => x.ID == backingSelectedID).SummaryID;
			SUtilities.Broadcast(this, string.Format("This¬ShowWindowModal¬Discovery¬{0}¬{1}¬{2}", internalWorksheetID, sumID, whse));
			// DataEntryItems is not reloaded here, so a fresh count from SDetails minus the
			// in-memory count gives the new lines: 12 against 10 shows "2 items have been
			// discovered and saved".
			int dscvrd = SDetails.GetDetailsOnWorksheet(subID).Count() - DataEntryItems.Count();
			if (dscvrd > 0)
				DiscoveredText = string.Format("{0} {1} been discovered and saved", dscvrd, dscvrd > 1 ? "items have" : "item has");
			else
				DiscoveredText = string.Empty;
			RaisePropertyChanged("DiscoveredText");
		}

	}

}
