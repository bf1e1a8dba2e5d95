/*
 * Builds one row for resolving a stocktake discrepancy, either for a whole stock line (from a
 * CSummary) or for a single batch or serial number within it (from a CSummary plus a traceable
 * ID). Each constructor converts the expected quantity and up to three counts into CQty values,
 * decides which counts may be picked, and loads each pickable count's observations, labelled with
 * its number and, when known, the operative's name. Both constructors then call Recalc, which
 * derives an automatic choice from agreeing counts, flags differing values with "D", and sets WPF
 * Visibility values for the count and comment cells.
 */
using System.Windows;

namespace Pegasus.Stocktake
{
  public class CResolve
  {
    public int ID { get; private set; }
    public int? TraceableID { get; private set; }
    public string Warehouse { get; private set; }
    public string StockRef { get; private set; }
    public string StockDesc { get; private set; }
    public CQty Expected { get; private set; }
    public CQty Counted1 { get; private set; }
    public CQty Counted2 { get; private set; }
    public CQty Counted3 { get; private set; }
    /// <summary>
    /// Public setter so the user can pick a quantity; Changed compares it against OriginalChosen,
    /// which is built separately from the same stored value.
    /// </summary>
    public CQty Chosen { get; set; }
    public CQty OriginalChosen { get; private set; }
    /// <summary>
    /// Set by Recalc to a copy of the count that another count matches, or left null when no two
    /// counts agree.
    /// </summary>
    public CQty AutoChoice { get; private set; } = null;
    public string StatusExpected { get; private set; }
    public string StatusCounted1 { get; private set; }
    public string StatusCounted2 { get; private set; }
    public string StatusCounted3 { get; private set; }
    public string Comment1 { get; private set; }
    public string Comment2 { get; private set; }
    public string Comment3 { get; private set; }
    public byte LastReturned { get; private set; }
    public object VisibleCounted1 { get; private set; }
    public object VisibleCounted2 { get; private set; }
    public object VisibleCounted3 { get; private set; }
    public object VisibleComment1 { get; private set; }
    public object VisibleComment2 { get; private set; }
    public object VisibleComment3 { get; private set; }
    public object CanPick1 { get; private set; }
    public object CanPick2 { get; private set; }
    public object CanPick3 { get; private set; }
    public bool IsSerialItem { get; private set; }

    public string Height1
    {
      get
      {
        // "*" when the observation has text, "0" otherwise; Height2 and Height3 do the same for
        // comments 2 and 3.
        if (this.Comment1 != string.Empty)
          return "*";
        else
          return "0";
      }
    }
    public string Height2
    {
      get
      {
        if (this.Comment2 != string.Empty)
          return "*";
        else
          return "0";
      }
    }
    public string Height3
    {
      get
      {
        if (this.Comment3 != string.Empty)
          return "*";
        else
          return "0";
      }
    }

    public bool Changed
    {
      // Compares raw quantities, so changing Chosen to a new CQty with the same raw value still
      // counts as unchanged.
      get { return this.Chosen.QtyRaw != this.OriginalChosen.QtyRaw; }
    }

