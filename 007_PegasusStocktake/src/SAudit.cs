/*
 * Records audit entries in the Audit table of the stocktake database and reads them back. Short
 * string codes in AuditTypes classify each entry, AuditTypeDescription and AuditTypeCategory turn
 * those codes into display text, and MustAudit reads a per-aspect preference so callers can decide
 * whether to log at all. BeginGroup draws a new group number, and every AddAuditLine call stamps
 * that number onto its row until BeginGroup is called again. The three Load methods replace the
 * shared in-memory list with rows from the table and look up the stocktake description from the
 * headers. AddAuditLine inserts a row and also appends it to that same list, which GetAuditLines
 * hands out directly.
 */
using System.Text;
using System.Collections.Generic;
using System.Linq;
using System;
using System.Data;


namespace Pegasus.Stocktake
{
    public static class SAudit
    {
        /// <summary>
        /// Shared cache that the Load methods clear and refill and that AddAuditLine appends to;
        /// GetAuditLines returns this same instance, so holders of it see later clears and
        /// additions.
        /// </summary>
        private static List<CAuditLine> auditLines = new List<CAuditLine>();
        /// <summary>
        /// Stays 0 until BeginGroup succeeds, then holds its value across any number of
        /// AddAuditLine calls until the next BeginGroup.
        /// </summary>
        private static int groupID = 0;            // Keep the same group ID

        /// <summary>
        /// Codes stored in au_type; both mapping methods below switch on these exact values, so a
        /// new code needs a case in each or it displays as "&lt;unknown&gt;".
        /// </summary>
        public static class AuditTypes
        {
            public const string ApplicationLaunch = "AppL";
            public const string ApplicationInit = "AppI";
            public const string ApplicationUDS = "AppU";
            public const string BlockAttempt = "BlkA";
            public const string BlockFailed = "BlkF";
            public const string UnblockAttempt = "UnbA";
            public const string UnblockFailed = "UnbF";
            public const string WritebackAttempt = "WriA";
            public const string WritebackFailed = "WriF";
            public const string GeneralDBGetSingle = "GDGS";
            public const string GeneralDBGetDataSet = "GDGD";
            public const string StocktakeDBGetSingle = "SDGS";
            public const string StocktakeDBGetDataSet = "SDGD";
            public const string StocktakeDBRunWithCount = "SDRC";
            public const string StocktakeDBRunWithIdentity = "SDRI";
            public const string StocktakeDBGenerateID = "SDGI";
            public const string ImporterDiagnostics = "ImpD";
        }

        /// <summary>
        /// Preference names looked up under the "Auditing" section by MustAudit.
        /// </summary>
        public static class AuditAspects
        {
            public const string Writebacks = "Writebacks";
            public const string ImporterDiagnostics = "ImporterDiagnostics";
            public const string ApplicationGeneral = "ApplicationGeneral";
            public const string GeneralDB = "GeneralDatabase";
            public const string StocktakeDB = "StocktakeDatabase";
        }

        /// <summary>
        /// A code with no case here, including null, falls to the default and shows as
        /// "&lt;unknown&gt;".
        /// </summary>
        internal static string AuditTypeDescription(string auditType)
        {
            string type = auditType;
            switch (type)
            {
                case AuditTypes.ApplicationLaunch:
                    return "Application Launched";
                case AuditTypes.ApplicationInit:
                    return "Application Initiialising";
                case AuditTypes.ApplicationUDS:
                    return "Updating Database";
                case AuditTypes.BlockAttempt:
                    return "Marking";
                case AuditTypes.UnblockAttempt:
                    return "Unmarking";
                case AuditTypes.WritebackAttempt:
                    return "Updating Opera 3";
                case AuditTypes.BlockFailed:
                    return "Marking Failed";
                case AuditTypes.UnblockFailed:
                    return "Unmarking Failed";
                case AuditTypes.WritebackFailed:
                    return "Updating Opera 3 Failed";
                case AuditTypes.ImporterDiagnostics:
                    return "Diagnostics: Importer";
                case AuditTypes.GeneralDBGetDataSet:
                    return "Diagnostics: DB-DataSet";
                case AuditTypes.GeneralDBGetSingle:
                    return "Diagnostics: DB-Single";
                case AuditTypes.StocktakeDBGenerateID:
                    return "Diagnostics: STDB-ID";
                case AuditTypes.StocktakeDBGetDataSet:
                    return "Diagnostics: STDB-DataSet";
                case AuditTypes.StocktakeDBGetSingle:
                    return "Diagnostics: STDB-Single";
                case AuditTypes.StocktakeDBRunWithCount:
                    return "Diagnostics: STDB-RunCount";
                case AuditTypes.StocktakeDBRunWithIdentity:
                    return "Diagnostics: STDB-RunIdentity";
                default:
                    return "<unknown>";
            }
        }

