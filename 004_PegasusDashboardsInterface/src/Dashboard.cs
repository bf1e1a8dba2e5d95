/*
 * Holds one dashboard as an XML-serializable record and refreshes it from a parsed
 * DashboardDetails. The two list getters turn its allowed items and users back into
 * space-separated text, which DashboardDetails writes out. AllowResize is read through Layout, so
 * Layout must not be null.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Xml.Serialization;

  [Serializable]
  public class Dashboard {
    public string               Id,
                                Title,
                                Description,
                                UserAccessLevel = "0";
    public DashboardAllowedItems  AllowedItems;
    public string               AutoRefreshInterval;
    /// <summary>
    /// Derived from Layout.AllowResize as the lowercase text "true" or "false", which is a form
    /// that bool.Parse in Update accepts.
    /// </summary>
    public string               AllowResize {
                                  get { return Layout.AllowResize ? "true" : "false"; }
                                }
    public DashboardAllowedUsers  AllowedUsers;
    public DashboardLayout      Layout = new DashboardLayout();
    public void Update(DashboardDetails Details) {
      Id = Details.Id;
      Title = Details.Title;
      Description = Details.Description;
      // Id must parse as a long or long.Parse throws. Only Ids below 600000000000000000 rebuild
      // AllowedItems, so other dashboards keep their existing list.
      if (long.Parse(Id) < 600000000000000000) AllowedItems = new DashboardAllowedItems(Details);
      AutoRefreshInterval = Details.AutoRefreshInterval;
      Layout.AllowResize = bool.Parse(Details.AllowResize);
      AllowedUsers = new DashboardAllowedUsers(Details);
    }
    public string AllowedItemsList() {
      return AllowedItems == null ? "" : AllowedItems.ToList();
    }
    public string AllowedUsersList() {
      return AllowedUsers == null ? "" : AllowedUsers.ToList();
    }
  }
}
