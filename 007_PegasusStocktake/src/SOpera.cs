/*
 * Loads and caches the systems and companies of an external stock database. It then reads the
 * stock items, stocktake profiles and batch and serial data a stocktake needs, and marks or
 * unmarks items as on a stocktake through SOperaImporter. TryConnectOpera must run first: it finds
 * the base folder in the registry and adds system 0, whose folder CacheOperaCompanies uses to
 * build the other systems' connection strings. Every query goes through SGeneralDatabase, whose
 * single connection string is shared state, so each method sets it to the right system or company
 * before querying. Each query has a SQL Server form and a Visual FoxPro form, chosen by
 * OperaIsSQL.
 */
using System;
using System.Linq;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// All state is static, so every caller shares one set of systems, companies and loaded items.
    /// </summary>
    public static class SOpera
    {
        /// <summary>
        /// Base install folder read from the registry by TryConnectOpera; it stays empty when no
        /// setting is found.
        /// </summary>
        static public string BaseFolder { get; private set; }
        /// <summary>
        /// Fixed once by the static constructor and true only for the variant code SQL3; it picks
        /// the SQL Server form of every query in this class.
        /// </summary>
        static public bool OperaIsSQL { get; private set; }
        /// <summary>
        /// Set true only at the end of a CacheOperaCompanies run made while connected; nothing here
        /// sets it back to false.
        /// </summary>
        static public bool CacheOK { get; private set; }
        /// <summary>
        /// Index 0 holds the main system added by TryConnectOpera; CacheOperaCompanies appends the
        /// numbered systems and then drops any without a company.
        /// </summary>
        static public System.Collections.Generic.List<OperaSystem> Systems { get; private set; }
        /// <summary>
        /// Companies the active user may use that have the stocktake flag set, identified by
        /// SystemNumber plus CompanyCode; CacheOperaCompanies appends to it and nothing here clears
        /// it.
        /// </summary>
        static public System.Collections.Generic.List<OperaCompany> Companies { get; private set; }
        /// <summary>
        /// Items loaded by ReadStockItems for one company; only items that are to be counted are
        /// kept, and the description lookups at the end of the class search this list.
        /// </summary>
        static public System.Collections.Generic.List<COperaStockItem> StockItems { get; private set; }
        /// <summary>
        /// Set by ReadStockItems when any loaded item has a category code, so callers can tell
        /// whether category grouping has anything to show.
        /// </summary>
        static public bool CategoriesInUse { get; set; }
        /// <summary>
        /// Batches whose cbatch and csplit totals differ, filled by GetValidTraceableItems; it
        /// stays null until the first ReadStockItems run reaches that call, and ReadBatchNumbers
        /// reads it without a null check.
        /// </summary>
        static private System.Collections.Generic.List<BatchSplitMismatch> mismatchedBatches;
        /// <summary>
        /// Distinct stock refs taken from mismatchedBatches; any ref listed here gets no unassigned
        /// remainder in GetValidTraceableItems.
        /// </summary>
        static public System.Collections.Generic.List<string> MismatchedBatchItems { get; private set; }
        /// <summary>
        /// Comma-wrapped list of system-number-plus-company-code tokens built by
        /// GetAllowedCompanies, for example ",00A,00B,01C,".
        /// </summary>
        static public string AllowedCompanies { get; private set; }
        /// <summary>
        /// User name saved by the last CacheOperaCompanies run, read back from preferences by
        /// GetLastUser.
        /// </summary>
        static public string LastUser { get; private set; }

        /// <summary>
        /// Runs before the class is first used. StockItems gets its empty list through ResetItems,
        /// so ReadStockItems can call Clear on it. OperaIsSQL is computed only here, so a later
        /// change to SGlobals.OperaVariant does not change it.
        /// </summary>
        static SOpera()
        {
            BaseFolder = string.Empty;
            OperaIsSQL = (SGlobals.OperaVariant == "SQL3");
            CacheOK = false;
            Systems = new System.Collections.Generic.List<OperaSystem>();
            Companies = new System.Collections.Generic.List<OperaCompany>();
            ResetItems();
        }

        /// <summary>
        /// Needs TryConnectOpera to have added system 0 first, because the extra systems' folders
        /// are built from Systems[0].SystemFolder. It does nothing unless SGlobals.IsConnected. It
        /// adds the numbered systems, reads each system's user and company tables, keeps the
        /// stocktake-enabled companies, removes empty systems and writes a summary to preferences
        /// for GetAllowedCompanies and GetLastUser.
        /// </summary>
        static public void CacheOperaCompanies()
        {
            if (SGlobals.IsConnected)
            {
                // SOperaGoApps is initialised with the same registry path that TryConnectOpera
                // used, before it is asked for system names.
                SOperaGoApps.InitGoApps(GetOperaRegistrySetting(SGlobals.OperaVariant, "PathToServerDynamic"));

                // One less than the count SOperaGoApps reports. Systems 1 to sysCount are added
                // below, and this same number is saved as SysCount later, before empty systems are
                // removed.
                int sysCount = SOperaGoApps.GetSystemsCount() - 1;
                if (sysCount > 0)
                {
                    for (int sys = 1; sys <= sysCount; sys++)
                    {
                        OperaSystem newSys = new OperaSystem();
                        newSys.SystemNumber = sys;
                        newSys.SystemName = SOperaGoApps.GetSystems()[sys];
                        // The folder is the main system folder with the number appended, so for
                        // system 2 a folder ending in System becomes one ending in System2, with
                        // system.dbc inside it. It is opened read-only through the Visual FoxPro
                        // OLE DB provider.
                        newSys.Connectionstring = "Provider=VFPOLEDB.1;Data Source=" + System.IO.Path.Combine(Systems[0].SystemFolder + sys.ToString(), "system.dbc") + ";Mode=Read;";
                        Systems.Add(newSys);
                    }
                }
                // Each system, system 0 included, is queried in turn by switching the shared
                // SGeneralDatabase connection; a system with no sequser row for the user
                // contributes no companies.
                for (int sys = 0; sys < Systems.Count; sys++)
                {
                    SGeneralDatabase.SetConnectionstring(Systems[sys].Connectionstring);
                    // The user name goes through ToVfpLiteral, so a quote inside it does not end
                    // the literal early.
                    System.Data.DataSet dataSet = SGeneralDatabase.GetDataSet("Select * from sequser where user=" + ToVfpLiteral(SGlobals.ActiveUser));
                    if (dataSet.Tables[0].Rows.Count != 0)
                    {
                        // cos holds the user's company codes run together in one string; prefcomp
                        // is the user's preferred company code.
                        string listCos = dataSet.Tables[0].Rows[0]["cos"].ToString().Trim();
                        string defaultComp = dataSet.Tables[0].Rows[0]["prefcomp"].ToString().Trim();

                        // at(co_code, list)>0 keeps every company whose code occurs anywhere in
                        // that string, ordered by code.
                        System.Data.DataSet dataSetComps = SGeneralDatabase.GetDataSet("Select * from seqco where at(co_code," + ToVfpLiteral(listCos) + ")>0 order by co_code");
                        // A system whose seqco table has no co_stktake column is skipped entirely,
                        // since none of its companies can carry the flag.
                        if (dataSetComps.Tables[0].Columns.Contains("co_stktake"))
                        {
                            foreach (System.Data.DataRow row in dataSetComps.Tables[0].Rows)
                            {
                                OperaCompany newComp = new OperaCompany();
                                // Only rows with the stocktake flag set are copied into the new
                                // OperaCompany and added.
                                if ((bool)row["co_stktake"])
                                {
                                    newComp.CompanyCode = row["co_code"].ToString();
                                    newComp.CompanyName = row["co_name"].ToString().Trim();
                                    newComp.SystemNumber = sys;
                                    // Visual FoxPro companies connect to their own comp_<code>.dbc
                                    // in the company subfolder. SQL companies use the server and
                                    // database named in the row, with Windows integrated security.
                                    if (!OperaIsSQL)
                                    {
                                        newComp.DBCPath = System.IO.Path.Combine(row["co_subdir"].ToString().Trim(), "comp_" + newComp.CompanyCode + ".dbc");
                                        newComp.Connectionstring = "Provider=VFPOLEDB.1;Data Source=" + newComp.DBCPath + ";Mode=Read;";
                                    }
                                    else
                                    {
                                        newComp.SQLServer = row["co_servername"].ToString().Trim();
                                        newComp.SQLDatabase = row["co_databasename"].ToString().Trim();
                                        newComp.Connectionstring = "Provider=sqloledb;Data Source=" + newComp.SQLServer + ";Initial Catalog=" + newComp.SQLDatabase + ";Integrated Security=SSPI;";
                                    }
                                    // Marks the company that matches the user's prefcomp code in
                                    // this system.
                                    newComp.IsDefault = newComp.CompanyCode == defaultComp;
                                    Companies.Add(newComp);
                                }
                            }
                        }
                    }
                }
                // Drops every system, system 0 included, that ended up with no company, so later
                // lookups see only usable systems.
                Systems.RemoveAll(x => !Companies.Exists(y => y.SystemNumber == x.SystemNumber));

                //save to prefs for next time
                string prefCode = "Opera" + (OperaIsSQL ? "S" : "V");
                // The whole preference set is deleted first, so systems or companies saved by an
                // earlier run do not survive.
                SPreferences.DeletePreferenceSet(prefCode);
                // Values are written through SUtilities.Encode and read back through Decode by
                // GetLastUser and GetAllowedCompanies.
                SPreferences.SetPreference(prefCode, "Name", SUtilities.Encode(SGlobals.ActiveUser));
                SPreferences.SetPreference(prefCode, "SysCount", SUtilities.Encode(sysCount.ToString()));
                foreach (OperaSystem oneSys in SOpera.Systems)
                {
                    // Codes are joined with no separator, so GetAllowedCompanies reads each
                    // character as one code. For example, companies A and B in system 1 are stored
                    // as "AB" under Sys01.
                    string companies = string.Join(string.Empty, SOpera.Companies.FindAll(x => x.SystemNumber == oneSys.SystemNumber).Select(x => x.CompanyCode));
                    SPreferences.SetPreference(prefCode, string.Format("Sys{0:00}", oneSys.SystemNumber), SUtilities.Encode(companies));
                }
                CacheOK = true;
            }
        }

        /// <summary>
        /// Rebuilds AllowedCompanies from the preferences saved by CacheOperaCompanies, so it needs
        /// no database connection. It walks Sys00 up to SysCount inclusive and emits one token per
        /// stored character: a two-digit system number, then the code, then a comma. For example,
        /// Sys00 "AB" and Sys01 "C" give ",00A,00B,01C,". The leading comma lets a caller search
        /// for ",01C," without matching part of another token. With no saved SysCount the result is
        /// just ",".
        /// </summary>
        static public void GetAllowedCompanies()
        {
            // Uses SGlobals.OperaVariant directly rather than OperaIsSQL, giving the same set name
            // that CacheOperaCompanies saved under.
            string prefCode = "Opera" + (SGlobals.OperaVariant == "SQL3" ? "S" : "V");
            string prefSysCount = SUtilities.Decode(SPreferences.GetPreference(prefCode, "SysCount"));
            string allowed = string.Empty;
            if (prefSysCount != string.Empty)
            {
                // int.Parse throws if the decoded SysCount is not a whole number.
                for (int i = 0; i <= int.Parse(prefSysCount); i++)
                {
                    string listCos = SUtilities.Decode(SPreferences.GetPreference(prefCode, string.Format("Sys{0:00}", i)));
                    for (int j = 0; j < listCos.Length; j++)
                    {
                        allowed += string.Format("{0:00}{1},", i, listCos[j]);
                    }
                }
            }
            SOpera.AllowedCompanies = "," + allowed;
        }

        /// <summary>
        /// Reads the Name preference from the current variant's set, which CacheOperaCompanies
        /// fills with the active user.
        /// </summary>
        static public void GetLastUser()
        {
            string prefCode = "Opera" + (SGlobals.OperaVariant == "SQL3" ? "S" : "V");
            SOpera.LastUser = SUtilities.Decode(SPreferences.GetPreference(prefCode, "Name"));
        }

        /// <summary>
        /// One ctakepr row as read by GetStocktakeProfiles. ReadStockItems copies its tolerance,
        /// interval, sheet count and cost basis onto each item, and NoCount keeps the item out of
        /// the list.
        /// </summary>
        struct OperaStocktakeProfile
        {
            public string Code;
            public string Description;
            public decimal TolerancePC;
            public bool NoCount;
            public int Interval;
            public byte RequiredSheets;
            public byte CostBasis;
        }

        /// <summary>
        /// Pairs a batch's quantity total from cbatch with its total from csplit;
        /// GetMismatchedBatches keeps only the pairs whose totals differ.
        /// </summary>
        struct BatchSplitMismatch
        {
            public string StockRef;
            public string BatchNumber;
            public double BatchQty;
            public double SplitQty;
        }

        /// <summary>
        /// A quantity of a batch or serial item found in one warehouse. ReadStockItems counts a
        /// traceable item only if at least one entry exists for its stock ref and warehouse.
        /// </summary>
        public struct TraceableItemValid
        {
            public string StockRef;
            public string Warehouse;
            public double Qty;
            /// <summary>
            /// Set to "S" for serial entries and "B" for batch entries; remainder entries added in
            /// the third pass leave it unset.
            /// </summary>
            public string TraceableType;
        }

        /// <summary>
        /// SystemFolder is filled only for system 0 by TryConnectOpera; the numbered systems carry
        /// only their connection string.
        /// </summary>
        public struct OperaSystem
        {
            public int SystemNumber;
            public string SystemName;
            public string SystemFolder;
            public string Connectionstring;
        }

        /// <summary>
        /// A company is identified by SystemNumber together with CompanyCode, since the same code
        /// can occur in more than one system. Connectionstring is always set, DBCPath only for
        /// Visual FoxPro companies, and SQLServer and SQLDatabase only for SQL ones.
        /// </summary>
        public struct OperaCompany
        {
            public int SystemNumber;
            public string CompanyCode;
            public string CompanyName;
            public string Connectionstring;
            public string SQLServer;
            public string SQLDatabase;
            public string DBCPath;
            public bool IsDefault;
            /// <summary>
            /// Name followed by the code in brackets; for example, name "Main Stores" with code "A"
            /// shows as "Main Stores (A)".
            /// </summary>
            public string DisplayName
            {
                get
                {
                    return string.Format("{0} ({1})", this.CompanyName, this.CompanyCode);
                }
            }
        }

        public struct OperaSerialNumber
        {
            public string SerialNumber;
            public string Location;
        }

        /// <summary>
        /// Split is the csplit split number, and Existing is the split quantity minus the issued
        /// and returned quantities.
        /// </summary>
        public struct OperaBatchNumber
        {
            public string BatchNumber;
            public string Location;
            public int Split;
            public double Existing;
        }

        /// <summary>
        /// Looks for system.dbc under BaseFolder\System and, if it is there, adds it to Systems as
        /// system 0 with a read-only connection string. Returns false when the file is missing. It
        /// also returns false when the registry setting is empty: Path.Combine then gets a null
        /// folder and throws, and the empty catch swallows it. Each successful call adds another
        /// system 0 entry.
        /// </summary>
        public static bool TryConnectOpera()
        {
            bool I;
            OperaSystem newSys = new OperaSystem();

            I = false;
            BaseFolder = GetOperaRegistrySetting(SGlobals.OperaVariant, "PathToServerDynamic");
            if (BaseFolder != string.Empty)
            {
                newSys.SystemFolder = System.IO.Path.Combine(BaseFolder, "System");
            }
            try
            {
                I = System.IO.File.Exists(System.IO.Path.Combine(newSys.SystemFolder, "system.dbc"));
                if (I)
                {
                    newSys.SystemNumber = 0;
                    newSys.SystemName = "Main System";
                    newSys.Connectionstring = "Provider=VFPOLEDB.1;Data Source=" + System.IO.Path.Combine(newSys.SystemFolder, "system.dbc") + ";Mode=Read;";
                    Systems.Add(newSys);
                }
            }
            catch
            {
            }
            return I;
        }

        /// <summary>
        /// Replaces the list rather than clearing it, so a reference a caller kept to the old list
        /// still holds the old items.
        /// </summary>
        static public void ResetItems()
        {
            StockItems = new System.Collections.Generic.List<COperaStockItem>();
        }

        /// <summary>
        /// Returns false for an unknown system and company pair without touching the connection;
        /// otherwise it leaves SGeneralDatabase pointed at that company. The query's where 1=0
        /// returns no rows, so it only checks that ctakepr can be opened.
        /// </summary>
        static public bool TestOperaDatabase(int systemNumber, string companyCode)
        {
            bool I;
            OperaCompany operaCompany;

            I = false;
            if (Companies.Exists(x => x.CompanyCode == companyCode && x.SystemNumber == systemNumber))
            {
                operaCompany = Companies.Find(x => x.CompanyCode == companyCode && x.SystemNumber == systemNumber);
                SGeneralDatabase.SetConnectionstring(operaCompany.Connectionstring);
                I = SGeneralDatabase.TestConnection("Select * from ctakepr where 1=0");
            }
            return I;
        }

        /// <summary>
        /// Rebuilds StockItems for one company. It clears earlier results, switches the shared
        /// connection and works out which batch and serial items have stock records. It then loads
        /// the profiles and reads each non-dormant, stock-controlled item and warehouse row not
        /// already on a stocktake. Returns false if the company is unknown or cparm has no row,
        /// leaving StockItems empty. Three flags go to GetValidTraceableItems; incNegativeQtyItems
        /// lets rows with negative stock through.
        /// </summary>
        static public bool ReadStockItems(int systemNumber, string companyCode, bool incZeroQtyBatches, bool incUnassignedBatches, bool incUnassignedSerials, bool incNegativeQtyItems)
        {
            OperaStocktakeProfile thisProfile;
            // Used for any item whose profile code is not in ctakepr: counted, one sheet, zero
            // tolerance, interval 0 and cost basis 1.
            OperaStocktakeProfile defaultProfile = new OperaStocktakeProfile()
            {
                Code = "**FAKE**",
                Description = "Profile not in Opera 3",
                Interval = 0,
                NoCount = false,
                RequiredSheets = 1,
                TolerancePC = 0.0M,
                CostBasis = 1
            };

            OperaCompany operaCompany;
            // Cleared before the company check, so a call that returns false leaves no mismatch
            // data from an earlier run.
            if (mismatchedBatches != null)
            {
                mismatchedBatches.Clear();
            }
            if (MismatchedBatchItems != null)
            {
                MismatchedBatchItems.Clear();
            }
            StockItems.Clear();
            if (!Companies.Exists(x => x.CompanyCode == companyCode && x.SystemNumber == systemNumber))
            {
                return false;
            }
            operaCompany = Companies.Find(x => x.CompanyCode == companyCode && x.SystemNumber == systemNumber);
            SGeneralDatabase.SetConnectionstring(operaCompany.Connectionstring);

            // Must run after SetConnectionstring, because it queries the selected company; it also
            // refills mismatchedBatches and MismatchedBatchItems.
            System.Collections.Generic.List<TraceableItemValid> traceableItemsValid = GetValidTraceableItems(incZeroQtyBatches, incUnassignedBatches, incUnassignedSerials);
            System.Collections.Generic.List<OperaStocktakeProfile> stktakePr = GetStocktakeProfiles();

            System.Data.DataSet dataSet;
            // cp_takepr is the company-wide fallback profile code. The SQL form adds state=1, as
            // every SQL query in this class does.
            if (OperaIsSQL)
            {
                dataSet = SGeneralDatabase.GetDataSet("Select cp_takepr from cparm where state=1");
            }
            else
            {
                dataSet = SGeneralDatabase.GetDataSet("Select cp_takepr from cparm");
            }
            if (dataSet.Tables[0].Rows.Count == 0)
            {
                return false;
            }
            string thisProfCode = dataSet.Tables[0].Rows[0]["cp_takepr"].ToString().Trim();
            dataSet.Dispose();

            // Without incNegativeQtyItems, only warehouse rows with zero or more in stock are
            // read.
            string quWhere = incNegativeQtyItems ? string.Empty : "cs_instock>=0 and ";
            // Both forms keep rows with cs_takeid=0, not dormant, whose unit has cf_stock set. The
            // left join to ccatg keeps items with no category, which get an empty cg_desc. Rows
            // come ordered by warehouse then stock ref, and StockItems keeps that order.
            if (OperaIsSQL)
            {
                dataSet = SGeneralDatabase.GetDataSet("Select cn_ref,cn_desc,cn_catag,cg_desc,cs_whar,cw_desc,cs_bin,cs_instock,cf_name,cf_desc,cf_factor,cf_dps,cf_split,cf_batch,cf_serial,cf_takepr,cs_takepr,cs_takedte from cname inner join cstwh on cn_ref=cs_ref inner join cfact on cn_fact=cf_code inner join cware on cs_whar=cw_code left join ccatg on cn_catag=cg_code where " + quWhere + "cs_takeid=0 and cn_dormant=0 and cf_stock=1 and cname.state=1 and cfact.state=1 and cstwh.state=1 and cware.state=1 order by cs_whar,cn_ref");
            }
            else
            {
                dataSet = SGeneralDatabase.GetDataSet("Select cn_ref,cn_desc,cn_catag,cg_desc,cs_whar,cw_desc,cs_bin,cs_instock,cf_name,cf_desc,cf_factor,cf_dps,cf_split,cf_batch,cf_serial,cf_takepr,cs_takepr,cs_takedte from cname inner join cstwh on cn_ref=cs_ref inner join cfact on cn_fact=cf_code inner join cware on cs_whar=cw_code left join ccatg on cn_catag=cg_code where " + quWhere + "cs_takeid=0 and cn_dormant=.F. and cf_stock order by cs_whar,cn_ref");
            }
            foreach (System.Data.DataRow row in dataSet.Tables[0].Rows)
            {
                COperaStockItem newItem = new COperaStockItem();
                newItem.NoCount = false;
                newItem.StockRef = row["cn_ref"].ToString().Trim();
                newItem.StockDescription = row["cn_desc"].ToString().Trim();
                newItem.WarehouseRef = row["cs_whar"].ToString().Trim();
                newItem.WarehouseDescription = row["cw_desc"].ToString().Trim();
                newItem.Bin = row["cs_bin"].ToString().Trim();
                // Batch wins over serial if a unit has both flags. A traceable item with no entry
                // for its ref and warehouse in traceableItemsValid is marked NoCount, so it is
                // never added.
                if (bool.Parse(row["cf_batch"].ToString().Trim()))
                {
                    newItem.TraceableType = "B";
                    newItem.NoCount = !traceableItemsValid.Exists(x => x.StockRef == newItem.StockRef && x.Warehouse == newItem.WarehouseRef);
                }
                else if (bool.Parse(row["cf_serial"].ToString().Trim()))
                {
                    newItem.TraceableType = "S";
                    newItem.NoCount = !traceableItemsValid.Exists(x => x.StockRef == newItem.StockRef && x.Warehouse == newItem.WarehouseRef);
                }
                else
                {
                    newItem.TraceableType = "N";
                }
                newItem.Unit = row["cf_desc"].ToString().Trim();
                newItem.Factor = int.Parse(row["cf_factor"].ToString());
                newItem.DPs = int.Parse(row["cf_dps"].ToString());
                newItem.Existing = double.Parse(row["cs_instock"].ToString());
                newItem.FactorSplit = true;
                newItem.Category = row["cn_catag"].ToString().Trim();
                newItem.CategoryDescription = row["cg_desc"].ToString().Trim();
                // An empty date field means the item was never counted.
                if (row["cs_takedte"].ToString().Trim() != string.Empty)
                {
                    newItem.LastDate = System.DateTime.Parse(row["cs_takedte"].ToString().Trim());
                }
                else
                {
                    newItem.LastDate = null;
                }
                // A date before 1900 is treated as no date. A null LastDate compares as false
                // here, so it stays null.
                if (newItem.LastDate < new System.DateTime(1900, 1, 1))
                {
                    newItem.LastDate = null;
                }
                // The profile code comes from the warehouse row, then the unit, then the company
                // default from cparm; the first non-empty one wins.
                newItem.ProfileCode = row["cs_takepr"].ToString().Trim();
                if (newItem.ProfileCode == string.Empty)
                {
                    newItem.ProfileCode = row["cf_takepr"].ToString().Trim();
                }
                if (newItem.ProfileCode == string.Empty)
                {
                    newItem.ProfileCode = thisProfCode;
                }
                if (stktakePr.Exists(x => x.Code == newItem.ProfileCode))
                {
                    thisProfile = stktakePr.Find(x => x.Code == newItem.ProfileCode);
                }
                else
                {
                    // An unknown code gets a "****" prefix, so the missing profile shows on the
                    // item, and the default profile values apply.
                    newItem.ProfileCode = "****" + newItem.ProfileCode;
                    thisProfile = defaultProfile;
                }
                // NoCount set by either the traceable check or the profile keeps the item out of
                // StockItems entirely.
                newItem.NoCount = newItem.NoCount || thisProfile.NoCount;
                newItem.TolerancePC = thisProfile.TolerancePC;
                newItem.Interval = thisProfile.Interval;
                newItem.RequiredSheets = thisProfile.RequiredSheets;
                newItem.CostBasis = thisProfile.CostBasis;
                // Due when never counted, or when the last date plus Interval days falls on or
                // before today. For example, an item counted 30 days ago is due with Interval 28
                // but not with Interval 31. Interval 0 makes every dated item due.
                if (!newItem.NoCount)
                {
                    if (newItem.LastDate == null)
                    {
                        newItem.Due = true;
                    }
                    else
                    {
                        newItem.Due = newItem.LastDate.Value.AddDays(thisProfile.Interval).Date <= System.DateTime.Now.Date;
                    }
                    newItem.GridSelect = false;
                    newItem.LastGridSelect = false;
                    StockItems.Add(newItem);
                }
            }
            dataSet.Dispose();
            // True as soon as any kept item has a non-empty category code.
            CategoriesInUse = StockItems.Exists(x => x.Category != string.Empty);
            return true;
        }

        /// <summary>
        /// Reads all ctakepr rows on the current connection into profiles; a field that does not
        /// parse makes it throw. Interval is parsed as a short and widened to int.
        /// </summary>
        static System.Collections.Generic.List<OperaStocktakeProfile> GetStocktakeProfiles()
        {
            System.Collections.Generic.List<OperaStocktakeProfile> I = new System.Collections.Generic.List<OperaStocktakeProfile>();
            OperaStocktakeProfile newProfile;

            System.Data.DataSet dataSet;
            if (OperaIsSQL)
            {
                dataSet = SGeneralDatabase.GetDataSet("Select * from ctakepr where state=1");
            }
            else
            {
                dataSet = SGeneralDatabase.GetDataSet("Select * from ctakepr");
            }
            foreach (System.Data.DataRow row in dataSet.Tables[0].Rows)
            {
                newProfile = new OperaStocktakeProfile
                {
                    Code = row["ctk_code"].ToString().Trim(),
                    Description = row["ctk_desc"].ToString().Trim(),
                    NoCount = bool.Parse(row["ctk_ignore"].ToString().Trim()),
                    TolerancePC = decimal.Parse(row["ctk_tolpc"].ToString().Trim()),
                    Interval = short.Parse(row["ctk_interv"].ToString().Trim()),
                    RequiredSheets = byte.Parse(row["ctk_sheets"].ToString().Trim()),
                    CostBasis = byte.Parse(row["ctk_cost"].ToString().Trim())
                };
                I.Add(newProfile);
            }
            dataSet.Dispose();
            return I;
        }

        /// <summary>
        /// Builds the traceable-quantity list on the current connection in three passes. First,
        /// unissued, unreturned and undiscarded serials. Second, batch splits with their remaining
        /// quantity. Third, if asked, the part of each warehouse's stock not covered by those
        /// entries. It also refreshes mismatchedBatches and MismatchedBatchItems, which the batch
        /// passes read.
        /// </summary>
        static System.Collections.Generic.List<TraceableItemValid> GetValidTraceableItems(bool incZeroQtyBatches, bool incUnassignedBatches, bool incUnassignedSerials)
        {
            System.Collections.Generic.List<TraceableItemValid> I = new System.Collections.Generic.List<TraceableItemValid>();
            TraceableItemValid newTraceable;

            System.Data.DataSet dataSet;
            if (OperaIsSQL)
            {
                // distinct on ref and warehouse gives one entry per pair however many serials it
                // holds, so each pair adds a Qty of 1 to the allocation.
                dataSet = SGeneralDatabase.GetDataSet("Select distinct ce_cnref,ce_cwref from cserno where ce_issued=0 and ce_return=0 and ce_discard=0 and state=1");
            }
            else
            {
                dataSet = SGeneralDatabase.GetDataSet("Select distinct ce_cnref,ce_cwref from cserno where ce_issued=.F. and ce_return=.F. and ce_discard=.F.");
            }
            foreach (System.Data.DataRow row in dataSet.Tables[0].Rows)
            {
                newTraceable = new TraceableItemValid();
                newTraceable.StockRef = row["ce_cnref"].ToString().Trim();
                newTraceable.Warehouse = row["ce_cwref"].ToString().Trim();
                newTraceable.Qty = 1.0;
                newTraceable.TraceableType = "S";
                I.Add(newTraceable);
            }
            dataSet.Dispose();

            // Must come before the batch pass, which skips mismatched batches.
            mismatchedBatches = GetMismatchedBatches();
            MismatchedBatchItems = mismatchedBatches.Select(x => x.StockRef).Distinct().ToList<string>();
            //-1- check for batch numbers without csplit entries
            if (OperaIsSQL)
            {
                // Remaining quantity per split is cz_qty minus issued minus returned; distinct
                // drops only rows that repeat exactly.
                dataSet = SGeneralDatabase.GetDataSet("Select distinct cz_cubref,cz_qty-cz_qtyiss-cz_qtyret as cz_instock,cz_cnref,cz_cwref from csplit where state=1");
            }
            else
            {
                dataSet = SGeneralDatabase.GetDataSet("Select distinct cz_cubref,cz_qty-cz_qtyiss-cz_qtyret as cz_instock,cz_cnref,cz_cwref from csplit");
            }
            foreach (System.Data.DataRow dataRowTraceable in dataSet.Tables[0].Rows)
            {
                newTraceable = new TraceableItemValid();
                newTraceable.StockRef = dataRowTraceable["cz_cnref"].ToString().Trim();
                newTraceable.Warehouse = dataRowTraceable["cz_cwref"].ToString().Trim();
                newTraceable.Qty = double.Parse(dataRowTraceable["cz_instock"].ToString());
                newTraceable.TraceableType = "B";
                // A batch whose cbatch and csplit totals differ contributes nothing. A zero or
                // negative remaining quantity is added only with incZeroQtyBatches.
                if (!mismatchedBatches.Exists(x => x.StockRef == newTraceable.StockRef && x.BatchNumber == dataRowTraceable["cz_cubref"].ToString().Trim()))
                {
                    if (newTraceable.Qty > 0 || incZeroQtyBatches)
                    {
                        I.Add(newTraceable);
                    }
                }
            }
            dataSet.Dispose();

            //-2- assign the remainder to "Unassigned"
            if (OperaIsSQL)
            {
                dataSet = SGeneralDatabase.GetDataSet("Select cs_ref,cs_whar,cs_instock,cf_batch,cf_serial from cstwh inner join cname on cs_ref=cn_ref inner join cfact on cf_code=cn_fact where cstwh.state=1");
            }
            else
            {
                dataSet = SGeneralDatabase.GetDataSet("Select cs_ref,cs_whar,cs_instock,cf_batch,cf_serial from cstwh inner join cname on cs_ref=cn_ref inner join cfact on cf_code=cn_fact");
            }
            foreach (System.Data.DataRow row in dataSet.Tables[0].Rows)
            {
                string warehouse = row["cs_whar"].ToString().Trim();
                string stockItem = row["cs_ref"].ToString().Trim();

                double qtyInWhse = double.Parse(row["cs_instock"].ToString());
                // Sums every serial and batch entry already found for this ref and warehouse. For
                // example, 10 in stock with batch remainders 6 and 3 leaves 1 unassigned.
                double allocated = I.FindAll(x => x.Warehouse == warehouse && x.StockRef == stockItem).Sum(x => x.Qty);
                if (allocated < qtyInWhse)
                {
                    // Non-traceable rows get "-", which matches neither flag, so they never add a
                    // remainder.
                    string thisTraceableType = (bool)row["cf_batch"] ? "B" : (bool)row["cf_serial"] ? "S" : "-";
                    if ((thisTraceableType == "S" && incUnassignedSerials == true) || (thisTraceableType == "B" && incUnassignedBatches == true))
                    {
                        newTraceable = new TraceableItemValid();
                        newTraceable.StockRef = stockItem;
                        newTraceable.Warehouse = warehouse;
                        newTraceable.Qty = qtyInWhse - allocated;
                        // A stock ref with any mismatched batch, in any warehouse, gets no
                        // remainder entry.
                        if (!MismatchedBatchItems.Exists(x => x == newTraceable.StockRef))
                        {
                            I.Add(newTraceable);
                        }
                    }
                }
            }
            return I;
        }

        /// <summary>
        /// Totals the quantity per stock ref and batch in cbatch and in csplit, merges the two
        /// lists and returns only the pairs whose totals are not equal. For example, cbatch 10
        /// against csplit 8 is kept. A csplit total of 5 with no cbatch row is kept with BatchQty
        /// 0. A total of 7 in both is dropped.
        /// </summary>
        static System.Collections.Generic.List<BatchSplitMismatch> GetMismatchedBatches()
        {
            System.Data.DataSet dataSetBatch, dataSetSplit;
            System.Collections.Generic.List<BatchSplitMismatch> I = new System.Collections.Generic.List<BatchSplitMismatch>();

            BatchSplitMismatch newBatch;

            if (OperaIsSQL)
            {
                dataSetBatch = SGeneralDatabase.GetDataSet("Select cb_cnref,cb_cubref,SUM(cb_qty) as cb_tot from cbatch where state=1 GROUP BY cb_cnref,cb_cubref");
                dataSetSplit = SGeneralDatabase.GetDataSet("Select cz_cnref,cz_cubref,SUM(cz_qty) as cz_tot from csplit where state=1 GROUP BY cz_cnref,cz_cubref");
            }
            else
            {
                dataSetBatch = SGeneralDatabase.GetDataSet("Select cb_cnref,cb_cubref,SUM(cb_qty) as cb_tot from cbatch GROUP BY cb_cnref,cb_cubref");
                dataSetSplit = SGeneralDatabase.GetDataSet("Select cz_cnref,cz_cubref,SUM(cz_qty) as cz_tot from csplit GROUP BY cz_cnref,cz_cubref");
            }
            foreach (System.Data.DataRow row in dataSetBatch.Tables[0].Rows)
            {
                newBatch = new BatchSplitMismatch
                {
                    StockRef = row["cb_cnref"].ToString().Trim(),
                    BatchNumber = row["cb_cubref"].ToString().Trim(),
                    BatchQty = double.Parse(row["cb_tot"].ToString()),
                    SplitQty = 0.0
                };
                I.Add(newBatch);
            }
            double qty;
            BatchSplitMismatch foundBatch;
            foreach (System.Data.DataRow row in dataSetSplit.Tables[0].Rows)
            {
                string splitStockRef = row["cz_cnref"].ToString().Trim();
                string splitBatchNumber = row["cz_cubref"].ToString().Trim();
                qty = double.Parse(row["cz_tot"].ToString());
                if (I.Exists(x => x.StockRef == splitStockRef && x.BatchNumber == splitBatchNumber))
                {
                    // The list holds structs, so Find returns a copy. The copy gets the split
                    // total, the old entry is removed and the copy is added back in its place.
                    foundBatch = I.Find(x => x.StockRef == splitStockRef && x.BatchNumber == splitBatchNumber);
                    foundBatch.SplitQty = qty;
                    I.RemoveAll(x => x.StockRef == splitStockRef && x.BatchNumber == splitBatchNumber);
                    I.Add(foundBatch);
                }
                else
                {
                    newBatch = new BatchSplitMismatch
                    {
                        StockRef = splitStockRef,
                        BatchNumber = splitBatchNumber,
                        BatchQty = 0.0,
                        SplitQty = qty
                    };
                    I.Add(newBatch);
                }
            }
            // Totals are compared exactly as doubles.
            I = I.FindAll(x => x.BatchQty != x.SplitQty);
            return I;
        }

        /// <summary>
        /// Lists the serials for one ref and warehouse in the given company that are not issued,
        /// returned or discarded, with their location. Returns an empty list for an unknown company
        /// and leaves the connection unchanged. The SQL form quotes through the ToSQL extension,
        /// the other form through ToVfpLiteral.
        /// </summary>
        static public System.Collections.Generic.List<OperaSerialNumber> ReadSerialNumbers(int systemNumber, string companyCode, string stockRef, string warehouseRef)
        {
            System.Collections.Generic.List<OperaSerialNumber> I = new System.Collections.Generic.List<OperaSerialNumber>();
            OperaCompany operaCompany;

            if (Companies.Exists(x => x.CompanyCode == companyCode && x.SystemNumber == systemNumber))
            {
                operaCompany = Companies.Find(x => x.CompanyCode == companyCode && x.SystemNumber == systemNumber);
                SGeneralDatabase.SetConnectionstring(operaCompany.Connectionstring);
                System.Data.DataSet dataSet;
                if (OperaIsSQL)
                {
                    dataSet = SGeneralDatabase.GetDataSet("Select ce_cusref,ce_loc from cserno where ce_cnref=" + stockRef.ToSQL() + " and ce_issued=0 and ce_return=0 and ce_discard=0 and ce_cwref=" + warehouseRef.ToSQL() + " and state=1");
                }
                else
                {
                    dataSet = SGeneralDatabase.GetDataSet("Select ce_cusref,ce_loc from cserno where ce_cnref=" + ToVfpLiteral(stockRef) + " and ce_issued=.F. and ce_return=.F. and ce_discard=.F. and ce_cwref=" + ToVfpLiteral(warehouseRef));
                }
                OperaSerialNumber newSer;
                foreach (System.Data.DataRow row in dataSet.Tables[0].Rows)
                {
                    newSer = new OperaSerialNumber
                    {
                        SerialNumber = row["ce_cusref"].ToString().Trim(),
                        Location = row["ce_loc"].ToString().Trim()
                    };
                    I.Add(newSer);
                }
                dataSet.Dispose();
            }
            return I;
        }

        /// <summary>
        /// Lists the batch splits for one ref and warehouse with their remaining quantity. It skips
        /// non-positive quantities unless zeroQtyBatches is set, and skips any batch in
        /// mismatchedBatches. That list must already have been filled by ReadStockItems, and it
        /// reflects whichever company that run read.
        /// </summary>
        static public System.Collections.Generic.List<OperaBatchNumber> ReadBatchNumbers(int systemNumber, string companyCode, string stockRef, string warehouseRef, bool zeroQtyBatches)
        {
            System.Collections.Generic.List<OperaBatchNumber> I = new System.Collections.Generic.List<OperaBatchNumber>();
            OperaCompany operaCompany;

            if (Companies.Exists(x => x.CompanyCode == companyCode && x.SystemNumber == systemNumber))
            {
                operaCompany = Companies.Find(x => x.CompanyCode == companyCode && x.SystemNumber == systemNumber);
                SGeneralDatabase.SetConnectionstring(operaCompany.Connectionstring);
                System.Data.DataSet dataSet;
                if (OperaIsSQL)
                {
                    dataSet = SGeneralDatabase.GetDataSet("Select cz_cubref,cz_split,cz_loc,cz_qty-cz_qtyiss-cz_qtyret as cz_instock from csplit where cz_cnref=" + stockRef.ToSQL() + " and cz_cwref=" + warehouseRef.ToSQL() + " and state=1");
                }
                else
                {
                    dataSet = SGeneralDatabase.GetDataSet("Select cz_cubref,cz_split,cz_loc,cz_qty-cz_qtyiss-cz_qtyret as cz_instock from csplit where cz_cnref=" + ToVfpLiteral(stockRef) + " and cz_cwref=" + ToVfpLiteral(warehouseRef));
                }
                foreach (System.Data.DataRow row in dataSet.Tables[0].Rows)
                {
                    // The quantity is parsed before the object is built, so a value that is not a
                    // number throws even for a row that would be skipped.
                    if (zeroQtyBatches || double.Parse(row["cz_instock"].ToString().Trim()) > 0.0)
                    {
                        OperaBatchNumber newBatch = new OperaBatchNumber
                        {
                            BatchNumber = row["cz_cubref"].ToString().Trim(),
                            Split = int.Parse(row["cz_split"].ToString().Trim()),
                            Existing = double.Parse(row["cz_instock"].ToString().Trim()),
                            Location = row["cz_loc"].ToString().Trim()
                        };
                        if (!mismatchedBatches.Exists(x => x.StockRef == stockRef && x.BatchNumber == newBatch.BatchNumber))
                        {
                            I.Add(newBatch);
                        }
                    }
                }
                dataSet.Dispose();
            }
            return I;
        }

        /// <summary>
        /// Builds a Visual FoxPro string expression. Each quote closes the literal, adds CHR(39)
        /// and opens a new literal, so it's becomes 'it'+CHR(39)+'s'; null becomes ''.
        /// </summary>
        static private string ToVfpLiteral(string value)
        {
            return "'" + (value ?? string.Empty).Replace("'", "'+CHR(39)+'") + "'";
        }

        /// <summary>
        /// Maps the four known variant codes to display names; any other code gives an empty
        /// string.
        /// </summary>
        static internal string GetVariantDescription(string variant)
        {
            if (variant == "VFP") return "Opera II Enterprise";
            if (variant == "SQL") return "Opera II Enterprise SQL";
            if (variant == "VFP3") return "Opera 3";
            if (variant == "SQL3") return "Opera 3 SQL";
            return string.Empty;
        }

        /// <summary>
        /// Returns the client registry key for each known variant and an empty string for unknown
        /// codes, which makes the registry lookups come back empty.
        /// </summary>
        static private string GetVariantRegistryBaseClient(string variant)
        {
            if (variant == "VFP") return @"HKEY_LOCAL_MACHINE\SOFTWARE\Pegasus\Client VFP";
            if (variant == "SQL") return @"HKEY_LOCAL_MACHINE\SOFTWARE\Pegasus\Client SQL";
            if (variant == "VFP3") return @"HKEY_LOCAL_MACHINE\SOFTWARE\Pegasus\O3 Client VFP";
            if (variant == "SQL3") return @"HKEY_LOCAL_MACHINE\SOFTWARE\Pegasus\O3 Client SQL";
            return string.Empty;
        }

        /// <summary>
        /// The server key is the client key with every "Client" replaced by "Server".
        /// </summary>
        static private string GetVariantRegistryBaseServer(string variant)
        {
            return GetVariantRegistryBaseClient(variant).Replace("Client", "Server");
        }

        /// <summary>
        /// Reads the named value from the server key's System subkey, falling back to the client
        /// key's if that gave nothing. Registry.GetValue returns null when the key is missing, so
        /// ToString throws and the empty catch leaves the result empty. A missing value name yields
        /// the supplied empty default. An empty result therefore means not found.
        /// </summary>
        static public string GetOperaRegistrySetting(string variant, string setting)
        {
            string result = string.Empty;
            try
            {
                result = Microsoft.Win32.Registry.GetValue(GetVariantRegistryBaseServer(variant) + @"\System", setting, string.Empty).ToString();
            }
            catch
            {
            }
            if (result == string.Empty)
            {
                try
                {
                    result = Microsoft.Win32.Registry.GetValue(GetVariantRegistryBaseClient(variant) + @"\System", setting, string.Empty).ToString();
                }
                catch
                {
                }
            }
            return result;
        }

        /// <summary>
        /// Marks the selected StockItems as on a stocktake, using one importer session per
        /// warehouse, and asks the user whether to retry any failures. It then rereads which rows
        /// carry the active header's take id and resets GridSelect and Existing to match.
        /// </summary>
        static internal void BlockStockItems(int systemNumber, string companyCode)
        {
            bool mustAudit = SAudit.MustAudit("Writebacks");
            System.Collections.Generic.Dictionary<string, string> whseItems = new System.Collections.Generic.Dictionary<string, string>();
            string warehouseRef;
            System.Collections.Generic.Dictionary<string, string> retryItems;
            string dictValue;
            string messageText;
            int toList;
            OperaCompany operaCompany;
            System.Data.DataSet dataSet;
            COperaStockItem foundItem;
            bool retry;

            // One dictionary entry per warehouse that has selected items. The value is their refs,
            // each padded to 16 characters and joined with commas. For example, "ABC" and "XYZ"
            // give "ABC" plus 13 spaces, a comma, then "XYZ" plus 13 spaces.
            foreach (string whse in StockItems.FindAll(x => x.GridSelect).Select(x => x.WarehouseRef).Distinct())
            {
                warehouseRef = whse;
                dictValue = string.Empty;
                foreach (string stockRef in StockItems.FindAll(x => x.WarehouseRef == warehouseRef && x.GridSelect).Select(x => x.StockRef))
                {
                    dictValue += (dictValue == string.Empty ? string.Empty : ",") + stockRef.PadRight(16);
                }
                whseItems.Add(warehouseRef, dictValue);
            }

            retry = false;
            // Loops while warehouses remain to be marked and the dialog has not returned 0.
            while (whseItems.Count > 0 && retry == false)
            {
                // Each pass opens its own audit group when writeback auditing is on.
                if (mustAudit) SAudit.BeginGroup();
                retryItems = new System.Collections.Generic.Dictionary<string, string>();
                foreach (string key in whseItems.Keys)
                {
                    // The importer is set up and released around every warehouse. When
                    // InitWarehouse returns false, the warehouse is neither marked nor queued for
                    // retry.
                    SOperaImporter.InitImporter();
                    if (SOperaImporter.InitWarehouse(key.PadRight(4), "STCKTAKE", DateTime.Now, companyCode, systemNumber.ToString(), false))
                    {
                        dictValue = string.Empty;
                        dictValue = whseItems[key];
                        if (mustAudit)
                        {
                            SAudit.AddAuditLine(new CAuditLine("BlkA", string.Format("Marking for warehouse: {0}, items: {1}", key, dictValue.Replace(" ", string.Empty))) { Warehouse = key });
                        }
                        messageText = SOperaImporter.BlockItems(dictValue);
                        if (messageText != string.Empty)
                        {
                            // Any non-empty text from BlockItems queues the warehouse, and that
                            // text becomes the value passed to BlockItems on the next pass.
                            retryItems.Add(key, messageText);
                        }
                    }
                    SOperaImporter.ReleaseImporter();
                }
                whseItems = retryItems;
                if (whseItems.Count > 0)
                {
                    dictValue = string.Empty;
                    // The dialog lists at most 10 failed warehouses with their returned text,
                    // spaces stripped.
                    toList = Math.Min(10, whseItems.Count);
                    for (int i = 0; i < toList; i++)
                    {
                        dictValue = string.Format("{0}\n{1}\t{2}", dictValue, whseItems.Keys.ElementAt(i).Replace(" ", string.Empty), whseItems.Values.ElementAt(i).Replace(" ", string.Empty));
                    }
                    // A result of 0 (the first button) sets retry and ends the loop. Any other
                    // result leaves retry false, so the queued warehouses are tried again.
                    retry = SStandardDialogs.MessageBox("Stocktake", "One or more stock items could not be marked in Opera 3\nas being active on a stocktake:\n" + dictValue, new string[] { "Ignore", "Retry" }, 1) == 0;
                }
            }

            operaCompany = Companies.Find(x => x.CompanyCode == companyCode && x.SystemNumber == systemNumber);
            SGeneralDatabase.SetConnectionstring(operaCompany.Connectionstring);
            if (OperaIsSQL)
            {
                // Reading back by cs_takeid makes GridSelect show what the database now holds for
                // SGlobals.ActiveHeader rather than what was requested.
                dataSet = SGeneralDatabase.GetDataSet("Select cs_ref,cs_whar,cs_instock from cstwh where cs_takeid=" + SGlobals.ActiveHeader.ToSQL() + " and cstwh.state=1");
            }
            else
            {
                dataSet = SGeneralDatabase.GetDataSet("Select cs_ref,cs_whar,cs_instock from cstwh where cs_takeid=" + SGlobals.ActiveHeader.ToSQL());
            }
            // Every selection is cleared first, so items that failed to mark end up unselected.
            StockItems.ForEach(x => x.GridSelect = false);
            foreach (System.Data.DataRow dataSetItem in dataSet.Tables[0].Rows)
            {
                if (StockItems.Exists(x => x.StockRef == dataSetItem["cs_ref"].ToString().Trim() && x.WarehouseRef == dataSetItem["cs_whar"].ToString().Trim()))
                {
                    foundItem = StockItems.Find(x => x.StockRef == dataSetItem["cs_ref"].ToString().Trim() && x.WarehouseRef == dataSetItem["cs_whar"].ToString().Trim());
                    foundItem.GridSelect = true;
                    foundItem.Existing = double.Parse(dataSetItem["cs_instock"].ToString());
                }
            }
            dataSet.Dispose();
        }

        /// <summary>
        /// Clears the stocktake mark for the given refs in one warehouse, in its own importer
        /// session, and returns the text UnblockItems gives back.
        /// </summary>
        static internal string UnblockStockItems(int systemNumber, string companyCode, string warehouseRef, string stockRefs)
        {
            string result = string.Empty;

            SOperaImporter.InitImporter();
            SOperaImporter.InitWarehouse(warehouseRef.PadRight(4), "STCKTAKE", DateTime.Now, companyCode, systemNumber.ToString(), false);
            result = SOperaImporter.UnblockItems(stockRefs);
            SOperaImporter.ReleaseImporter();
            return result;
        }

        /// <summary>
        /// Returns the description of the first loaded item with this ref; only refs loaded into
        /// StockItems by the last ReadStockItems are found.
        /// </summary>
        static internal string StockItemDesc(string stockRef)
        {
            return StockItems.Find(x => x.StockRef == stockRef).StockDescription;
        }

        /// <summary>
        /// Takes the warehouse description from the first loaded item in that warehouse.
        /// </summary>
        static internal string WarehouseDesc(string warehouseRef)
        {
            return StockItems.Find(x => x.WarehouseRef == warehouseRef).WarehouseDescription;
        }

        /// <summary>
        /// Takes the category description from the first loaded item with that category code.
        /// </summary>
        static internal string CategoryDesc(string categoryRef)
        {
            return StockItems.Find(x => x.Category == categoryRef).CategoryDescription;
        }
    }
}
