/*
 * Keeps a static in-memory cache of one company's stock items and writes item changes back to the
 * StockItem table. LoadStockItemsForCompany must run first, because it records the active company
 * and refills the shared list, and every lookup reads only that list. AddStockItem inserts a row,
 * stamps the returned identity onto the object and adds it to the cache only when its company
 * matches the loaded one. UpdateStockItem writes the row and does not touch the cache.
 */
using System.Collections.Generic;
using System.Data;

namespace Pegasus.Stocktake
{
    class SStockItems
    {
        /// <summary>
        /// Shared by every method and emptied with Clear rather than reassigned, so a list already
        /// handed out by GetStockItems also sees later reloads and additions.
        /// </summary>
        static List<CStockItem> someStockItems = new List<CStockItem>();
        /// <summary>
        /// Company whose items are in the cache. It stays 0 until the first load, and AddStockItem
        /// compares new items against it.
        /// </summary>
        static int activeCompany = 0;

        internal static void LoadStockItemsForCompany(int companyID)
        {
            activeCompany = companyID;
            // Rows arrive ordered by it_ref, so the cache starts in reference order. Items added
            // later are appended at the end whatever their reference.
            string baseSQL = "select * from StockItem where it_companyid=" + companyID.ToString() + " order by it_ref";
            DataSet dataSource = SStocktakeDatabase.GetDataSet(baseSQL);
            // The cache is cleared only after the query returns, so if GetDataSet throws, the
            // previously cached items remain.
            someStockItems.Clear();
            CStockItem stockItem;
            foreach (DataRow row in dataSource.Tables[0].Rows)
            {
                stockItem = new CStockItem();
                // Field<T> throws on DBNull for non-nullable types such as int, decimal, bool and
                // byte, so those columns must hold values. LastCount is read as a nullable
                // DateTime, and string columns come back as null.
                stockItem.SetID(row.Field<int>("it_id"));
                stockItem.StockRef = row.Field<string>("it_ref");
                stockItem.Description = row.Field<string>("it_desc");
                stockItem.TolerancePC = row.Field<decimal>("it_tolpc");
                stockItem.ToleranceQty = row.Field<decimal>("it_tolno");
                stockItem.Unit = row.Field<string>("it_unit");
                stockItem.Category = row.Field<string>("it_cat");
                stockItem.Hazardous = row.Field<bool>("it_hazard");
                stockItem.Bonded = row.Field<bool>("it_bonded");
                stockItem.WeightEach = row.Field<decimal>("it_weightper");
                stockItem.VolumeEach = row.Field<decimal>("it_volper");
                stockItem.ValueEach = row.Field<decimal>("it_valper");
                stockItem.MinAcceptable = row.Field<decimal>("it_minacceptable");
                stockItem.MaxAcceptable = row.Field<decimal>("it_maxacceptable");
                stockItem.CountFrequency = row.Field<string>("it_countfrequency");
                stockItem.MinLife = row.Field<string>("it_minlife");
                stockItem.Turnover = row.Field<decimal>("it_turnover");
                stockItem.LastCount = row.Field<System.DateTime?>("it_lastcount");
                stockItem.Barcode = row.Field<string>("it_barcode");
                stockItem.Factor = row.Field<int>("it_factor");
                // Field<byte> needs the stored value to be a byte exactly, so a column of any
                // other numeric type would throw InvalidCastException.
                stockItem.DPs = row.Field<byte>("it_dps");
                stockItem.CompanyID = row.Field<int>("it_companyid");
                someStockItems.Add(stockItem);
            }
        }

