/*
 * Allowed-item Ids of a dashboard, built from the AllowedItems text of DashboardDetails; AddItem
 * skips an Id already present and RemoveItem drops one match.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Xml.Serialization;

  [Serializable]
  public class DashboardAllowedItems : DashboardAllowedEntities {
    public DashboardAllowedItems() { }
    public DashboardAllowedItems(DashboardDetails Details) : base(Details.AllowedItems) { }
    public void AddItem(string Id) {
      AddEntity(Id);
    }
    public void RemoveItem(string Id) {
      RemoveEntity(Id);
    }
  }
}
