/*
 * Holds the outgoing links of a dashboard item, one LinkOut per grid column or a single one for a
 * chart. It builds them from a DashboardItem or parses text where entries are separated by ';' and
 * fields by ','. Details writes them back in that form. DashboardItem.Update(LinkOutDetails)
 * consumes the list by position, so entry order must match the grid's column order.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections.Generic;
  using System.Text;

  /// <see cref = "System.Collections.Generic.List{LinkOut}" />
  public class LinkOutDetails : List<LinkOut> {
    const char ItemSeparator = ';', FieldSeparator = ',';
    /// <summary>
    /// Produces ",label,type,target,p1,p2,p3" with a leading comma, so LinkOut reads the comma as
    /// its separator.
    /// </summary>
    string GetLinkOutDetails(GridItem GridItem, int Index) {
      return string.Format("{0}{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}", FieldSeparator,
                                            GridItem.Label,
                                            GridItem.LinkType,
                                            LinkTarget(GridItem),
                                            GridItem.LinkItemParam1Field.Proper(),
                                            GridItem.LinkItemParam2Field.Proper(),
                                            GridItem.LinkItemParam3Field.Proper());
    }
    /// <summary>
    /// Chart links use the fixed label "Chart" in the column position.
    /// </summary>
    string GetLinkOutDetails(ItemChart ItemChart) {
      return string.Format("{0}{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}", FieldSeparator,
                                            "Chart",
                                            ItemChart.LinkType,
                                            LinkTarget(ItemChart),
                                            ItemChart.LinkItemParam1Field.Proper(),
                                            ItemChart.LinkItemParam2Field.Proper(),
                                            ItemChart.LinkItemParam3Field.Proper());
    }
    /// <summary>
    /// Returns the trimmed entry at Item, or null past the last one, which ends the parsing loop.
    /// </summary>
    string ItemDetails(string Details, int Item) {
      string[] ItemList = Details.Split(ItemSeparator);
      return ItemList.GetUpperBound(0) < Item ? null : ItemList[Item].Trim();
    }
    /// <summary>
    /// Picks the target field matching LinkType; any other type gives "", so the target position
    /// stays empty.
    /// </summary>
    string LinkTarget(GridItem GridItem) {
      switch(GridItem.LinkType) {
        case "dashboard":
                            return GridItem.LinkDashboardId;
        case "item":
                            return GridItem.LinkItemId;
        case "url":
                            return GridItem.LinkUrl;
        default:
                            return "";
      }
    }
    string LinkTarget(ItemChart ItemChart) {
      switch(ItemChart.LinkType) {
        case "dashboard":
                            return ItemChart.LinkDashboardId;
        case "item":
                            return ItemChart.LinkItemId;
        case "url":
                            return ItemChart.LinkUrl;
        default:
                            return "";
      }
    }
    string Parameter(string Details, int Parameter) {
      string[] ParamList = Details.Substring(1).Split(Details[0]);
      return ParamList.GetUpperBound(0) < Parameter ? "" : ParamList[Parameter].Trim();
    }
    public LinkOutDetails(DashboardItem DashboardItem) {
      // Grid items yield one entry per column in column order. Every other Type is treated as a
      // chart, so Chart must be set.
      if(DashboardItem.Type == "Grid")
        for(int Index = 0; Index < DashboardItem.Grid.Count; ++Index) Add(new LinkOut(GetLinkOutDetails(DashboardItem.Grid[Index], Index + 1)));
      else
        Add(new LinkOut(GetLinkOutDetails(DashboardItem.Chart)));
    }
    public LinkOutDetails(string Details) {
      int Index = 0;
      string Item;
      while ((Item = ItemDetails(Details, Index++)) != null) Add(new LinkOut(FieldSeparator + Item));
    }
    public string Details() {
      StringBuilder Details = new StringBuilder("");
      
      foreach(LinkOut Item in this) {
        // The separator goes only between entries, so the result has no leading or trailing ';'.
        Details.Append(Details.Length == 0 ? "" : ItemSeparator.ToString());
        Details.Append(Item.Details());
      }
      
      return Details.ToString();
    }
  }
}
