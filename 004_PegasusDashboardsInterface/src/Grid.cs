/*
 * Columns of a grid item in order; LinkOutDetails pairs them with link entries by position.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections.Generic;

  [Serializable]
  public class Grid : List<GridItem> { }
}
