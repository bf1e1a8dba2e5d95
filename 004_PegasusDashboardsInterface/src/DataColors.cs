/*
 * Serializable list of Color entries used as a named collection type.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections.Generic;

  [Serializable]
  public class DataColors : List<Color> { }
}
