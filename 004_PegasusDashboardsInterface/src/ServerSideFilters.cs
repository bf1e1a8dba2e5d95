/*
 * Server-side filters of an item. When built from LinkInDetails, it holds one filter combining all
 * fields, or none when that list is empty.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections.Generic;

  [Serializable]
  public class ServerSideFilters : List<ItemServerSideFilter> {
    public ServerSideFilters() {}
    public ServerSideFilters(LinkInDetails LinkInDetails) {
      Clear();
      if(LinkInDetails.Count > 0) Add(new ItemServerSideFilter(LinkInDetails));
    }
  }
}
