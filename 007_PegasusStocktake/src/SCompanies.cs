/*
 * Keeps an in-memory cache of Company rows from the stocktake database and runs the SQL that adds,
 * updates and deletes them. Either LoadAllCompanies overload rebuilds the shared list and the
 * SQLCompanyInList string together from a fresh query, and AddCompany and DeleteCompany keep the
 * list in step with the table afterwards. The lookup methods read only the cached list and never
 * query the database, so a load must run first or they find nothing. All state is static, so every
 * caller in the process sees the same cache.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Windows;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using System.Data;
using System.Linq;

namespace Pegasus.Stocktake
{
    // == Class SCompanies ==

    internal class SCompanies
    {
        #region Static Instance Properties

        /// <summary>
        /// Comma-separated co_id values of the loaded companies, e.g. "3,7,12"; empty when no
        /// company is loaded. Each load rebuilds it, and AddCompany appends the new id.
        /// </summary>
        public static string SQLCompanyInList { get; private set; }

        #endregion     // Instance Properties

        /// <summary>
        /// Shared cache filled by the load methods. GetAllCompanies hands out this same list, so
        /// changes a caller makes to it change the cache itself.
        /// </summary>
        private static List<CCompany> allCompanies = new List<CCompany>();

        #region Static Methods

        /// <summary>
        /// An instance constructor that resets the static id list, so creating any SCompanies
        /// object clears SQLCompanyInList even though the cached list is left as it is.
        /// </summary>
        public SCompanies()
        {
            SQLCompanyInList = string.Empty;
        }

        /// <summary>
        /// With ignoreVariantCheck true every Company row is loaded; otherwise only rows whose
        /// co_variant equals SGlobals.OperaVariant. Both orders are by system, then company letter.
        /// </summary>
        internal static void LoadAllCompanies(bool ignoreVariantCheck)
        {
            string strSQL;

            if (ignoreVariantCheck)
            {
                strSQL = "select * from Company order by co_system, co_company";

            }
            else
            {
                strSQL = "select * from Company where co_variant=" + SUtilities.ToSQL(SGlobals.OperaVariant) + " order by co_system, co_company";
            }
            
            DataSet ds = SStocktakeDatabase.GetDataSet(strSQL);
            // The list and the id string are cleared before the rows are read, so a reload
            // replaces the cache rather than adding to it.
            allCompanies.Clear();
            SQLCompanyInList = string.Empty;
            CCompany company;

            foreach (DataRow row in ds.Tables[0].Rows)
            {
                // The first id is added without a leading comma; later ids get one, giving "3",
                // then "3,7".
                SQLCompanyInList += ((SQLCompanyInList == string.Empty) ? string.Empty : ",") + row.Field<Int32>("co_id").ToString();
                company = new CCompany();
                company.SetID(row.Field<int>("co_id"));
                company.Variant = row.Field<string>("co_variant");
                company.CompanyLetter = row.Field<string>("co_company");
                company.CompanyName = row.Field<string>("co_name");
                company.CompanySystem = row.Field<int>("co_system");
                company.SystemName = row.Field<string>("co_sysname");
                company.ByBin = row.Field<bool>("co_bybin");
                company.ListSerial = row.Field<bool>("co_listserial");
                company.ShowExisting = row.Field<bool>("co_showexisting");
                company.AssignOperatives = row.Field<bool>("co_assignoperatives");
                // Nullable columns use Field with a nullable type so that a database NULL becomes
                // null; the non-nullable reads expect a value in every row.
                company.LastPartialDate = row.Field<DateTime?>("co_lastpartialdate");
                company.LastPartialID = row.Field<int?>("co_lastpartialid");
                company.LastFullDate = row.Field<DateTime?>("co_lastfulldate");
                company.LastFullID = row.Field<int?>("co_lastfullid");
                company.SheetTolPC = row.Field<decimal>("co_sheettolerancepc");
                company.ServerName = row.Field<string>("co_servername");
                company.DatabaseName = row.Field<string>("co_databasename");
                company.DBCPath = row.Field<string>("co_dbcpath");

                allCompanies.Add(company);
            }
        }

        /// <summary>
        /// Always filters by the current variant, then keeps only the rows whose two-digit system
        /// number followed by the company letter occurs in operaAllowedCompanies. For example,
        /// system 3 and company "A" give "03A", which passes if that text appears anywhere in the
        /// string.
        /// </summary>
        internal static void LoadAllCompanies(string operaAllowedCompanies)
        {
            string strSQL = "select * from Company where co_variant=" + SUtilities.ToSQL(SGlobals.OperaVariant) + " order by co_system, co_company";
            DataSet ds = SStocktakeDatabase.GetDataSet(strSQL);
            allCompanies.Clear();
            SQLCompanyInList = string.Empty;
            CCompany company;

            foreach (DataRow row in ds.Tables[0].Rows)
            {
                if(operaAllowedCompanies.Contains(string.Format("{0:00}{1}", row.Field<Int32>("co_system"), row.Field<string>("co_company"))))
                {
                    SQLCompanyInList += ((SQLCompanyInList == string.Empty) ? string.Empty : ",") + row.Field<Int32>("co_id").ToString();
                    company = new CCompany();
                    company.SetID(row.Field<int>("co_id"));
                    company.Variant = row.Field<string>("co_variant");
                    company.CompanyLetter = row.Field<string>("co_company");
                    company.CompanyName = row.Field<string>("co_name");
                    company.CompanySystem = row.Field<int>("co_system");
                    company.SystemName = row.Field<string>("co_sysname");
                    company.ByBin = row.Field<bool>("co_bybin");
                    company.ListSerial = row.Field<bool>("co_listserial");
                    company.ShowExisting = row.Field<bool>("co_showexisting");
                    company.AssignOperatives = row.Field<bool>("co_assignoperatives");
                    company.LastPartialDate = row.Field<DateTime?>("co_lastpartialdate");
                    company.LastPartialID = row.Field<int?>("co_lastpartialid");
                    company.LastFullDate = row.Field<DateTime?>("co_lastfulldate");
                    company.LastFullID = row.Field<int?>("co_lastfullid");
                    company.SheetTolPC = row.Field<decimal>("co_sheettolerancepc");
                    company.ServerName = row.Field<string>("co_servername");
                    company.DatabaseName = row.Field<string>("co_databasename");
                    company.DBCPath = row.Field<string>("co_dbcpath");

                    allCompanies.Add(company);
                }
            }
        }

        /// <summary>
        /// Builds an INSERT whose value list must stay in the same order as the column list. The
        /// variant written is SGlobals.OperaVariant, not company.Variant.
        /// </summary>
        internal static int AddCompany(CCompany company)
        {
            int id;
            StringBuilder strSQL = new StringBuilder(string.Empty);

            strSQL.Append("Insert Into Company (co_variant,co_company,co_name,co_system,co_sysname,co_bybin,co_listserial,co_showexisting,co_assignoperatives,co_lastpartialdate,co_lastpartialid,co_lastfulldate,co_lastfullid,co_sheettolerancepc,co_servername,co_databasename,co_dbcpath) VALUES (");
            strSQL.Append(SUtilities.ToSQL(SGlobals.OperaVariant) + ",");
            strSQL.Append(SUtilities.ToSQL(company.CompanyLetter) + ",");
            strSQL.Append(SUtilities.ToSQL(company.CompanyName) + ",");
            strSQL.Append(SUtilities.ToSQL(company.CompanySystem) + ",");
            strSQL.Append(SUtilities.ToSQL(company.SystemName) + ",");
            strSQL.Append(SUtilities.ToSQL(company.ByBin) + ",");
            strSQL.Append(SUtilities.ToSQL(company.ListSerial) + ",");
            strSQL.Append(SUtilities.ToSQL(company.ShowExisting) + ",");
            strSQL.Append(SUtilities.ToSQL(company.AssignOperatives) + ",");
            strSQL.Append(SUtilities.ToSQL(company.LastPartialDate) + ",");
            strSQL.Append(SUtilities.ToSQL(company.LastPartialID) + ",");
            strSQL.Append(SUtilities.ToSQL(company.LastFullDate) + ",");
            strSQL.Append(SUtilities.ToSQL(company.LastFullID) + ",");
            strSQL.Append(SUtilities.ToSQL(company.SheetTolPC) + ",");
            strSQL.Append(SUtilities.ToSQL(company.ServerName) + ",");
            strSQL.Append(SUtilities.ToSQL(company.DatabaseName) + ",");
            strSQL.Append(SUtilities.ToSQL(company.DBCPath) + ")");

            // The id returned for the insert is given to the company before it joins the cache, so
            // cached companies carry their database ids.
            id = SStocktakeDatabase.RunCommandWithIdentity(strSQL.ToString());
            company.SetID(id);
            SQLCompanyInList += ((SQLCompanyInList == string.Empty) ? string.Empty : ",") + id.ToString();
            allCompanies.Add(company);
            return id;
        }

        /// <summary>
        /// Writes only the name, the option flags, the last partial and full stocktake fields and
        /// the tolerance; variant, letter, system, system name and connection columns are left as
        /// stored. Returns the count of rows changed, 0 if no row has that co_id.
        /// </summary>
        internal static int UpdateCompany(CCompany company)
        {
            StringBuilder strSQL = new StringBuilder(string.Empty);

            strSQL.Append("Update Company SET ");
            strSQL.Append("co_name=" + SUtilities.ToSQL(company.CompanyName) + ",");
            strSQL.Append("co_bybin=" + SUtilities.ToSQL(company.ByBin) + ",");
            strSQL.Append("co_listserial=" + SUtilities.ToSQL(company.ListSerial) + ",");
            strSQL.Append("co_showexisting=" + SUtilities.ToSQL(company.ShowExisting) + ",");
            strSQL.Append("co_assignoperatives=" + SUtilities.ToSQL(company.AssignOperatives) + ",");
            strSQL.Append("co_lastpartialdate=" + SUtilities.ToSQL(company.LastPartialDate) + ",");
            strSQL.Append("co_lastpartialid=" + SUtilities.ToSQL(company.LastPartialID) + ",");
            strSQL.Append("co_lastfulldate=" + SUtilities.ToSQL(company.LastFullDate) + ",");
            strSQL.Append("co_lastfullid=" + SUtilities.ToSQL(company.LastFullID) + ",");
            strSQL.Append("co_sheettolerancepc=" + SUtilities.ToSQL(company.SheetTolPC) + " ");
            strSQL.Append("WHERE co_id=" + SUtilities.ToSQL(company.ID));

            return SStocktakeDatabase.RunCommandWithCount(strSQL.ToString());
        }

        internal static int DeleteCompany(int companyID)
        {
            // The company is removed from the cache only once the DELETE has removed its row, so
            // a failed delete leaves the cache matching the database.
            StringBuilder strSQL = new StringBuilder(string.Empty);

            strSQL.Append("DELETE FROM Company ");
            strSQL.Append("WHERE co_id=" + SUtilities.ToSQL(companyID));

            int rowsAffected = SStocktakeDatabase.RunCommandWithCount(strSQL.ToString());
            if (rowsAffected > 0)
                allCompanies.RemoveAll(delegate(CCompany x) { return x.ID == companyID; });
            return rowsAffected;
        }

        /// <summary>
        /// Returns the cached list itself, not a copy.
        /// </summary>
        internal static List<CCompany> GetAllCompanies()
        {
            return allCompanies;
        }

        /// <summary>
        /// Gives one "system|name" entry per distinct pair, with the system padded to two digits,
        /// e.g. system 2 named Main gives "02|Main". The padding makes system 2 sort before system
        /// 10; companies sharing both values produce a single entry.
        /// </summary>
        internal static List<string> GetAllSystems()
        {
            List<string> allSystems = new List<string>();

            foreach (CCompany company in allCompanies)
            {
                allSystems.Add(string.Format("{0:00}|{1}", company.CompanySystem, company.SystemName));
            }

            allSystems = allSystems.Distinct().ToList();
            allSystems.Sort();
            return allSystems;
        }

        /// <summary>
        /// Looks up by id in the cache only; returns null when no cached company matches.
        /// </summary>
        internal static CCompany GetCompany(int id)
        {
            return allCompanies.Find(delegate (CCompany x) { return x.ID == id; });
        }

        /// <summary>
        /// All three keys must match exactly; returns null when none does.
        /// </summary>
        internal static CCompany GetCompany(string operaVariant, int systemNumber, string companyLetter)
        {
            return allCompanies.Find(delegate (CCompany x) { return x.Variant == operaVariant && x.CompanySystem == systemNumber && x.CompanyLetter == companyLetter; });
        }

        internal static bool CompanyExists(string operaVariant, int systemNumber, string companyLetter)
        {
            return allCompanies.Exists(delegate (CCompany x) { return x.Variant == operaVariant && x.CompanySystem == systemNumber && x.CompanyLetter == companyLetter; });
        }

        /// <summary>
        /// True when any cached company has a system number above 0; false for an empty cache.
        /// </summary>
        internal static bool IsMultiSystem()
        {
            return allCompanies.Exists(delegate (CCompany x) { return x.CompanySystem > 0; });
        }

        #endregion     // Methods
    }
}