    public CResolve(CSummary summary)
    {
      this.ID = summary.ID;
      this.StockRef = summary.StockRef;
      this.Warehouse = summary.Warehouse;
      this.StockDesc = SStockItems.GetStockDescriptionFromRef(this.StockRef);

      this.Expected = new CQty((double)summary.Existing, summary.Factor, summary.DPs);
      this.Counted1 = new CQty((double?)summary.Counted1, summary.Factor, summary.DPs);
      this.Counted2 = new CQty((double?)summary.Counted2, summary.Factor, summary.DPs);
      this.Counted3 = new CQty((double?)summary.Counted3, summary.Factor, summary.DPs);
      this.Chosen = new CQty((double?)summary.ChosenCount, summary.Factor, summary.DPs);
      this.OriginalChosen = new CQty((double?)summary.ChosenCount, summary.Factor, summary.DPs);
      // A count is pickable only if it exists and either splitting packs is allowed, there is no
      // pack factor, or the count is a whole number of packs, e.g. Factor 12 with 24 gives 24 % 12
      // = 0 and is pickable, while 30 leaves 6 and is not. Testing Factor == 0 before the modulo
      // keeps a zero factor from being used as a divisor.
      this.CanPick1 = this.Counted1.QtyRaw.HasValue && (summary.FactorSplit || summary.Factor == 0 || (long)summary.Counted1.Value % summary.Factor == 0);
      this.CanPick2 = this.Counted2.QtyRaw.HasValue && (summary.FactorSplit || summary.Factor == 0 || (long)summary.Counted2.Value % summary.Factor == 0);
      this.CanPick3 = this.Counted3.QtyRaw.HasValue && (summary.FactorSplit || summary.Factor == 0 || (long)summary.Counted3.Value % summary.Factor == 0);
      // Observations are looked up only for pickable counts, matching the detail row whose SubID
      // is that count's sub ID; counts that cannot be picked get an empty comment.
      this.Comment1 = (bool)this.CanPick1 ? SDetails.GetDetailsOnSummary(this.ID).Find(x => x.SubID == summary.SubID1 && summary.SubID1.HasValue).Observations : string.Empty;
      this.Comment2 = (bool)this.CanPick2 ? SDetails.GetDetailsOnSummary(this.ID).Find(x => x.SubID == summary.SubID2 && summary.SubID2.HasValue).Observations : string.Empty;
      this.Comment3 = (bool)this.CanPick3 ? SDetails.GetDetailsOnSummary(this.ID).Find(x => x.SubID == summary.SubID3 && summary.SubID3.HasValue).Observations : string.Empty;
      // A non-empty comment gets a numbered prefix, with the operative's name in brackets when one
      // is recorded; an empty comment stays empty so Recalc can collapse its row.
      if (summary.Operative1 == string.Empty)
        this.Comment1 = this.Comment1 != string.Empty ? "Observations 1: " + this.Comment1 : string.Empty;
      else
        this.Comment1 = this.Comment1 != string.Empty ? "Observations 1 (" + summary.Operative1 + "): " + this.Comment1 : string.Empty;
      if (summary.Operative2 == string.Empty)
        this.Comment2 = this.Comment2 != string.Empty ? "Observations 2: " + this.Comment2 : string.Empty;
      else
        this.Comment2 = this.Comment2 != string.Empty ? "Observations 2 (" + summary.Operative2 + "): " + this.Comment2 : string.Empty;
      if (summary.Operative3 == string.Empty)
        this.Comment3 = this.Comment3 != string.Empty ? "Observations 3: " + this.Comment3 : string.Empty;
      else
        this.Comment3 = this.Comment3 != string.Empty ? "Observations 3 (" + summary.Operative3 + "): " + this.Comment3 : string.Empty;
      // Recalc runs once the comments are set, as it hides the empty comment rows.
      this.Recalc();
      // Summary-level rows are never marked as serial items; only the traceable constructor can
      // set this.
      this.IsSerialItem = false;
    }
    /// <summary>
    /// Builds the row for one batch or serial number: expected and chosen quantities come from that
    /// traceable entry, and counts come from the detail rows tagged with its ID.
    /// </summary>
    public CResolve(CSummary summary, int traceable)
    {
      this.ID = summary.ID;
      this.TraceableID = traceable;
      CBatchSerial barcode = summary.TraceableNumbers.Find(x => x.ID == this.TraceableID);
      this.StockRef = summary.StockRef;
      this.Warehouse = summary.Warehouse;
      // The batch and serial text is appended to the description; when both are empty,
      // "(unassigned)" is added instead.
      this.StockDesc = SStockItems.GetStockDescriptionFromRef(this.StockRef) + " " + barcode.Batch + barcode.SerialNo;
      if (barcode.Batch + barcode.SerialNo == string.Empty)
        this.StockDesc += "(unassigned)";

      this.Expected = new CQty((double)barcode.Existing, summary.Factor, summary.DPs);
      // Restricting the details to this traceable ID means the count lookups below only see counts
      // made against this batch or serial.
      var details = SDetails.GetDetailsOnSummary(summary.ID).FindAll(x => x.TraceablelID == this.TraceableID);
      // Each count stays null when no detail row for that sub count exists, which leaves its CQty
      // empty and its cell hidden by Recalc.
      decimal? c1 = null;
      if (details.Exists(x => x.SubID == summary.SubID1))
        c1 = details.Find(x => x.SubID == summary.SubID1).Counted;
      decimal? c2 = null;
      if (details.Exists(x => x.SubID == summary.SubID2))
        c2 = details.Find(x => x.SubID == summary.SubID2).Counted;
      decimal? c3 = null;
      if (details.Exists(x => x.SubID == summary.SubID3))
        c3 = details.Find(x => x.SubID == summary.SubID3).Counted;
      this.Counted1 = new CQty((double?)c1, summary.Factor, summary.DPs);
      this.Counted2 = new CQty((double?)c2, summary.Factor, summary.DPs);
      this.Counted3 = new CQty((double?)c3, summary.Factor, summary.DPs);
      this.Chosen = new CQty((double?)barcode.Chosen, summary.Factor, summary.DPs);
      this.OriginalChosen = new CQty((double?)barcode.Chosen, summary.Factor, summary.DPs);
      // Same pickability rule as in the summary constructor.
      this.CanPick1 = this.Counted1.QtyRaw.HasValue && (summary.FactorSplit || summary.Factor == 0 || (long)summary.Counted1.Value % summary.Factor == 0);
      this.CanPick2 = this.Counted2.QtyRaw.HasValue && (summary.FactorSplit || summary.Factor == 0 || (long)summary.Counted2.Value % summary.Factor == 0);
      this.CanPick3 = this.Counted3.QtyRaw.HasValue && (summary.FactorSplit || summary.Factor == 0 || (long)summary.Counted3.Value % summary.Factor == 0);
      this.Comment1 = (bool)this.CanPick1 ? SDetails.GetDetailsOnSummary(this.ID).Find(x => x.SubID == summary.SubID1 && x.TraceablelID == this.TraceableID).Observations : string.Empty;
      this.Comment2 = (bool)this.CanPick2 ? SDetails.GetDetailsOnSummary(this.ID).Find(x => x.SubID == summary.SubID2 && x.TraceablelID == this.TraceableID).Observations : string.Empty;
      this.Comment3 = (bool)this.CanPick3 ? SDetails.GetDetailsOnSummary(this.ID).Find(x => x.SubID == summary.SubID3 && x.TraceablelID == this.TraceableID).Observations : string.Empty;

      // The operative comes from this traceable's detail row for each sub count rather than from
      // the summary; it stays empty when the sub ID is null or no such row exists, giving the
      // shorter "Observations n: " prefix.
      string operative = string.Empty;
      if (summary.SubID1 != null)
        if (details.Exists(x => x.SubID == summary.SubID1))
          operative = details.Find(x => x.SubID == summary.SubID1).Operative;
      if (operative == string.Empty)
        this.Comment1 = this.Comment1 != string.Empty ? "Observations 1: " + this.Comment1 : string.Empty;
      else
        this.Comment1 = this.Comment1 != string.Empty ? "Observations 1 (" + operative + "): " + this.Comment1 : string.Empty;

      operative = string.Empty;
      if (summary.SubID2 != null)
        if (details.Exists(x => x.SubID == summary.SubID2))
          operative = details.Find(x => x.SubID == summary.SubID2).Operative;
      if (operative == string.Empty)
        this.Comment2 = this.Comment2 != string.Empty ? "Observations 2: " + this.Comment2 : string.Empty;
      else
        this.Comment2 = this.Comment2 != string.Empty ? "Observations 2 (" + operative + "): " + this.Comment2 : string.Empty;

      operative = string.Empty;
      if (summary.SubID3 != null)
        if (details.Exists(x => x.SubID == summary.SubID3))
          operative = details.Find(x => x.SubID == summary.SubID3).Operative;
      if (operative == string.Empty)
        this.Comment3 = this.Comment3 != string.Empty ? "Observations 3: " + this.Comment3 : string.Empty;
      else
        this.Comment3 = this.Comment3 != string.Empty ? "Observations 3 (" + operative + "): " + this.Comment3 : string.Empty;
      // As in the first constructor, Recalc runs after the comments are labelled so empty ones are
      // collapsed.
      this.Recalc();

      // Only a traceable type of "S" with an actual serial number counts as a serial item; an
      // unassigned entry does not.
      this.IsSerialItem = summary.TraceableType == "S" && barcode.SerialNo != string.Empty;
    }

