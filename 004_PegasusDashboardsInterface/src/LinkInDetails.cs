/*
 * Lists the field names an item accepts as incoming link parameters. It reads them either from the
 * first server-side filter's where clause or from a U+0001-separated string, and Details writes
 * them back joined by commas.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections.Generic;
  using System.Text;

  /// <see cref = "System.Collections.Generic.List{System.String}" />
  public class LinkInDetails : List<string> {
    const char Separator = ',';
    string GetField(string Clause, int Field) {
      string[] Elements = Clause.ToLower().Replace(" and ", "\u0001").Split('\u0001');
      return Field <= Elements.GetUpperBound(0) ? Elements[Field].Substring(0, Elements[Field].IndexOf('=')).Trim() : null;
    }
    public LinkInDetails(DashboardItem DashboardItem) {
      if(DashboardItem != null && DashboardItem.ServerSideFilters.Count > 0) {
        string Clause;
        int Field = 0;
        while((Clause = GetField(DashboardItem.ServerSideFilters[0].WhereClauseCondition, Field++)) != null) this.Add(Clause);
      }
    }
    public LinkInDetails(string Details ) {
      if(!string.IsNullOrEmpty(Details)) {
        string[] FieldList = Details.Split('\u0001');
        for(int Index = 0; Index <= FieldList.GetUpperBound(0); ++Index) Add(FieldList[Index].Proper());
      }
    }
    public string Details() {
      StringBuilder String = new StringBuilder("");
      
      foreach(string Field in this) {
        String.Append(String.Length == 0 ? "" : Separator.ToString());
        String.Append(Field);
      }
      
      return String.ToString();
    }
  }
}
