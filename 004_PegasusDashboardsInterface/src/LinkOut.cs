/*
 * One outgoing link: source column, link type, target, and up to three parameter fields. The
 * constructor reads a record whose first character is its separator; Details writes the fields
 * back joined by commas.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Text;

  public class LinkOut {
    public string   Column = "",
                    Type = "",
                    Link = "",
                    Parameter1 = "",
                    Parameter2 = "",
                    Parameter3 = "";
    /// <summary>
    /// Missing fields come back as "", so a short record leaves the later fields empty.
    /// </summary>
    string Parameter(string Details, int Parameter) {
      string[] ParamList = Details.Substring(1).Split(Details[0]);
      return ParamList.GetUpperBound(0) < Parameter ? "" : ParamList[Parameter].Trim();
    }
    public LinkOut(string Details) {
      Column = Parameter(Details, 0);
      Type = Parameter(Details, 1);
      Link = Parameter(Details, 2);
      Parameter1 = Parameter(Details, 3);
      Parameter2 = Parameter(Details, 4);
      Parameter3 = Parameter(Details, 5);
    }
    public string Details() {
      StringBuilder Details = new StringBuilder(Column);
      
      // Empty fields are left out entirely, so the output has no placeholder commas for them.
      if(Type.Length > 0) Details.Append("," + Type);
      if(Link.Length > 0) Details.Append("," + Link);
      if(Parameter1.Length > 0) Details.Append("," + Parameter1);
      if(Parameter2.Length > 0) Details.Append("," + Parameter2);
      if(Parameter3.Length > 0) Details.Append("," + Parameter3);
      
      return Details.ToString();
    }
  }
}
