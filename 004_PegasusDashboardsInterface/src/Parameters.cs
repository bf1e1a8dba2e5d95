/*
 * Keeps Param entries keyed by Id, compared ignoring case. Add ignores an Id already present and
 * Remove drops the first match. ParamList must be set before use.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections.Generic;

  [Serializable]
  public class Parameters {
    public List<Param> ParamList;
    public void Add(string Id) {
      if (Find(Id) == null) ParamList.Add(new Param(Id));
    }
    public Param Find(string Id) {
      return ParamList.Find(Param => string.Compare(Param.Id, Id.Trim(), true) == 0);
    }
    public void Remove(string Id) {
      ParamList.Remove(Find(Id));
    }
  }
}
