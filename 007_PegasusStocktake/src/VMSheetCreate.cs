/*
 * Builds the state for a dialog that makes up to three new stocktake sheets from a set of summary
 * items. After construction, a caller fills itemsForSheets through SetWorksheetID or SetItemIDs.
 * Both of these set assignOperatives and end in DetermineMaxNewSheets, which offers only the sheet
 * counts that the items' SubsIssued values allow. SelectedSheetCount and assignOperatives together
 * drive CanOp1 to CanOp3, CanAccept and the operative labels. DoAccept checks mandatory names,
 * creates one sheet per selected count, then broadcasts a close message.
 */
using System;
using System.Collections.Generic;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;

namespace Pegasus.Stocktake
{
  public class VMSheetCreate : ViewModelBase
  {
    /// <summary>
    /// Summaries the new sheets are built from; SetWorksheetID and SetItemIDs append to it, so
    /// repeated calls accumulate items.
    /// </summary>
    List<CSummary> itemsForSheets;

    public List<SimpleLookup> SheetsList { get; private set; }
    public string OperativeName1 { get; set; }
    public string OperativeName2 { get; set; }
    public string OperativeName3 { get; set; }
    /// <summary>
    /// Operative box 1 is enabled once at least one sheet is chosen and operatives are not barred
    /// ("N"); box 2 needs two sheets and box 3 exactly three, and DoAccept casts these boxed values
    /// back to bool.
    /// </summary>
    public object CanOp1
    {
      get { return backingSelectedSheetCount >= 1 && assignOperatives != "N"; }
    }
    public object CanOp2
    {
      get { return backingSelectedSheetCount >= 2 && assignOperatives != "N"; }
    }
    public object CanOp3
    {
      get { return backingSelectedSheetCount == 3 && assignOperatives != "N"; }
    }

    public string WorksheetsText
    {
      get
      {
        return string.Format("_Number Of {0} To Create:", WorksheetsWord());
      }
    }
    /// <summary>
    /// Gives labels such as "Operative _1 (optional):", with the word from SGlobals.Translate and
    /// the qualifier taken from assignOperatives.
    /// </summary>
    public string OperativeText1
    {
      get
      {
        return string.Format("{1} _1 ({0}):", OperativeText(), OperativeWord());
      }
    }
    public string OperativeText2
    {
      get
      {
        return string.Format("{1} _2 ({0}):", OperativeText(), OperativeWord());
      }
    }
    public string OperativeText3
    {
      get
      {
        return string.Format("{1} _3 ({0}):", OperativeText(), OperativeWord());
      }
    }

    public RelayCommand CommandExit { get; private set; }
    public RelayCommand CommandAccept { get; private set; }
    /// <summary>
    /// In design mode nothing here runs, so the commands and itemsForSheets stay null.
    /// </summary>
    public VMSheetCreate()
    {
      if (!IsInDesignMode)
      {
        CommandExit = new RelayCommand(DoExit);
        CommandAccept = new RelayCommand(DoAccept);
        itemsForSheets = new List<CSummary>();
        SWorksheets.LoadWorksheetsForHeader(SGlobals.ActiveHeader);
        OperativeName1 = string.Empty;
        OperativeName2 = string.Empty;
        OperativeName3 = string.Empty;
      }
    }
    /// <summary>
    /// Loads the stock items for the header's company and the header's summaries first, then
    /// appends the summaries for this worksheet's sub and rebuilds the count options.
    /// </summary>
    internal void SetWorksheetID(int worksheetID)
    {
      int headerID = SWorksheets.GetWorksheet(worksheetID).Header;
      Int32 subID = SWorksheets.GetWorksheet(worksheetID).Sub;
      assignOperatives = SHeaders.GetHeader(headerID).AssignOperatives;
      SStockItems.LoadStockItemsForCompany(SHeaders.GetHeader(headerID).CompanyID);
      SSummaries.LoadSummariesForHeader(headerID);
      itemsForSheets.AddRange(SSummaries.GetSummaries(subID));
      DetermineMaxNewSheets();
    }
    /// <summary>
    /// Each comma-separated piece must parse as an int, or int.Parse throws; "12,15" appends
    /// summaries 12 and 15. The operative rule comes from the active header.
    /// </summary>
    internal void SetItemIDs(string commaSeparatedIDs)
    {
      assignOperatives = SHeaders.GetHeader(SGlobals.ActiveHeader).AssignOperatives;
      string[] tmpIDs = commaSeparatedIDs.Split(',');
      foreach (string subID in tmpIDs)
      {
        itemsForSheets.Add(SSummaries.GetSummary(int.Parse(subID)));
      }
      DetermineMaxNewSheets();
    }
    /// <summary>
    /// Counts of open items at 0, 1 and 2 issued sheets, and of items fully allocated or finished;
    /// only DetermineMaxNewSheets sets them.
    /// </summary>
    int used0;
    int used1;
    int used2;
    int used3;
    private void DetermineMaxNewSheets()
    {
      used0 = itemsForSheets.FindAll(x => x.SubsIssued == 0 && !x.FullyAllocatedOrFinished).Count;
      used1 = itemsForSheets.FindAll(x => x.SubsIssued == 1 && !x.FullyAllocatedOrFinished).Count;
      used2 = itemsForSheets.FindAll(x => x.SubsIssued == 2 && !x.FullyAllocatedOrFinished).Count;
      used3 = itemsForSheets.FindAll(x => x.FullyAllocatedOrFinished).Count;

      // Each flag folds in the ones below it, so usedGT1 means some open item has fewer than 2
      // sheets and usedGT2 means fewer than 3. Example: SubsIssued {0, 2} with nothing finished
      // offers 1, 2 and 3 sheets. Option 1 carries no note, while options 2 and 3 carry the
      // not-all-items note because one item is already at 2.
      bool usedGT0 = (used0 > 0);
      bool usedGT1 = used1 > 0 ? true : usedGT0;
      bool usedGT2 = used2 > 0 ? true : usedGT1;
      bool usedGT3 = used3 > 0 ? true : false;
      bool FurtherAllocation = used2 > 0 ? true : usedGT3;
      bool FurtherAllocationMax = used1 > 0 ? true : FurtherAllocation;
      CSimpleLookup lookup = new CSimpleLookup();
      lookup.Reset();
      // This branch runs only when no open item is under 3 sheets. The sole option is then 0 and
      // the count is forced to 0, which disables every operative box and CanAccept; in other cases
      // the count keeps its previous value.
      if (!usedGT2)
      {
        lookup.Add("0", "0", "No " + WorksheetsWord() + " (all items used on 3 sheets)");
        backingSelectedSheetCount = 0;
      }
      if (usedGT2)
      {
        lookup.Add("1", "1", "1 " + WorksheetWord() + (usedGT3 ? " (not all items can be used)" : ""));
      }
      if (usedGT1)
      {
        lookup.Add("2", "2", "2 " + WorksheetsWord() + (FurtherAllocation ? " (not all items can be used)" : ""));
      }
      if (usedGT0)
      {
        lookup.Add("3", "3", "3 " + WorksheetsWord() + (FurtherAllocationMax ? " (not all items can be used)" : ""));
      }
      // Raising SelectedSheetCount and its dependent flags makes the view re-read the count, which
      // may just have been forced to 0.
      SheetsList = lookup.GetLookup();
      RaisePropertyChanged("SheetsList");
      RaisePropertyChanged("CanAccept");
      RaisePropertyChanged("CanOp1");
      RaisePropertyChanged("CanOp2");
      RaisePropertyChanged("CanOp3");
      RaisePropertyChanged("SelectedSheetCount");
      RaisePropertyChanged("OperativeText1");
      RaisePropertyChanged("OperativeText2");
      RaisePropertyChanged("OperativeText3");
    }

