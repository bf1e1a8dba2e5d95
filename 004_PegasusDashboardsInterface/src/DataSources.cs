/*
 * Holds data sources keyed by Id, compared ignoring case. AddDashboardItem creates the source for
 * a new item, either blank or cloned from an existing one.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections.Generic;

  [Serializable]
  public class DataSources : List<DataSource> {
    public void AddDashboardItem(string Details, string Id) {
      DashboardItemDetails DashboardItemDetails = new DashboardItemDetails(Details);
      // Any source already using the new item's Id is dropped first, so that Id appears once after
      // the insert.
      DataSource oldDataSource = Find(DashboardItemDetails.Id);
      if(oldDataSource != null) Remove(oldDataSource);
      DataSource baseDataSource = Id == null ? null : Find(Id);
      // A null or unknown base Id gives a fresh DataSource; otherwise it is a deep copy of the
      // base. Either way it is renamed to the upper-cased item Id for both Id and Title.
      DataSource newDataSource = baseDataSource == null ? new DataSource() : baseDataSource.CloneItem();
      newDataSource.Id = newDataSource.Title = DashboardItemDetails.Id.ToUpper();
      Insert(0, newDataSource);
    }
    public void Copy(string Id, string TargetPath) {
      Utilities.Save(new DataSources{Find(Id)}, TargetPath);
    }
    public DataSource Find(string Id) {
      // A null or empty Id returns null instead of searching.
      return string.IsNullOrEmpty(Id) ? null : this.Find(DataSource => string.Compare(DataSource.Id, Id.Trim(), true) == 0);
    }
    public void RemoveDashboardItem(string Id) {
      Remove(Find(Id));
    }
    public void UpdateDataSource(string Id, string SqlSelect) {
      DataSource DataSource = Find(Id);
      if(DataSource != null) DataSource.ADO.SqlSelect = SqlSelect.Trim();
    }
  }
}
