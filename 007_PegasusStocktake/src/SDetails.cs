/*
 * Caches the StocktakeDetail rows of one stocktake header and runs the SQL that adds, updates and
 * deletes single detail rows. LoadDetailsForHeader replaces the cache with that header's rows, and
 * the Get methods filter the cache without going to the database. CWorksheet.Recalc reads its
 * lines through GetDetailsOnWorksheet, so its status is only right once the details for the
 * worksheet's header are loaded. AddDetail and DeleteDetail change the cache together with the
 * table, while UpdateDetail writes only to the database.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Windows;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using System.Data;

namespace Pegasus.Stocktake
{
    // == Class SDetails ==

    internal class SDetails
    {
        #region Static Methods

        /// <summary>
        /// Holds the details of a single header at a time, in st_id order after a load.
        /// </summary>
        static List<CDetail> someDetails = new List<CDetail>();
        /// <summary>
        /// Header whose rows were last loaded; 0 until the first load.
        /// </summary>
        static int activeHeader = 0;

        internal static void LoadDetailsForHeader(int headerID)
        {
            activeHeader = headerID;
            // Clearing first means details from a previously loaded header never mix with this
            // one.
            someDetails.Clear();
            string strSQL = "select * from StocktakeDetail where st_header=" + headerID.ToString() + " order by st_id";
            DataSet ds = SStocktakeDatabase.GetDataSet(strSQL);
            CDetail detail;

            foreach (DataRow row in ds.Tables[0].Rows)
            {
                detail = new CDetail();
                detail.SetID(row.Field<Int32>("st_id"));
                detail.HeaderID = row.Field<Int32>("st_header");
                // Field<T> requires T to match the column's type exactly, so st_sub is read as
                // Int16 and st_dps as byte.
                detail.SubID = row.Field<Int16>("st_sub");
                detail.SummaryID = row.Field<Int32>("st_summary");
                detail.TraceablelID = row.Field<Int32?>("st_batchserial");
                detail.TraceableText = row.Field<string>("st_batchserialtext");
                detail.Operative = row.Field<string>("st_operative");
                detail.StockRef = row.Field<string>("st_cnref");
                detail.Warehouse = row.Field<string>("st_whar");
                detail.Bin = row.Field<string>("st_bin");
                detail.Dropped = row.Field<bool>("st_dropped");
                detail.Unit = row.Field<string>("st_unit");
                detail.Existing = row.Field<Decimal>("st_existing");
                detail.Counted = row.Field<Decimal?>("st_count");
                detail.Entered = row.Field<DateTime?>("st_entered");
                detail.Observations = row.Field<string>("st_observations");
                detail.CountedExpired = row.Field<Decimal?>("st_qtylifeexpired");
                detail.CountedNearExpiry = row.Field<Decimal?>("st_qtynearexpiry");
                detail.MinLife = row.Field<string>("st_minlife");
                detail.CountedUnusableOther = row.Field<Decimal?>("st_qtyunusableother");
                detail.RecordedTime = row.Field<DateTime?>("st_recordedtime");
                detail.Submitted = row.Field<bool>("st_submitted");
                detail.Accepted = row.Field<bool>("st_accepted");
                detail.Description = row.Field<string>("st_description");
                detail.Barcode = row.Field<string>("st_barcode");
                detail.TraceBarcode = row.Field<string>("st_tracebarcode");
                detail.Factor = row.Field<int>("st_factor");
                detail.DPs = row.Field<byte>("st_dps");
                detail.Status = row.Field<string>("st_status");
                // Built after Factor and DPs are set, as both quantities use them; a null Counted
                // stays null through the cast to double?.
                detail.QtyCounted = new CQty((double?)detail.Counted, detail.Factor, detail.DPs);
                detail.QtyExisting = new CQty((double)detail.Existing, detail.Factor, detail.DPs);

                someDetails.Add(detail);
            }
        }

        internal static List<CDetail> GetDetails()
        {
            return someDetails;
        }

        /// <summary>
        /// FindAll returns a new list, empty when nothing matches, so callers may change it without
        /// touching the cache.
        /// </summary>
        internal static List<CDetail> GetDetailsOnSummary(int summaryID)
        {
            return someDetails.FindAll(delegate (CDetail x) { return x.SummaryID == summaryID; });
        }

        /// <summary>
        /// Matches on the worksheet's sub number within the loaded header only.
        /// </summary>
        internal static List<CDetail> GetDetailsOnWorksheet(Int16 subID)
        {
            return someDetails.FindAll(delegate (CDetail x) { return x.SubID == subID; });
        }
        /// <summary>
        /// The INSERT's value order must match its column list; DPs is widened to int for ToSQL.
        /// The returned id is set on the detail before it is added to the cache.
        /// </summary>
        internal static int AddDetail(CDetail detail)
        {
            int id;
            StringBuilder strSQL = new StringBuilder(string.Empty);

            strSQL.Append("Insert Into StocktakeDetail (st_header,st_sub,st_summary,st_batchserial,st_batchserialtext, st_operative,st_cnref,st_whar,st_bin,st_dropped,st_unit,st_existing,st_count,st_entered, st_observations,st_qtylifeexpired,st_qtynearexpiry, st_minlife,st_qtyunusableother,st_recordedtime,st_submitted,st_accepted, st_description,st_barcode,st_tracebarcode,st_factor,st_dps,st_status) VALUES (");
            strSQL.Append(SUtilities.ToSQL(detail.HeaderID) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.SubID) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.SummaryID) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.TraceablelID) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.TraceableText) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Operative) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.StockRef) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Warehouse) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Bin) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Dropped) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Unit) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Existing) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Counted) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Entered) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Observations) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.CountedExpired) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.CountedNearExpiry) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.MinLife) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.CountedUnusableOther) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.RecordedTime) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Submitted) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Accepted) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Description) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Barcode) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.TraceBarcode) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Factor) + ",");
            strSQL.Append(SUtilities.ToSQL<int>(detail.DPs) + ",");
            strSQL.Append(SUtilities.ToSQL(detail.Status) + ")");

            id = SStocktakeDatabase.RunCommandWithIdentity(strSQL.ToString());
            detail.SetID(id);
            someDetails.Add(detail);
            return id;
        }

        /// <summary>
        /// Rewrites only the counting, summary, operative, flag and status columns; header, sub,
        /// stock, location, unit and barcode columns keep their stored values. Returns the number
        /// of rows changed.
        /// </summary>
        internal static int UpdateDetail(CDetail detail)
        {
            StringBuilder strSQL = new StringBuilder(string.Empty);

            strSQL.Append("Update StocktakeDetail SET ");
            strSQL.Append("st_operative=" + SUtilities.ToSQL(detail.Operative) + ",");
            strSQL.Append("st_summary=" + SUtilities.ToSQL(detail.SummaryID) + ",");
            strSQL.Append("st_dropped=" + SUtilities.ToSQL(detail.Dropped) + ",");
            strSQL.Append("st_count=" + SUtilities.ToSQL(detail.Counted) + ",");
            strSQL.Append("st_entered=" + SUtilities.ToSQL(detail.Entered) + ",");
            strSQL.Append("st_observations=" + SUtilities.ToSQL(detail.Observations) + ",");
            strSQL.Append("st_qtylifeexpired=" + SUtilities.ToSQL(detail.CountedExpired) + ",");
            strSQL.Append("st_qtynearexpiry=" + SUtilities.ToSQL(detail.CountedNearExpiry) + ",");
            strSQL.Append("st_qtyunusableother=" + SUtilities.ToSQL(detail.CountedUnusableOther) + ",");
            strSQL.Append("st_recordedtime=" + SUtilities.ToSQL(detail.RecordedTime) + ",");
            strSQL.Append("st_submitted=" + SUtilities.ToSQL(detail.Submitted) + ",");
            strSQL.Append("st_accepted=" + SUtilities.ToSQL(detail.Accepted) + ",");
            strSQL.Append("st_status=" + SUtilities.ToSQL(detail.Status) + " ");
            strSQL.Append("WHERE st_id=" + SUtilities.ToSQL(detail.ID));

            return SStocktakeDatabase.RunCommandWithCount(strSQL.ToString());
        }

        internal static int DeleteDetail(CDetail detail)
        {
            // The id is kept first because the cache entry is removed before the SQL is built.
            int id = detail.ID;
            // Removal from the cache happens before the DELETE runs, so the detail is gone from
            // the cache whatever count the command returns.
            someDetails.Remove(detail);
            // Assigning null only clears this method's parameter; the caller's reference is
            // unaffected.
            detail = null;
            StringBuilder strSQL = new StringBuilder(string.Empty);

            strSQL.Append("DELETE FROM StocktakeDetail ");
            strSQL.Append("WHERE st_id=" + SUtilities.ToSQL(id));

            return SStocktakeDatabase.RunCommandWithCount(strSQL.ToString());
        }

        #endregion     // Methods
    }
}