    /// <summary>
    /// Operative rule code: "O", "M" or "N"; any other value gives an empty qualifier. It reads as
    /// optional until a Set method takes it from the header.
    /// </summary>
    private string assignOperatives = "O";
    private string OperativeText()
    {
      switch (assignOperatives)
      {
        case "O":
          return "optional";
        case "M":
          return "mandatory";
        case "N":
          return "not allowed";
        default:
          return string.Empty;
      }
    }

    private string OperativeWord()
    {
      return SGlobals.Translate("Operative");
    }

    private string WorksheetWord()
    {
      return SGlobals.Translate("Sheet");
    }
    private string WorksheetsWord()
    {
      return SGlobals.Translate("Sheets");
    }

    private int backingSelectedSheetCount = 1;
    /// <summary>
    /// Parses the text of whatever the bound control supplies, so that text must read as an
    /// integer; null becomes 0.
    /// </summary>
    public object SelectedSheetCount
    {
      get { return backingSelectedSheetCount; }
      set
      {
        backingSelectedSheetCount = int.Parse((value ?? "0").ToString());
        RaisePropertyChanged("CanOp1");
        RaisePropertyChanged("CanOp2");
        RaisePropertyChanged("CanOp3");
      }
    }

    private void DoExit()
    {
      SUtilities.Broadcast(this, "This¬Close");
    }
    public object CanAccept
    {
      get
      {
        return backingSelectedSheetCount != 0;
      }
    }
    private void DoAccept()
    {
      bool proceed = true;
      // With mandatory names, every enabled box must hold non-blank text; otherwise a message is
      // shown and nothing is created or closed.
      if (assignOperatives == "M")
      {
        if (((bool)CanOp1 && OperativeName1.Trim() == string.Empty) ||
            ((bool)CanOp2 && OperativeName2.Trim() == string.Empty) ||
            ((bool)CanOp3 && OperativeName3.Trim() == string.Empty))
        {
          SStandardDialogs.MessageBoxOKOnly(OperativeWord() + " names are mandatory", OperativeWord() + " names are mandatory");
          proceed = false;
        }
      }
      if (proceed)
      {
        // The FullyAllocated filter runs afresh before each sheet, so each CreateSheetFor call
        // sees the items' state at that moment; sheet n takes OperativeName n.
        if (backingSelectedSheetCount >= 1)
        {
          SWorksheets.CreateSheetFor(itemsForSheets.FindAll(x => x.FullyAllocated == false), OperativeName1 ?? string.Empty);
        }
        if (backingSelectedSheetCount >= 2)
        {
          SWorksheets.CreateSheetFor(itemsForSheets.FindAll(x => x.FullyAllocated == false), OperativeName2 ?? string.Empty);
        }
        if (backingSelectedSheetCount >= 3)
        {
          SWorksheets.CreateSheetFor(itemsForSheets.FindAll(x => x.FullyAllocated == false), OperativeName3 ?? string.Empty);
        }
        SUtilities.Broadcast(this, "This¬Close");
      }
    }
    public string FormTitle { get {
        return IsInDesignMode ? "Create Sheets" : "Create " + SGlobals.Translate("Sheets");
      }
    }
  }
}
