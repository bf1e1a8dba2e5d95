/*
 * Grid display settings; MaxRows is kept as text.
 */
namespace Pegasus.DashboardsInterface {
  using System;

  [Serializable]
  public class GridInfo {
    public string MaxRows;
  }
}
