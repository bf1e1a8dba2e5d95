/*
 * One text line, with its text written as an XML attribute.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Xml;
  using System.Xml.Serialization;
	
  [Serializable]
  [XmlType("Line")]
  public class TextLine {
    [XmlAttribute]
    public string Text;
  }
}
