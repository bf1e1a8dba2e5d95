/*
 * A value paired with the background color used to highlight it.
 */
namespace Pegasus.DashboardsInterface {
  using System;

  [Serializable]
  public class SingleValue {
    public string Value;
    public string BgColor;
  }
}
