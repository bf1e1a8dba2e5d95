/*
 * Serializable list of DataSet series used as a named collection type.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections.Generic;

  [Serializable]
  public class DataSets : List<DataSet> { }
}
