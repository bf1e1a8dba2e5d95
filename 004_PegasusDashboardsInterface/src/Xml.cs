/*
 * Settings for an XML data source; Location defaults to empty.
 */
namespace Pegasus.DashboardsInterface {
  using System;

  [Serializable]
  public class XML {
    public string Location = "";
  }
}