        /// <summary>
        /// Attempt codes for marking, unmarking and writeback share one category, their failure
        /// codes all map to "Failure", and the importer and database codes all map to
        /// "Diagnostics".
        /// </summary>
        internal static string AuditTypeCategory(string auditType)
        {
            string type = auditType;
            switch (type)
            {
                case AuditTypes.ApplicationLaunch:
                case AuditTypes.ApplicationInit:
                case AuditTypes.ApplicationUDS:
                    return "Application";
                case AuditTypes.BlockAttempt:
                case AuditTypes.UnblockAttempt:
                case AuditTypes.WritebackAttempt:
                    return "Opera 3";
                case AuditTypes.BlockFailed:
                case AuditTypes.UnblockFailed:
                case AuditTypes.WritebackFailed:
                    return "Failure";
                case AuditTypes.ImporterDiagnostics:
                case AuditTypes.GeneralDBGetDataSet:
                case AuditTypes.GeneralDBGetSingle:
                case AuditTypes.StocktakeDBGenerateID:
                case AuditTypes.StocktakeDBGetDataSet:
                case AuditTypes.StocktakeDBGetSingle:
                case AuditTypes.StocktakeDBRunWithCount:
                case AuditTypes.StocktakeDBRunWithIdentity:
                    return "Diagnostics";
                default:
                    return "<unknown>";
            }
        }

