/*
 * Converts a dashboard between a delimited text record and separate fields. The first character of
 * the text is the field separator, followed by Id, Title, Description, AutoRefreshInterval,
 * AllowedItems, AllowedUsers and AllowResize in that order. Dashboard.Update reads these fields,
 * while the Dashboard constructor plus Details() write them back.
 */
namespace Pegasus.DashboardsInterface {
  using System;

  public class DashboardDetails {
    public string Id, Title, Description, AllowedItems, AllowedUsers;
    public char Separator = '\u0001';
    public string AutoRefreshInterval = "0";
    public string AllowResize = "false";
    public DashboardDetails(string Details) {
      // The separator is taken from Details[0] and stored so Details() reuses it; e.g. "|7|Sales"
      // gives Id "7" and Title "Sales". An empty input throws.
      string[] Detail = Details.Substring(1).Split(Separator = Details[0]);
      // Missing trailing fields keep their defaults: null for the text fields, "0" for
      // AutoRefreshInterval and "false" for AllowResize.
      Id = Detail.GetUpperBound(0) >= 0 ? Detail[0].Trim() : Id;
      Title = Detail.GetUpperBound(0) >= 1 ? Detail[1].Trim() : Title;
      Description = Detail.GetUpperBound(0) >= 2 ? Detail[2].Trim() : Description;
      AutoRefreshInterval = Detail.GetUpperBound(0) >= 3 ? Detail[3].Trim() : AutoRefreshInterval;
      AllowedItems = Detail.GetUpperBound(0) >= 4 ? Detail[4].Trim() : AllowedItems;
      AllowedUsers = Detail.GetUpperBound(0) >= 5 ? Detail[5].Trim() : AllowedUsers;
      AllowResize = Detail.GetUpperBound(0) >= 6 ? Detail[6].Trim() : AllowResize;
    }
    public DashboardDetails(Dashboard Dashboard) {
      if(Dashboard != null) {
        Id = Dashboard.Id;
        Title = Dashboard.Title;
        Description = Dashboard.Description;
        AutoRefreshInterval = Dashboard.AutoRefreshInterval;
        AllowedItems = Dashboard.AllowedItemsList();
        AllowedUsers = Dashboard.AllowedUsersList();
        AllowResize = Dashboard.AllowResize;
      }
    }
    public string Details() {
      // A null Id yields an empty string; otherwise the separator leads each of the seven fields,
      // matching the layout the string constructor reads.
      return Id == null ? string.Empty : string.Format("{0}{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}{0}{7}", Separator, Id, Title, Description, AutoRefreshInterval, AllowedItems, AllowedUsers, AllowResize);
    }
  }
}
