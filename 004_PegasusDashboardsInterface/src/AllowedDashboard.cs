/*
 * Describes which items of one dashboard are allowed: an id, an allow-all flag and a list of
 * AllowedItem entries, serialized as a Dashboard element with Id as an attribute. The list is
 * built from a space-separated string, or changed one id at a time through the add and remove
 * methods, which look items up by exact, case-sensitive id.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;

namespace Pegasus.DashboardsInterface
{
    [Serializable, XmlType("Dashboard")]
    public class AllowedDashboard
    {
        string m_id;

        [XmlAttribute("Id"), DisplayName("Dashboard Id")]
        public string Id
        {
            // Trimming on set makes ids from attributes or split strings compare equal despite
            // padding.
            set { m_id = value.Trim(); }
            get { return m_id; }
        }

        public bool AllowAllItems;            
        
        public List<AllowedItem> AllowedItems = new List<AllowedItem>();

        public AllowedDashboard()
        {
        }

        /// <summary>
        /// Items is a space-separated list of item ids; the empty entries that repeated spaces
        /// give are skipped.
        /// </summary>
        public AllowedDashboard(string id, string items)
        {
            Id = id;
            // Each entry is trimmed here and again by the AllowedItem Id setter; for example "a
            // b" gives the items a and b.
            foreach (string item in items.Split(' '))
            {
                if (item.Trim().Length > 0)
                    AllowedItems.Add(new AllowedItem(item));
            }
        }

        /// <summary>
        /// Returns null when no item has this id; unlike DashboardItems.Find, the comparison is
        /// case-sensitive.
        /// </summary>
        public AllowedItem FindAllowedItem(string Id)
        {
            return AllowedItems.Find(delegate(AllowedItem AllowedItem) { return AllowedItem.Id == Id; });
        }

        public void AddAllowedItem(string Id)
        {
            // A missing id makes Find return null and Contains(null) false, so each id is added
            // only once.
            if (!AllowedItems.Contains(FindAllowedItem(Id)))
                AllowedItems.Add(new AllowedItem(Id));
        }

        public void RemoveAllowedItem(string Id)
        {
            // For an absent id, null is passed to Remove, which leaves the list unchanged.
            AllowedItems.Remove(FindAllowedItem(Id));
        }
    }
}
