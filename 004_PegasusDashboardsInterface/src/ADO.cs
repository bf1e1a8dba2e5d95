/*
 * Serializable record of a data source: a connector id that defaults to General, the select text,
 * and an edited flag.
 */
using System;
using System.Xml.Serialization;

namespace Pegasus.DashboardsInterface
{
    [Serializable]
    public class ADO
    {
        public bool IsEdited;
        public string DataConnectorId = "General";
        public string SqlSelect = "";
    }
}