        /// <summary>
        /// Returns the live cache list rather than a copy, so adding or removing items through it
        /// changes the cache.
        /// </summary>
        internal static List<CStockItem> GetStockItems()
        {
            return someStockItems;
        }
        /// <summary>
        /// Returns the first cached item with this ID, or null when none matches or nothing has
        /// been loaded.
        /// </summary>
        internal static CStockItem GetStockItem(int id)
        {
            if (someStockItems.Exists(x => x.ID == id))
            {
                return someStockItems.Find(x => x.ID == id);
            }
            return null;
        }
        /// <summary>
        /// String == compares ordinally and is case-sensitive, so 'abc' does not find 'ABC'. If
        /// references repeat, the first in list order wins.
        /// </summary>
        internal static CStockItem GetStockItem(string stockRef)
        {
            if (someStockItems.Exists(x => x.StockRef == stockRef))
            {
                return someStockItems.Find(x => x.StockRef == stockRef);
            }
            return null;
        }
        /// <summary>
        /// Falls back to the reference itself when it is not cached, so an unknown 'X1' comes back
        /// as 'X1' rather than null.
        /// </summary>
        internal static string GetStockDescriptionFromRef(string stockRef)
        {
            if (someStockItems.Exists(x => x.StockRef == stockRef))
            {
                return someStockItems.Find(x => x.StockRef == stockRef).StockRefAndDescription;
            }
            return stockRef;
        }
        /// <summary>
        /// Same fallback as above, but a match returns only Description, which is null if it_desc
        /// was null.
        /// </summary>
        internal static string GetStockDescriptionOnlyFromRef(string stockRef)
        {
            if (someStockItems.Exists(x => x.StockRef == stockRef))
            {
                return someStockItems.Find(x => x.StockRef == stockRef).Description;
            }
            return stockRef;
        }
        internal static int AddStockItem(CStockItem stockItem)
        {
            int returnID;
            System.Text.StringBuilder sql = new System.Text.StringBuilder(string.Empty);
            // Column names and the value Appends below must stay in the same order. it_id is
            // omitted because the ID comes back from RunCommandWithIdentity.
            sql.Append("Insert Into StockItem (it_ref,it_desc,it_tolpc,it_tolno,it_unit,it_cat,it_hazard,it_bonded,it_weightper,it_volper,it_valper,it_minacceptable,it_maxacceptable,it_countfrequency,it_minlife,it_turnover,it_lastcount,it_barcode, it_factor,it_dps,it_companyid) VALUES (");
            sql.Append(SUtilities.ToSQL(stockItem.StockRef)+ ",");
            sql.Append(SUtilities.ToSQL(stockItem.Description) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.TolerancePC) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.ToleranceQty) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.Unit) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.Category) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.Hazardous) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.Bonded) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.WeightEach) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.VolumeEach) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.ValueEach) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.MinAcceptable) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.MaxAcceptable) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.CountFrequency) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.MinLife) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.Turnover) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.LastCount) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.Barcode) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.Factor) + ",");
            // DPs is a byte and is passed to ToSQL explicitly as int.
            sql.Append(SUtilities.ToSQL<int>(stockItem.DPs) + ",");
            sql.Append(SUtilities.ToSQL(stockItem.CompanyID) + ")");
            returnID = SStocktakeDatabase.RunCommandWithIdentity(sql.ToString());
            // The new ID is written onto the caller's own object, which then enters the cache by
            // reference if its company is the loaded one. Otherwise the item is saved but not
            // cached.
            stockItem.SetID(returnID);
            if (activeCompany == stockItem.CompanyID)
                someStockItems.Add(stockItem);
            return returnID;
        }
        internal static int UpdateStockItem(CStockItem stockItem)
        {
            System.Text.StringBuilder sql = new System.Text.StringBuilder(string.Empty);
            // it_ref and it_companyid are not in the SET list, so changes to StockRef or CompanyID
            // are never saved by this method.
            sql.Append("Update StockItem SET ");
            sql.Append("it_desc=" + SUtilities.ToSQL(stockItem.Description) + ",");
            sql.Append("it_tolpc=" + SUtilities.ToSQL(stockItem.TolerancePC) + ",");
            sql.Append("it_tolno=" + SUtilities.ToSQL(stockItem.ToleranceQty) + ",");
            sql.Append("it_unit=" + SUtilities.ToSQL(stockItem.Unit) + ",");
            sql.Append("it_cat=" + SUtilities.ToSQL(stockItem.Category) + ",");
            sql.Append("it_hazard=" + SUtilities.ToSQL(stockItem.Hazardous) + ",");
            sql.Append("it_bonded=" + SUtilities.ToSQL(stockItem.Bonded) + ",");
            sql.Append("it_weightper=" + SUtilities.ToSQL(stockItem.WeightEach) + ",");
            sql.Append("it_volper=" + SUtilities.ToSQL(stockItem.VolumeEach) + ",");
            sql.Append("it_valper=" + SUtilities.ToSQL(stockItem.ValueEach) + ",");
            sql.Append("it_minacceptable=" + SUtilities.ToSQL(stockItem.MinAcceptable) + ",");
            sql.Append("it_maxacceptable=" + SUtilities.ToSQL(stockItem.MaxAcceptable) + ",");
            sql.Append("it_countfrequency=" + SUtilities.ToSQL(stockItem.CountFrequency) + ",");
            sql.Append("it_minlife=" + SUtilities.ToSQL(stockItem.MinLife) + ",");
            sql.Append("it_turnover=" + SUtilities.ToSQL(stockItem.Turnover) + ",");
            sql.Append("it_lastcount=" + SUtilities.ToSQL(stockItem.LastCount) + ",");
            sql.Append("it_barcode=" + SUtilities.ToSQL(stockItem.Barcode) + ",");
            sql.Append("it_factor=" + SUtilities.ToSQL(stockItem.Factor) + ",");
            sql.Append("it_dps=" + SUtilities.ToSQL<int>(stockItem.DPs) + " ");
            // The row is chosen by ID, so the item must carry an ID from a load or from
            // AddStockItem.
            sql.Append("WHERE it_id=" + SUtilities.ToSQL(stockItem.ID));
            // Passes back the count from RunCommandWithCount unchanged.
            return SStocktakeDatabase.RunCommandWithCount(sql.ToString());
        }
    }
}
