/*
 * One grid column, with its field, layout and formatting, plus optional link and highlight
 * settings.
 */
namespace Pegasus.DashboardsInterface {
  using System;

  [Serializable]
  public class GridItem {
    public string Id,
                  FieldName,
                  Width,
                  FieldAlign,
                  LabelAlign,
                  FieldType,
                  FieldFormat,
                  Label = null,
                  LinkType = null,
                  LinkItemId = null,
                  LinkDashboardId = null,
                  LinkUrl = null,
                  LinkItemParam1Field = null,
                  LinkItemParam2Field = null,
                  LinkItemParam3Field = null;
    public LinkPopup LinkPopup;
    public string HighlightValuesMode,
                  HighlightTargetsMode;
    public HighlightNumericRanges HighlightNumericRanges;
    public HighlightSingleValues HighlightSingleValues;
    public GridItem() {}
    /// <summary>
    /// Sets only the identity and field data; link and highlight settings stay null.
    /// </summary>
    public GridItem(string Id, string Label, string FieldName, string FieldType) {
      this.Id = Id;
      this.Label = Label;
      this.FieldName = FieldName;
      this.FieldType = FieldType;
    }
  }
}
