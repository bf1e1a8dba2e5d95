/*
 * Serializable list of Range entries used for a column's numeric highlighting.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections.Generic;

  [Serializable]
  public class HighlightNumericRanges : List<Range> {}
}
