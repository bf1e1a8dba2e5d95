/*
 * Keeps a list of string Ids, serialized as repeated Id elements, built from and written back to
 * space-separated text; subclasses add and remove single Ids.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections;
  using System.Collections.Generic;
  using System.Xml;
  using System.Xml.Serialization;

  [Serializable]
  public class DashboardAllowedEntities {
    [XmlElement("Id", typeof(string))]
    public ArrayList Ids;
    public DashboardAllowedEntities() { }
    /// <summary>
    /// Splits on spaces and drops empty pieces, so "a  b " yields two Ids; duplicates in the input
    /// are kept.
    /// </summary>
    public DashboardAllowedEntities(string IdList) {
      Ids = new ArrayList();
      char[] Separators = new char[] { ' ' };
      foreach (string Id in IdList.Split(Separators, StringSplitOptions.RemoveEmptyEntries)) Ids.Add(Id);
    }
    protected void AddEntity(string Id) {
      if (!Ids.Contains(Id)) Ids.Add(Id);
    }
    protected void RemoveEntity(string Id) {
      Ids.Remove(Id);
    }
    /// <summary>
    /// Joins with one space and trims the trailing one; an empty list gives "".
    /// </summary>
    public string ToList() {
      string List = "";
      foreach (string Id in Ids) List = List + Id + " ";
      return List.Trim();
    }
  }
}