        /// <summary>
        /// Auditing counts as on only when the stored value is exactly "1"; any other value, or an
        /// exception from the preference lookup, turns it off, so a broken setting never stops the
        /// caller.
        /// </summary>
        internal static bool MustAudit(string aspect)
        {
            try
            {
                return SPreferences.GetPreference("Auditing", aspect) == "1" ? true : false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// If ID generation throws, the group falls back to 0, so the lines that follow share group
        /// 0 with lines written before any group began. The returned number is the one
        /// LoadAuditForGroup filters on.
        /// </summary>
        internal static int BeginGroup()
        {
            try
            {
                groupID = SStocktakeDatabase.GenerateID("AuditingGroup");
            }
            catch
            {
                groupID = 0;
            }

            return groupID;
        }

        /// <summary>
        /// Discards the cache and reloads every row, ordered by au_id so lines come back in
        /// insertion order.
        /// </summary>
        internal static void LoadAuditAll()
        {
            auditLines.Clear();

            string q;

            q = "Select * From Audit order by au_id";

            DataSet ds = SStocktakeDatabase.GetDataSet(q);

            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                CAuditLine addLine = new CAuditLine();

                // au_id, au_group and au_timestamp are read as non-nullable types, so a database
                // null in any of them makes Field throw, while the nullable reads pass missing
                // header, sheet, summary, detail and split values through as null.
                addLine.SetID(dr.Field<int>("au_id"));
                addLine.Group = dr.Field<int>("au_group");
                addLine.Type = dr.Field<string>("au_type");
                addLine.HeaderID = dr.Field<int?>("au_headerid");
                addLine.SheetID = dr.Field<int?>("au_sheetid");
                addLine.SummaryID = dr.Field<int?>("au_summaryid");
                addLine.StockRef = dr.Field<string>("au_stockref");
                addLine.Warehouse = dr.Field<string>("au_warehouse");
                addLine.DetailID = dr.Field<int?>("au_detailid");
                addLine.BatchSerialText = dr.Field<string>("au_batchserialtext");
                addLine.Split = dr.Field<short?>("au_split");
                addLine.Status = dr.Field<string>("au_status");
                addLine.QtyFormatted = dr.Field<string>("au_qtyformatted");
                addLine.User = dr.Field<string>("au_user");
                addLine.Timestamp = dr.Field<DateTime>("au_timestamp");
                addLine.Text = dr.Field<string>("au_text");
                addLine.Internal = dr.Field<string>("au_internal");

                // Stocktake is filled in only when the header ID still matches an existing header;
                // for a deleted or absent header it keeps whatever CAuditLine gives it by default.
                // The header list is fetched again for every row.
                if (addLine.HeaderID != null && SHeaders.GetAllHeaders().Exists(x => x.ID == addLine.HeaderID))
                {
                    addLine.Stocktake = SHeaders.GetHeader((int)addLine.HeaderID).Description;
                }

                auditLines.Add(addLine);
            }
        }

        /// <summary>
        /// Same loading as LoadAuditAll, limited to one stocktake header; the integer ID is written
        /// straight into the query text.
        /// </summary>
        internal static void LoadAuditForHeader(int headerID)
        {
            auditLines.Clear();

            string q;

            q = "Select * From Audit where au_headerid=" + headerID.ToString() + " order by au_id";

            DataSet ds = SStocktakeDatabase.GetDataSet(q);

            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                CAuditLine addLine = new CAuditLine();

                addLine.SetID(dr.Field<int>("au_id"));
                addLine.Group = dr.Field<int>("au_group");
                addLine.Type = dr.Field<string>("au_type");
                addLine.HeaderID = dr.Field<int?>("au_headerid");
                addLine.SheetID = dr.Field<int?>("au_sheetid");
                addLine.SummaryID = dr.Field<int?>("au_summaryid");
                addLine.StockRef = dr.Field<string>("au_stockref");
                addLine.Warehouse = dr.Field<string>("au_warehouse");
                addLine.DetailID = dr.Field<int?>("au_detailid");
                addLine.BatchSerialText = dr.Field<string>("au_batchserialtext");
                addLine.Split = dr.Field<short?>("au_split");
                addLine.Status = dr.Field<string>("au_status");
                addLine.QtyFormatted = dr.Field<string>("au_qtyformatted");
                addLine.User = dr.Field<string>("au_user");
                addLine.Timestamp = dr.Field<DateTime>("au_timestamp");
                addLine.Text = dr.Field<string>("au_text");
                addLine.Internal = dr.Field<string>("au_internal");

                if (addLine.HeaderID != null && SHeaders.GetAllHeaders().Exists(x => x.ID == addLine.HeaderID))
                {
                    addLine.Stocktake = SHeaders.GetHeader((int)addLine.HeaderID).Description;
                }

                auditLines.Add(addLine);
            }
        }

        /// <summary>
        /// The parameter has the same name as the static groupID field and hides it, so this
        /// filters by the argument and leaves the current group unchanged.
        /// </summary>
        internal static void LoadAuditForGroup(int groupID)
        {
            auditLines.Clear();

            string q;

            q = "Select * From Audit where au_group=" + groupID.ToString() + " order by au_id";

            DataSet ds = SStocktakeDatabase.GetDataSet(q);

            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                CAuditLine addLine = new CAuditLine();

                addLine.SetID(dr.Field<int>("au_id"));
                addLine.Group = dr.Field<int>("au_group");
                addLine.Type = dr.Field<string>("au_type");
                addLine.HeaderID = dr.Field<int?>("au_headerid");
                addLine.SheetID = dr.Field<int?>("au_sheetid");
                addLine.SummaryID = dr.Field<int?>("au_summaryid");
                addLine.StockRef = dr.Field<string>("au_stockref");
                addLine.Warehouse = dr.Field<string>("au_warehouse");
                addLine.DetailID = dr.Field<int?>("au_detailid");
                addLine.BatchSerialText = dr.Field<string>("au_batchserialtext");
                addLine.Split = dr.Field<short?>("au_split");
                addLine.Status = dr.Field<string>("au_status");
                addLine.QtyFormatted = dr.Field<string>("au_qtyformatted");
                addLine.User = dr.Field<string>("au_user");
                addLine.Timestamp = dr.Field<DateTime>("au_timestamp");
                addLine.Text = dr.Field<string>("au_text");
                addLine.Internal = dr.Field<string>("au_internal");

                if (addLine.HeaderID != null && SHeaders.GetAllHeaders().Exists(x => x.ID == addLine.HeaderID))
                {
                    addLine.Stocktake = SHeaders.GetHeader((int)addLine.HeaderID).Description;
                }

                auditLines.Add(addLine);
            }
        }

