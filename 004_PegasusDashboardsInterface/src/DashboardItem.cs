/*
 * Describes one dashboard item (a grid or a chart, with its data source, filters and links) as an
 * XML-serializable record. Clone makes a deep copy by serializing to XML and reading it back, and
 * CloneItem(Details) builds on that to produce a renamed copy with fresh filter Ids. The Update
 * overloads apply parsed details: DashboardItemDetails for identity text, LinkInDetails for
 * server-side filters, and LinkOutDetails for link targets on grid columns or on the chart.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections;
  using System.IO;
  using System.Xml.Serialization;

  [Serializable]
  public class DashboardItem : ICloneable {
    public string      Id,
                       Group,
                       UserAccessLevel,
                       DataSourceId,
                       Type,
                       Derivation = "",
                       Title = "",
                       Description = "";
    public DataSource  DataSource;
    public Filters     Filters;
    public ServerSideFilters ServerSideFilters;
    public ItemChart   Chart;
    public Grid        Grid;
    public GridInfo    GridInfo;
    public string      ShowSettings,
                       AllowDataExport;
    /// <summary>
    /// Copies the link at Index onto one grid column. The three target fields are cleared first so
    /// only the one matching the type keeps a value; an unknown type leaves all three null.
    /// </summary>
    void Update(LinkOutDetails Details, GridItem GridItem, int Index) {
      GridItem.LinkType = Details[Index].Type;
      GridItem.LinkDashboardId = GridItem.LinkItemId = GridItem.LinkUrl = null;
      
      switch(Details[Index].Type) {
        case "dashboard": GridItem.LinkDashboardId = Details[Index].Link;
                          break;
        case "item":      GridItem.LinkItemId = Details[Index].Link;
                          break;
        case "url":       GridItem.LinkUrl = Details[Index].Link;
                          break;
      }
    
      GridItem.LinkItemParam1Field = Details[Index].Parameter1;
      GridItem.LinkItemParam2Field = Details[Index].Parameter2;
      GridItem.LinkItemParam3Field = Details[Index].Parameter3;
    }
    /// <summary>
    /// Same as the grid overload but for the chart, which always takes the first LinkOut entry, so
    /// Details must hold at least one.
    /// </summary>
    void Update(LinkOutDetails Details, ItemChart ItemChart) {
      ItemChart.LinkType = Details[0].Type;
      ItemChart.LinkDashboardId = ItemChart.LinkItemId = ItemChart.LinkUrl = null;
      
      switch(Details[0].Type) {
        case "dashboard": ItemChart.LinkDashboardId = Details[0].Link;
                          break;
        case "item":      ItemChart.LinkItemId = Details[0].Link;
                          break;
        case "url":       ItemChart.LinkUrl = Details[0].Link;
                          break;
      }
      
      ItemChart.LinkItemParam1Field = Details[0].Parameter1;
      ItemChart.LinkItemParam2Field = Details[0].Parameter2;
      ItemChart.LinkItemParam3Field = Details[0].Parameter3;
    }
    public object Clone() {
      DashboardItem DashboardItem = null;
      // The serializer is built for the runtime type, so the copy keeps that type and carries only
      // the members XmlSerializer writes.
      XmlSerializer xs = new XmlSerializer(GetType());
      TextWriter xw = new StringWriter();
      xs.Serialize(xw, this);
      xw.Close();
      TextReader tr = new StringReader(xw.ToString());
      DashboardItem = (DashboardItem)xs.Deserialize(tr);
      tr.Close();
      return DashboardItem;
    }
    public DashboardItem CloneItem() {
      return (DashboardItem)Clone();
    }
    public DashboardItem CloneItem(DashboardItemDetails Details) {
      // Tick counts serve as Ids and increase by one per filter, so each filter in the copy gets a
      // distinct Id; e.g. ticks T give T, T+1 and T+2 for three filters.
      long NewId = DateTime.Now.Ticks;
      
      DashboardItem DashboardItem = (DashboardItem)Clone();
      DashboardItem.Update(Details);
      
      // Filters and ServerSideFilters must be non-null here, or the foreach throws.
      foreach(ItemFilter ItemFilter in DashboardItem.Filters) ItemFilter.Id = (NewId++).ToString();
      foreach(ItemServerSideFilter ItemServerSideFilter in DashboardItem.ServerSideFilters) ItemServerSideFilter.Id = (NewId++).ToString();
      
      return DashboardItem;
    }
    public bool IsStandard() {
      // Standard items are those whose Id starts with "6" or "7"; Id must not be null.
      return Id.StartsWith("6") || Id.StartsWith("7");
    }
    /// <summary>
    /// Collects non-empty item link targets, first from the chart and then from each grid column in
    /// order; duplicates are kept.
    /// </summary>
    public System.Collections.ArrayList LinkItemIds() {
      System.Collections.ArrayList LinkItemIds = new System.Collections.ArrayList();
      if(Chart != null && ! string.IsNullOrEmpty(Chart.LinkItemId)) LinkItemIds.Add(Chart.LinkItemId);
      if(Grid != null) foreach(GridItem GridItem in Grid) if(! string.IsNullOrEmpty(GridItem.LinkItemId)) LinkItemIds.Add(GridItem.LinkItemId);
      return LinkItemIds;
    }
    public void Update(DashboardItemDetails Details) {
      // Null fields leave the current value in place, so a details record with fewer parts updates
      // only its leading fields.
      if(Details.Id != null) Id = Details.Id;
      if(Details.Title != null) Title = Details.Title;
      if(Details.Description != null) Description = Details.Description;
      if(Details.Derivation != null) Derivation = Details.Derivation;
    }
    public void Update(LinkInDetails Details) {
      // Replaces any existing server-side filters; an empty LinkInDetails leaves the item with an
      // empty list.
      ServerSideFilters = new ServerSideFilters(Details);
    }
    public void Update(LinkOutDetails Details) {
      // Grid items map the Nth LinkOut onto the Nth column, so Details must not hold more entries
      // than Grid has columns. Any other Type updates the chart.
      if(this.Type == "Grid")
        for(int Index = 0; Index < Details.Count; ++Index) Update(Details, this.Grid[Index], Index);
      else
        Update(Details, Chart);
    }
  }
}
