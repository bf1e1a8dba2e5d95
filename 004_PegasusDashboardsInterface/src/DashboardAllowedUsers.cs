/*
 * Allowed-user Ids of a dashboard, built from the AllowedUsers text of DashboardDetails, with no
 * add or remove methods of its own.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Xml.Serialization;
	
  [Serializable]
  public class DashboardAllowedUsers : DashboardAllowedEntities {
    public DashboardAllowedUsers() : base() { }
    public DashboardAllowedUsers(DashboardDetails Details) : base(Details.AllowedUsers) { }
  }
}
