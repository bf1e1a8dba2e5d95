/*
 * Serializable user admin groups. Each group has an id attribute, a name, a description, an
 * enabled flag, and an AllowedAdmin with a full-access flag plus session view and delete rights
 * held as string attributes. The defaults describe an enabled Administrators group with id 1.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Pegasus.DashboardsInterface
{
    [Serializable]
    public class AllowedAdmin
    {
        public bool Full;
        public Sessions Sessions = new Sessions();
    }

    [Serializable]
    public class Sessions
    {
        [XmlAttribute]
        public string View = "true";

        [XmlAttribute]
        public string Delete = "true";
    }

    [Serializable, XmlType("Group")]
    public class UserAdminGroup
    {
        [XmlAttribute]
        public string Id = "1";
        public string Name = "Administrators";
        public string Description = "Access to Sessions Page Only";
        public bool Enabled = true;
        public AllowedAdmin AllowedAdmin = new AllowedAdmin();
    }

    [Serializable]
    public class UserAdminGroups : List<UserAdminGroup>
    {
        public UserAdminGroups()
        {
        }

        /// <summary>
        /// Adds one default group whatever the value of Create; the parameterless constructor
        /// leaves the list empty.
        /// </summary>
        public UserAdminGroups(bool Create)
        {
            Add(new UserAdminGroup());
        }
    }
}
