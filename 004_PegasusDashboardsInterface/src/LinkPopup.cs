/*
 * Popup size for a grid column's link, kept as text values.
 */
namespace Pegasus.DashboardsInterface {
  using System;

  [Serializable]
  public class LinkPopup {
    public string Width,
                   Height;
  }
}
