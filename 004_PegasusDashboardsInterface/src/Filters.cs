/*
 * Serializable list of an item's ItemFilter entries; CloneItem renumbers their Ids.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections.Generic;

  [Serializable]
  public class Filters : List<ItemFilter> { }
}
