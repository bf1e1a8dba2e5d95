/*
 * One chart series. The int constructor picks a color by Color modulo 3: 0 gives FF0000, 1 gives
 * 00FF00 and 2 gives 0000FF; e.g. 4 gives 00FF00.
 */
namespace Pegasus.DashboardsInterface {
  using System;

  [Serializable]
  public class DataSet {
    public string Id,
                  Label,
                  ValueField,
                  Color;
    public DataSet() {}
    public DataSet(string Id, string Label, string ValueField, int Color) {
      this.Id = Id;
      this.Label = Label;
      this.ValueField = ValueField;
      this.Color = (Color % 3 == 0 ? "FF0000" : (Color % 3 == 1 ? "00FF00" : "0000FF"));
    }
  }
}
