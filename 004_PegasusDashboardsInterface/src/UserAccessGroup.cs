/*
 * Represents one access group that serializes to XML as a Group element with its Id as an
 * attribute. The group holds a list of allowed dashboards, but AddItem and RemoveItem only ever
 * edit the first one.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml.Serialization;

namespace Pegasus.DashboardsInterface
{
    [Serializable]
    [XmlType("Group")]
    public class UserAccessGroup
    {
        private string m_id;

        [DisplayName("Group Id")]
        [XmlAttribute("Id")]
        public string Id
        {
            get
            {
                return m_id;
            }
            set
            {
                // Assigning null here throws, because Trim is called on the value.
                m_id = value.Trim();
            }
        }
        public string Name;
        public string Description;
        public bool Enabled = true;
        public List<AllowedDashboard> AllowedDashboards = new List<AllowedDashboard>();

        public UserAccessGroup()
        {
        }

        public UserAccessGroup(string id, string items)
        {
            Id = id.Trim();
            // The dashboard id is the group id minus its last character; for example, "1234B"
            // gives "1234".
            AllowedDashboards.Add(new AllowedDashboard(Id.Substring(0, Id.Length - 1), items));
        }

        public void AddItem(string Id) 
        {
            // When there is no dashboard, as after the parameterless constructor, this does
            // nothing.
            if (AllowedDashboards.Count > 0)
                AllowedDashboards[0].AddAllowedItem(Id);
        }

        public void RemoveItem(string Id)
        {
            if (AllowedDashboards.Count > 0)
                AllowedDashboards[0].RemoveAllowedItem(Id);
        }

    }
}
