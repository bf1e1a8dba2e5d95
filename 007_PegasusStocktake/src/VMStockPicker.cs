/*
 * Backs a stock item picker in which ItemList is the subset of SOpera.StockItems inside the
 * warehouse, bin, category and stock reference ranges and the due setting, and each item's
 * GridSelect holds its tick. SetOperaDetails prepares a fresh pick and ReuseOperaDetails brings
 * back the last accepted one. Both refill the filter lists, reset each range to its full span and
 * rebuild ItemList. Any later range or due change refilters through FillMainList. Accepting saves
 * the ticks into LastGridSelect and closes; exiting or closing the window clears the ticks unless
 * the user chooses to stay.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Windows;

namespace Pegasus.Stocktake
{
  public class VMStockPicker : ViewModelBase
  {
    /// <summary>
    /// Holds FillMainList back while FillFilterCombos sets the first ranges, so ItemList is first
    /// built once every range is in place. It is cleared just before the stock reference range is
    /// set and is never set back to true.
    /// </summary>
    private bool isLoading = true;
    /// <summary>
    /// Set by DoAccept so the window-close handler skips the cancel prompt and keeps the ticks;
    /// cleared whenever the picker is set up for a stocktake.
    /// </summary>
    private bool isAccepting = false;
    /// <summary>
    /// Null until the first FillMainList after loading ends.
    /// </summary>
    public List<COperaStockItem> ItemList { get; private set; }
    public List<SimpleLookup> WarehouseList { get; private set; }
    public List<SimpleLookup> LocationList { get; private set; }
    public List<SimpleLookup> CategoryList { get; private set; }
    public List<SimpleLookup> StockRefList { get; private set; }
    public List<SimpleLookup> DueOnlyList { get; private set; }
    /// <summary>
    /// Boxed Visibility and a height string for the category filter row; both are set to hidden and
    /// "0" when SOpera reports categories are not in use.
    /// </summary>
    public object CategoryVisible { get; private set; }
    public string CategoryHeight { get; private set; }


    public VMStockPicker()
    {
      if (!IsInDesignMode)
      {
        CategoryVisible = Visibility.Visible;
        CategoryHeight = "32";

        CommandExit = new RelayCommand(DoExit);
        CommandSelectAll = new RelayCommand(DoSelectAll);
        CommandSelectNone = new RelayCommand(DoSelectNone);
        CommandAccept = new RelayCommand(DoAccept);
        CommandWarehouseAll = new RelayCommand(DoWarehouseAll);
        CommandLocationAll = new RelayCommand(DoLocationAll);
        CommandCategoryAll = new RelayCommand(DoCategoryAll);
        CommandStockRefAll = new RelayCommand(DoStockRefAll);
      }
      else
      {
        CategoryHeight = "32";
      }
    }

    /// <summary>
    /// details must have at least three characters and its first two must parse as an int, or this
    /// throws. Clearing isAccepting makes a later window close prompt again.
    /// </summary>
    internal void SetOperaDetails(string details)
    {
      isAccepting = false;
      int stocktakeType = int.Parse(details[0].ToString() + details[1].ToString());
      string idd = details[2].ToString();
      if (!SOpera.CategoriesInUse)
      {
        CategoryVisible = Visibility.Hidden;
        CategoryHeight = "0";
        RaisePropertyChanged("CategoryVisible");
        RaisePropertyChanged("CategoryHeight");
      }
      FillFilterCombos();
      // With no due items, the default "Due items only" would leave the grid empty, so the setting
      // switches to due and undue; the int 0 is stored as "0" through ToString.
      if (!SOpera.StockItems.Exists(x => x.Due == true))
      {
        SelectedDueOnly = 0;
        RaisePropertyChanged("SelectedDueOnly");
      }
      FillMainList();
    }

    public string BinText
    {
      get
      {
        return IsInDesignMode ? "B_in:" : SGlobals.Translate("B_in") + ":";
      }
    }

    public string BinGridText
    {
      get
      {
        return IsInDesignMode ? "Bin" : SGlobals.Translate("Bin");
      }
    }

    /// <summary>
    /// Refills the filters and grid and restores the last accepted selection to the ticks.
    /// </summary>
    internal void ReuseOperaDetails()
    {
      isAccepting = false;
      FillFilterCombos();
      FillMainList();
      // Only items that pass the reset ranges and the current due setting get their saved tick
      // back; other items keep whatever tick they had.
      foreach (COperaStockItem stockItem in ItemList)
      {
        stockItem.GridSelect = stockItem.LastGridSelect;
      }
      RaisePropertyChanged("CanAccept");
    }

    /// <summary>
    /// Builds each filter list from the distinct values in SOpera.StockItems, so only values that
    /// are present can be chosen. The four All calls then span each range from the list's first key
    /// to its last. On the first run isLoading is still true for the first three of them, so only
    /// DoStockRefAll rebuilds ItemList. On later runs isLoading is already false and every step
    /// refilters.
    /// </summary>
    private void FillFilterCombos()
    {
      CSimpleLookup lookup = new CSimpleLookup();
      lookup.Add("1", "a", "Due items only");
      lookup.Add("0", "b", "Due and undue items");
      DueOnlyList = lookup.GetLookup();
      RaisePropertyChanged("DueOnlyList");
      RaisePropertyChanged("SelectedDueOnly");
      lookup.Reset();
      lookup.AddRange(SOpera.StockItems.Select(x => x.WarehouseRef).Distinct().Select(x => new SimpleLookup(x, x, x, SOpera.WarehouseDesc(x), 100)).ToList());
      WarehouseList = lookup.GetLookup();
      RaisePropertyChanged("WarehouseList");
      lookup.Reset();
      lookup.AddRange(SOpera.StockItems.Select(x => x.Bin).Distinct().Select(x => new SimpleLookup(x, x, x, "", 200)).ToList());
      LocationList = lookup.GetLookup();
      RaisePropertyChanged("LocationList");
      lookup.Reset();
      lookup.AddRange(SOpera.StockItems.Select(x => x.Category).Distinct().Select(x => new SimpleLookup(x, x, x, SOpera.CategoryDesc(x), 100)).ToList());
      CategoryList = lookup.GetLookup();
      RaisePropertyChanged("CategoryList");
      lookup.Reset();
      lookup.AddRange(SOpera.StockItems.Select(x => x.StockRef).Distinct().Select(x => new SimpleLookup(x, x, x, SOpera.StockItemDesc(x), 100)).ToList());
      StockRefList = lookup.GetLookup();
      RaisePropertyChanged("StockRefList");
      DoWarehouseAll();
      DoLocationAll();
      DoCategoryAll();
      isLoading = false;
      DoStockRefAll();
    }

    /// <summary>
    /// Returns early while isLoading; otherwise it replaces ItemList with a new filtered list each
    /// time.
    /// </summary>
    private void FillMainList()
    {
      if (!isLoading)
      {
        ItemList = SOpera.StockItems.FindAll(x => IncludeItem(x));
        RaisePropertyChanged("ItemList");
        RaisePropertyChanged("CanAccept");
      }
    }
    /// <summary>
    /// Every range is inclusive at both ends and uses string.CompareTo, which is culture-aware
    /// rather than ordinal. Example: a warehouse range "A" to "C" keeps "B" and drops "D". An empty
    /// low bound passes every value, and the twelve-Z high bound used for empty or null picks
    /// passes values that sort at or below it. An item passes the due test when it is due or the
    /// setting is "0".
    /// </summary>
    private bool IncludeItem(COperaStockItem item)
    {
      return (item.WarehouseRef.CompareTo(backingSelectedWarehouseLow) >= 0 &&
             item.WarehouseRef.CompareTo(backingSelectedWarehouseHigh) <= 0 &&
             item.Bin.CompareTo(backingSelectedLocationLow) >= 0 &&
             item.Bin.CompareTo(backingSelectedLocationHigh) <= 0 &&
             item.Category.CompareTo(backingSelectedCategoryLow) >= 0 &&
             item.Category.CompareTo(backingSelectedCategoryHigh) <= 0 &&
             item.StockRef.CompareTo(backingSelectedStockRefLow) >= 0 &&
             item.StockRef.CompareTo(backingSelectedStockRefHigh) <= 0 &&
             (item.Due || backingSelectedDueOnly == "0"));
    }
    private string backingSelectedWarehouseLow = string.Empty;
    /// <summary>
    /// Each range setter maps null to its open default (empty for low, twelve Z's for high) and
    /// refilters, but raises no change for its own name; code that sets it raises that itself, as
    /// the All methods do.
    /// </summary>
    public object SelectedWarehouseLow
    {
      get { return backingSelectedWarehouseLow; }
      set
      {
        backingSelectedWarehouseLow = value == null ? string.Empty : value.ToString();
        FillMainList();
      }
    }
    private string backingSelectedWarehouseHigh = "ZZZZZZZZZZZZ";
    public object SelectedWarehouseHigh
    {
      get { return backingSelectedWarehouseHigh; }
      set
      {
        backingSelectedWarehouseHigh = value == null ? "ZZZZZZZZZZZZ" : value.ToString();
        FillMainList();
      }
    }
    private string backingSelectedLocationLow = string.Empty;
    public object SelectedLocationLow
    {
      get { return backingSelectedLocationLow; }
      set
      {
        backingSelectedLocationLow = value == null ? string.Empty : value.ToString();
        FillMainList();
      }
    }
    private string backingSelectedLocationHigh = "ZZZZZZZZZZZZ";
    public object SelectedLocationHigh
    {
      get { return backingSelectedLocationHigh; }
      set
      {
        backingSelectedLocationHigh = value == null ? "ZZZZZZZZZZZZ" : value.ToString();
        FillMainList();
      }
    }
    private string backingSelectedCategoryLow = string.Empty;
    public object SelectedCategoryLow
    {
      get { return backingSelectedCategoryLow; }
      set
      {
        backingSelectedCategoryLow = value == null ? string.Empty : value.ToString();
        FillMainList();
      }
    }
    private string backingSelectedCategoryHigh = "ZZZZZZZZZZZZ";
    public object SelectedCategoryHigh
    {
      get { return backingSelectedCategoryHigh; }
      set
      {
        backingSelectedCategoryHigh = value == null ? "ZZZZZZZZZZZZ" : value.ToString();
        FillMainList();
      }
    }
    private string backingSelectedStockRefLow = string.Empty;
    public object SelectedStockRefLow
    {
      get { return backingSelectedStockRefLow; }
      set
      {
        backingSelectedStockRefLow = value == null ? string.Empty : value.ToString();
        FillMainList();
      }
    }
    private string backingSelectedStockRefHigh = "ZZZZZZZZZZZZ";
    public object SelectedStockRefHigh
    {
      get { return backingSelectedStockRefHigh; }
      set
      {
        backingSelectedStockRefHigh = value == null ? "ZZZZZZZZZZZZ" : value.ToString();
        FillMainList();
      }
    }
    /// <summary>
    /// Starts at "1", due items only, and null falls back to it.
    /// </summary>
    private string backingSelectedDueOnly = "1";
    public object SelectedDueOnly
    {
      get { return backingSelectedDueOnly; }
      set
      {
        backingSelectedDueOnly = value == null ? "1" : value.ToString();
        FillMainList();
      }
    }

    /// <summary>
    /// Runs as the window closes; after DoAccept the close goes through untouched. Otherwise, if
    /// anything is ticked, an OK answer to the prompt sets e.Cancel and the window stays open with
    /// its ticks. Any other answer, or no ticks at all, lets it close with each item in ItemList
    /// unticked.
    /// </summary>
    public void WindowCloseButton(CancelEventArgs e)
    {
      if (!isAccepting)
      {
        if ((bool)CanAccept)
        {
          if (SStandardDialogs.MessageBoxYesNo("Confirmation required", "Closing this window will cancel the creation of the stocktake." + "\n\n" +
            "Click Yes to cancel the stocktake creation.", System.Windows.MessageBoxButton.OKCancel)
             == System.Windows.MessageBoxResult.OK)
          {
            e.Cancel = true;
          }
        }

        if (!e.Cancel)
        {
          foreach (COperaStockItem stockItem in ItemList)
          {
            stockItem.GridSelect = false;
          }
        }
      }
    }


    public RelayCommand CommandExit { get; private set; }
    /// <summary>
    /// Uses the same prompt as WindowCloseButton: OK keeps the window open; otherwise the listed
    /// ticks are cleared and a close message is broadcast.
    /// </summary>
    private void DoExit()
    {
      bool closing = true;
      if ((bool)CanAccept)
      {
        if (SStandardDialogs.MessageBoxYesNo("Confirmation required", "Closing this window will cancel the creation of the stocktake." + "\n\n" +
          "Click Yes to cancel the stocktake creation.", System.Windows.MessageBoxButton.OKCancel)
           == System.Windows.MessageBoxResult.OK)
        {
          closing = false;
        }
      }
      if (closing)
      {
        foreach (COperaStockItem stockItem in ItemList)
        {
          stockItem.GridSelect = false;
        }
        SUtilities.Broadcast(this, "This¬Close");
      }
    }

    public RelayCommand CommandSelectAll { get; private set; }
    /// <summary>
    /// Ticks only the items the filters currently show. ItemList is then swapped for an empty list
    /// and rebuilt by FillMainList, which raises ItemList and CanAccept so the grid and accept
    /// state pick up the new ticks.
    /// </summary>
    private void DoSelectAll()
    {
      foreach (COperaStockItem stockItem in ItemList)
      {
        stockItem.GridSelect = true;
      }
      ItemList = new List<COperaStockItem>();
      FillMainList();
    }

    public RelayCommand CommandSelectNone { get; private set; }
    /// <summary>
    /// Mirrors DoSelectAll; items hidden by the filters keep their ticks.
    /// </summary>
    private void DoSelectNone()
    {
      foreach (COperaStockItem stockItem in ItemList)
      {
        stockItem.GridSelect = false;
      }
      ItemList = new List<COperaStockItem>();
      FillMainList();
    }

    /// <summary>
    /// True only when some listed item is ticked, so ticked items hidden by the filters do not
    /// count. The value is boxed for binding and cast back to bool by its callers.
    /// </summary>
    public object CanAccept
    {
      get
      {
        return ItemList != null && ItemList.Exists(x => x.GridSelect == true);
      }
    }

    public RelayCommand CommandAccept { get; private set; }
    /// <summary>
    /// Copies each listed item's tick into LastGridSelect, the copy that ReuseOperaDetails
    /// restores, before flagging the accept and broadcasting the close.
    /// </summary>
    private void DoAccept()
    {
      foreach (COperaStockItem stockItem in ItemList)
      {
        stockItem.LastGridSelect = stockItem.GridSelect;
      }
      isAccepting = true;
      SUtilities.Broadcast(this, "This¬Close");
    }

    public RelayCommand CommandWarehouseAll { get; private set; }
    /// <summary>
    /// An empty list falls back to the open defaults. Because the setters do not raise their own
    /// names, the raises here update the combos; FillMainList then runs a third time after the two
    /// setter calls.
    /// </summary>
    private void DoWarehouseAll()
    {
      SelectedWarehouseLow = WarehouseList.Count > 0 ? WarehouseList.First().ValueKey : string.Empty;
      SelectedWarehouseHigh = WarehouseList.Count > 0 ? WarehouseList.Last().ValueKey : "ZZZZZZZZZZZZ";
      RaisePropertyChanged("SelectedWarehouseLow");
      RaisePropertyChanged("SelectedWarehouseHigh");
      FillMainList();
    }
    public RelayCommand CommandLocationAll { get; private set; }
    private void DoLocationAll()
    {
      SelectedLocationLow = LocationList.Count > 0 ? LocationList.First().ValueKey : string.Empty;
      SelectedLocationHigh = LocationList.Count > 0 ? LocationList.Last().ValueKey : "ZZZZZZZZZZZZ";
      RaisePropertyChanged("SelectedLocationLow");
      RaisePropertyChanged("SelectedLocationHigh");
      FillMainList();
    }
    public RelayCommand CommandCategoryAll { get; private set; }
    private void DoCategoryAll()
    {
      SelectedCategoryLow = CategoryList.Count > 0 ? CategoryList.First().ValueKey : string.Empty;
      SelectedCategoryHigh = CategoryList.Count > 0 ? CategoryList.Last().ValueKey : "ZZZZZZZZZZZZ";
      RaisePropertyChanged("SelectedCategoryLow");
      RaisePropertyChanged("SelectedCategoryHigh");
      FillMainList();
    }
    public RelayCommand CommandStockRefAll { get; private set; }
    private void DoStockRefAll()
    {
      SelectedStockRefLow = StockRefList.Count > 0 ? StockRefList.First().ValueKey : string.Empty;
      SelectedStockRefHigh = StockRefList.Count > 0 ? StockRefList.Last().ValueKey : "ZZZZZZZZZZZZ";
      RaisePropertyChanged("SelectedStockRefLow");
      RaisePropertyChanged("SelectedStockRefHigh");
      FillMainList();
    }

    /// <summary>
    /// Raises CanAccept so the accept state reflects a tick changed in the grid.
    /// </summary>
    internal void CheckedChanged()
    {
      RaisePropertyChanged("CanAccept");
    }
  }
}
