/*
 * Filter on a field; its Id is reassigned when an item is copied with CloneItem(Details).
 */
namespace Pegasus.DashboardsInterface {
  using System;

  [Serializable]
  public class ItemFilter {
    public string Id,
                  FieldName,
                  Label,
                  FilterId,
                  ShowActive;
  }
}
