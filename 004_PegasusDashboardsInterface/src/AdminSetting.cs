/*
 * Serializable admin settings: AdminSettings is a list of AdminSetting records, and each record
 * holds string fields for anonymous access and its failure redirect, plus the dashboard and user
 * access modes and their key names.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Data.SqlClient;

namespace Pegasus.DashboardsInterface
{
    [Serializable]
    public class AdminSettings : List<AdminSetting>
    {
    }

    [Serializable]
    public class AdminSetting
    {
        public string Id;
        public string Title;
        public string AllowAnonAccess;
        public string AnonAccessFailRedirect;
        public string DashboardUalKeyName;
        public string DashboardUalMode;
        public string UserAccessMode;
        public string DashboardUagKeyName;
    }
}