        /// <summary>
        /// Returns the live cache, not a copy, so a later Load or AddAuditLine changes what the
        /// caller holds.
        /// </summary>
        internal static List<CAuditLine> GetAuditLines()
        {
            return auditLines;
        }

        /// <summary>
        /// Changes the caller's object: Timestamp is overwritten with the current local time and
        /// Group with the current group, whatever the caller set. Returns the new row's ID, or -1
        /// if the insert threw.
        /// </summary>
        internal static int AddAuditLine(CAuditLine line)
        {
            int result;

            StringBuilder insert = new StringBuilder(string.Empty);
            insert.Append("Insert Into Audit (au_group,au_type,au_headerid,au_sheetid,au_summaryid,au_stockref,au_warehouse,au_detailid,au_batchserialtext,au_split,au_status,au_qtyformatted,au_user,au_timestamp,au_text,au_internal) ");
            insert.Append("VALUES (");

            line.Timestamp = DateTime.Now;
            line.Group = groupID;

            // -1 stands for "no header" and becomes null, so ToSQL gets null for au_headerid
            // instead of a header number that does not exist.
            if (line.HeaderID == -1)
            {
                line.HeaderID = null;
            }

            // Values must follow the same order as the column list above; adding a column means
            // adding it to the list and here at the same position.
            insert.Append(SUtilities.ToSQL(line.Group) + ",");
            insert.Append(SUtilities.ToSQL(line.Type) + ",");
            insert.Append(SUtilities.ToSQL(line.HeaderID) + ",");
            insert.Append(SUtilities.ToSQL(line.SheetID) + ",");
            insert.Append(SUtilities.ToSQL(line.SummaryID) + ",");
            insert.Append(SUtilities.ToSQL(line.StockRef) + ",");
            insert.Append(SUtilities.ToSQL(line.Warehouse) + ",");
            insert.Append(SUtilities.ToSQL(line.DetailID) + ",");
            insert.Append(SUtilities.ToSQL(line.BatchSerialText) + ",");
            insert.Append(SUtilities.ToSQL(line.Split) + ",");
            insert.Append(SUtilities.ToSQL(line.Status) + ",");
            insert.Append(SUtilities.ToSQL(line.QtyFormatted) + ",");
            insert.Append(SUtilities.ToSQL(line.User) + ",");
            insert.Append(SUtilities.ToSQL(line.Timestamp) + ",");
            insert.Append(SUtilities.ToSQL(line.Text) + ",");
            insert.Append(SUtilities.ToSQL(line.Internal) + ")");

            // Any exception from the insert is swallowed and recorded as -1, so writing an audit
            // line never throws to the caller.
            try
            {
                result = SStocktakeDatabase.RunCommandWithIdentityNoStateChange(insert.ToString());
            }
            catch
            {
                result = -1;
            }

            // The line goes into the cache even after a failed insert, carrying ID -1, and is
            // appended whatever filter the cache was last loaded with. For example, after
            // LoadAuditForHeader(5), a line for header 7 still joins the list.
            line.SetID(result);
            auditLines.Add(line);

            return result;
        }
    }
}
