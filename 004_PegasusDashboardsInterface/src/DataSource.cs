/*
 * Describes where an item's data comes from, defaulting to the "ado" type with empty ADO and XML
 * settings. Clone makes a deep copy by writing the object to XML text and reading it back.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections.Generic;
  using System.IO;
  using System.Xml.Serialization;

  [Serializable]
  public class DataSource : ICloneable {
    public string      RepManInfo,
                       Title = "",
                       Description = "",
                       Type = "ado",
                       Id;
    public ADO         ADO = new ADO();
    public XML         XML = new XML();
    public List<Field> Fields;
    public object Clone() {
      DataSource DataSource = null;
      // The serializer is built for the runtime type, and only members XmlSerializer handles
      // survive the copy.
      XmlSerializer xs = new XmlSerializer(GetType());
      TextWriter xw = new StringWriter();
      xs.Serialize(xw, this);
      xw.Close();
      TextReader tr = new StringReader(xw.ToString());
      DataSource = (DataSource)xs.Deserialize(tr);
      tr.Close();
      return DataSource;
    }
    public DataSource CloneItem() {
      return (DataSource)Clone();
    }
  }
}
