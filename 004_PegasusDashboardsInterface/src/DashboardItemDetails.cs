/*
 * Parses and writes an item identity record: the first character of the text is the separator,
 * followed by Id, Title, Description and Derivation. Absent fields stay null, so
 * DashboardItem.Update leaves them unchanged.
 */
namespace Pegasus.DashboardsInterface {
  using System;

  public class DashboardItemDetails {
    public string Id, Title, Description, Derivation;
    public DashboardItemDetails(string Details) {
      string[] ItemList = Details.Substring(1).Split(Details[0]);
      if(ItemList.GetUpperBound(0) >= 0) Id = ItemList[0].Trim();
      if(ItemList.GetUpperBound(0) >= 1) Title = ItemList[1].Trim();
      if(ItemList.GetUpperBound(0) >= 2) Description = ItemList[2].Trim();
      if(ItemList.GetUpperBound(0) >= 3) Derivation = ItemList[3].Trim();
    }
    public DashboardItemDetails(DashboardItem DashboardItem) {
      if(DashboardItem != null) {
        Id = DashboardItem.Id;
        Title = DashboardItem.Title;
        Description = DashboardItem.Description;
        Derivation = DashboardItem.Derivation;
      }
    }
    public string Details() {
      // Always writes U+0001 as the separator, whatever the parsed text used; a null Id gives an
      // empty string.
      return Id == null ? string.Empty : string.Format("{0}{1}{0}{2}{0}{3}{0}{4}", '\u0001', Id, Title, Description, Derivation);
    }
  }
}
