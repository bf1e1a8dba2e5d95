/*
 * Server-side filter built from incoming link field names.
 */
namespace Pegasus.DashboardsInterface {
  using System;

  [Serializable]
  public class ItemServerSideFilter {
    public string Id,
                  Title,
                  WhereClauseCondition;
    public ItemServerSideFilter() { }
    public ItemServerSideFilter(LinkInDetails LinkInDetails) {
      // The Id comes from the current tick count and the Title is the first field name.
      Id = DateTime.Now.Ticks.ToString();
      Title = LinkInDetails[0];
      WhereClauseCondition = "";
      // Each field becomes "name = @paramN", joined by " and "; e.g. City and Year give "City =
      // @param1 and Year = @param2".
      for(int Param = 0; Param < LinkInDetails.Count; ++Param)
        WhereClauseCondition += (WhereClauseCondition.Length == 0 ? "" : " and ") + string.Format("{0} = @param{1}", LinkInDetails[Param].Trim(), Param + 1);
    }
  }
}