    /// <summary>
    /// Public so it can be run again after counts change; AutoChoice is reset to null first, so a
    /// stale choice never survives a recalculation.
    /// </summary>
    public void Recalc()
    {
      // A missing count never agrees with anything, so two absent counts don't produce an
      // automatic choice.
      bool counts1And2Agree = this.Counted1.QtyRaw != null && this.Counted1.QtyRaw == this.Counted2.QtyRaw;
      bool counts1And3Agree = this.Counted1.QtyRaw != null && this.Counted1.QtyRaw == this.Counted3.QtyRaw;
      bool counts2And3Agree = this.Counted2.QtyRaw != null && this.Counted2.QtyRaw == this.Counted3.QtyRaw;

      this.AutoChoice = null;
      if (counts1And2Agree || counts1And3Agree)
        this.AutoChoice = new CQty(this.Counted1.QtyRaw, this.Counted1.Factor, this.Counted1.DPs);
      // Checked last, so when only counts 2 and 3 agree their value wins, e.g. counts 5, 7, 7 give
      // AutoChoice 7. If count 1 agrees with either of the others as well, all three are equal and
      // the result is the same.
      if (counts2And3Agree)
        this.AutoChoice = new CQty(this.Counted2.QtyRaw, this.Counted2.Factor, this.Counted2.DPs);

      // "D" marks a value that differs from the automatic choice; with no choice at all every
      // value is marked. For 5, 7, 7 with Expected 6, Expected and Counted1 get "D" and Counted2
      // and Counted3 are blank.
      this.StatusExpected = this.AutoChoice == null || this.AutoChoice.QtyRaw != this.Expected.QtyRaw ? "D" : string.Empty;
      this.StatusCounted1 = this.AutoChoice == null || this.AutoChoice.QtyRaw != this.Counted1.QtyRaw ? "D" : string.Empty;
      this.StatusCounted2 = this.AutoChoice == null || this.AutoChoice.QtyRaw != this.Counted2.QtyRaw ? "D" : string.Empty;
      this.StatusCounted3 = this.AutoChoice == null || this.AutoChoice.QtyRaw != this.Counted3.QtyRaw ? "D" : string.Empty;

      // Absent counts are Hidden, so they keep their layout space, while empty comments below are
      // Collapsed and take up none.
      this.VisibleCounted1 = this.BoolToVisibility(this.Counted1.QtyRaw.HasValue);
      this.VisibleCounted2 = this.BoolToVisibility(this.Counted2.QtyRaw.HasValue);
      this.VisibleCounted3 = this.BoolToVisibility(this.Counted3.QtyRaw.HasValue);
      this.VisibleComment1 = this.BoolToCollapsable(this.Comment1 != string.Empty);
      this.VisibleComment2 = this.BoolToCollapsable(this.Comment2 != string.Empty);
      this.VisibleComment3 = this.BoolToCollapsable(this.Comment3 != string.Empty);
    }

    private object BoolToVisibility(bool visible)
    {
      return visible ? Visibility.Visible : Visibility.Hidden;
    }
    private object BoolToCollapsable(bool visible)
    {
      return visible ? Visibility.Visible : Visibility.Collapsed;
    }
  }
}
