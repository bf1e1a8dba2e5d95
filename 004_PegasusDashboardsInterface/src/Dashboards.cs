/*
 * Keeps the list of dashboards and applies text commands to it. Each command string is parsed
 * through DashboardDetails or DashboardItemDetails. It is then matched to a dashboard by Id,
 * ignoring case. New dashboards go to the front of the list.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections.Generic;

  [Serializable]
  public class Dashboards : List<Dashboard> {
    public void AddDashboard(string Details) {
      DashboardDetails DashboardDetails = new DashboardDetails(Details);
      // An Id already present makes the add do nothing; the existing dashboard is not updated.
      Dashboard Dashboard = Find(DashboardDetails.Id);
      if(Dashboard == null) {
        Dashboard = new Dashboard();
        Dashboard.Update(DashboardDetails);
        this.Insert(0, Dashboard);
      }
    }
    public void AddDashboardItem(string Details) {
      DashboardItemDetails DashboardItemDetails = new DashboardItemDetails(Details);
      // Item Ids are stored in upper case. This needs a dashboard with an Id above
      // 600000000000000000 that has AllowedItems set, or it throws.
      FindStandardDashboard().AllowedItems.AddItem(DashboardItemDetails.Id.ToUpper());
    }
    public void Copy(string Id, string TargetPath) {
      Utilities.Save(new Dashboards{Find(Id)}, TargetPath);
    }
    public Dashboard Find(string Id) {
      return this.Find(Dashboard => string.Compare(Dashboard.Id, Id.Trim(), true) == 0);
    }
    public Dashboard FindStandardDashboard() {
      // Each Id checked must parse as a long, since long.Parse runs on every dashboard until one
      // matches.
      return this.Find(Dashboard => long.Parse(Dashboard.Id) > 600000000000000000);
    }
    public Dashboard FindTitle(string Title) {
      return this.Find(Dashboard => string.Compare(Dashboard.Title, Title.Trim(), true) == 0);
    }
    public void RemoveDashboard(string Id) {
      Remove(Find(Id));
    }
    public void RemoveDashboardItem(string Id) {
      // Removes the upper-cased Id from each dashboard's allowed items, so every dashboard must
      // have AllowedItems set.
      foreach(Dashboard Dashboard in this) Dashboard.AllowedItems.RemoveItem(Id.Trim().ToUpper());
    }
    public void UpdateDashboard(string Details) {
      DashboardDetails DashboardDetails = new DashboardDetails(Details);
      Dashboard Dashboard = Find(DashboardDetails.Id);
      if(Dashboard != null) Dashboard.Update(DashboardDetails);
    }
  }
}
