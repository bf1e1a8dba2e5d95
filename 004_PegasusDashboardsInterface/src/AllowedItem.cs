/*
 * One allowed item of a dashboard, serialized as an Item element whose Id attribute is trimmed on
 * set, with a Drilldown flag kept as a string that defaults to true.
 */
using System;
using System.ComponentModel;
using System.Xml;
using System.Xml.Serialization;

namespace Pegasus.DashboardsInterface
{
    [Serializable, XmlType("Item")]
    public class AllowedItem
    {
        string m_id;

        [XmlAttribute("Id"), DisplayName("Item Id")]
        public string Id
        {
            set { m_id = value.Trim(); }
            get { return m_id; }
        }

        public string Drilldown = "true";

        /// <summary>
        /// The parameterless constructor is needed for XML deserialization.
        /// </summary>
        public AllowedItem()
        {
        }

        public AllowedItem(string id)
        {
            Id = id;
        }
    }
}
