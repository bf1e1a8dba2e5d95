/*
 * List of data connectors, found by Id ignoring case and surrounding whitespace in the argument.
 */
namespace Pegasus.DashboardsInterface {
  using System;
  using System.Collections.Generic;

  [Serializable]
  public class DataConnectors : List<DataConnector> {
    /// <summary>
    /// Saves only the first connector, after overwriting its connection string and provider with
    /// the current global settings. The entry is the same object as this[0], so this list sees the
    /// change too.
    /// </summary>
    public void Copy(string TargetPath) {
      DataConnectors DataConnectors = new DataConnectors();
      DataConnectors.Add(this[0]);
      DataConnectors[0].ConnectionString = Globals.ConnectionString(true);
      DataConnectors[0].DataProviderName = "System.Data." + (Globals.SqlServer() ? "SqlClient" : "OleDb");
      Utilities.Save(DataConnectors, TargetPath);
    }
    public DataConnector Find(string Id) {
      return this.Find(DataConnector => string.Compare(DataConnector.Id, Id.Trim(), true) == 0);
    }
  }
}
