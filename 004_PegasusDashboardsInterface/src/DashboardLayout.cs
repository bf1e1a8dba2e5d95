/*
 * Layout settings of a dashboard, serialized as a Layout element; resizing is off by default.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Xml.Serialization;

  [Serializable]
  [XmlType("Layout")]
  public class DashboardLayout {
    public bool AllowResize = false;
  }
}
