/*
 * Serializable record naming a data provider and connection string, looked up by Id.
 */
namespace Pegasus.DashboardsInterface {
  using System;

  [Serializable]
  public class DataConnector {
    public string Id,
                  Title,
                  Description,
                  DataProviderName,
                  ConnectionString;
  }
}
