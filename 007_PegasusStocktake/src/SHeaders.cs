/*
 * Keeps a static cache of stocktake headers in step with the StocktakeHeader table, and creates
 * new stocktakes from the stock items selected in SOpera. LoadAllHeaders refills the cache, newest
 * first, for the companies in SCompanies.SQLCompanyInList; AddHeader inserts a row and caches it;
 * UpdateHeader writes back only the closing fields. CreateHeaderStocktake ties these together: it
 * finds or registers the company, inserts the header and blocks the stock items. It then builds a
 * summary with its batch or serial rows for each selected item, and if none is kept it deletes the
 * header and any company it registered. DeleteHeader removes a header with every child row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;

namespace Pegasus.Stocktake
{
    internal static class SHeaders
    {
        /// <summary>
        /// One list shared by every caller. It changes only through this class's methods or through
        /// the list that GetAllHeaders hands out.
        /// </summary>
        private static List<CHeader> allHeaders = new List<CHeader> ( );

        /// <summary>
        /// When the company list is empty, nothing is queried and the cache keeps whatever it held
        /// before.
        /// </summary>
        internal static void LoadAllHeaders()
        {
            if ( SCompanies.SQLCompanyInList != string.Empty )
            {
                // Sorted by descending sh_id, so the newest header comes first in the cache.
                string sql = "select * from StocktakeHeader where sh_companyid in (" + SCompanies.SQLCompanyInList + ") order by sh_id desc";
                DataSet data = SStocktakeDatabase.GetDataSet ( sql );
                // The cache is cleared only after the query returns, so a query that throws leaves
                // the previous cache in place.
                allHeaders.Clear ( );
                CHeader header;
                foreach ( DataRow headerRow in data.Tables[0].Rows )
                {
                    header = new CHeader();
                    // Field<T> throws on DBNull for every value type read here except the two
                    // nullable dates, and each column's stored type must match exactly, for
                    // example sh_year as short and sh_period as byte. String columns read DBNull
                    // as null.
                    header.SetID ( headerRow.Field<int> ( "sh_id" ) );
                    header.Description = headerRow.Field<string> ( "sh_description" );
                    header.HeaderType = headerRow.Field<string> ( "sh_type" );
                    header.HeaderYear = headerRow.Field<short> ( "sh_year" );
                    header.HeaderPeriod = headerRow.Field<byte> ( "sh_period" );
                    header.AssignOperatives = headerRow.Field<string> ( "sh_assignoperatives" );
                    header.ListSerial = headerRow.Field<bool> ( "sh_listserial" );
                    header.ShowExisting = headerRow.Field<bool> ( "sh_showexisting" );
                    header.ProcessValues = headerRow.Field<bool> ( "sh_processvalues" );
                    header.SheetTolerancePC = headerRow.Field<decimal> ( "sh_sheettolerancepc" );
                    header.ExpectedValue = headerRow.Field<decimal> ( "sh_expectedvalue" );
                    header.Started = headerRow.Field<DateTime?> ( "sh_started" );
                    header.Finished = headerRow.Field<DateTime?> ( "sh_finished" );
                    header.Completed = headerRow.Field<bool> ( "sh_completed" );
                    header.GrossValue = headerRow.Field<decimal> ( "sh_grossvalue" );
                    header.GrossAccuracy = headerRow.Field<decimal> ( "sh_grossaccuracy" );
                    header.NetAccuracy = headerRow.Field<decimal> ( "sh_netaccuracy" );
                    header.CompanyID = headerRow.Field<int> ( "sh_companyid" );
                    header.UseWarehouse = headerRow.Field<bool> ( "sh_usewarehouse" );
                    header.UseCategory = headerRow.Field<bool> ( "sh_usecategory" );
                    header.Status = headerRow.Field<string> ( "sh_status" );
                    allHeaders.Add ( header );
                }
            }
        }

        /// <summary>
        /// Returns the live cached list, not a copy, so a caller's changes to it change the cache.
        /// </summary>
        internal static List<CHeader> GetAllHeaders()
        {
            return allHeaders;
        }

        /// <summary>
        /// Returns null when no cached header has this ID, including headers that belong to
        /// companies outside the loaded list.
        /// </summary>
        internal static CHeader GetHeader ( int id )
        {
            return allHeaders.Find ( x => x.ID == id );
        }

        /// <summary>
        /// The header must not have been saved yet. The insert names every column except sh_id,
        /// whose value comes back as the identity and is fixed through SetID. A header that already
        /// has a different ID makes SetID throw after the row has been inserted, so the row is
        /// never cached.
        /// </summary>
        internal static int AddHeader ( CHeader header )
        {
            int newHeaderID;
            var sb = new StringBuilder ( string.Empty );
            sb.Append ( "Insert Into StocktakeHeader (sh_type, sh_year, sh_period, sh_assignoperatives, sh_listserial, sh_showexisting, sh_processvalues, " );
            sb.Append ( "sh_sheettolerancepc, sh_expectedvalue, sh_started, sh_finished, sh_completed, sh_grossvalue, sh_grossaccuracy, sh_netaccuracy, sh_description, " );
            sb.Append ( "sh_companyid, sh_usewarehouse, sh_usecategory, sh_status ) VALUES (" );
            // Each value is turned into SQL text by its ToSQL extension, and the order of the
            // values must match the column list above.
            sb.Append ( header.HeaderType.ToSQL ( ) + "," );
            sb.Append ( header.HeaderYear.ToSQL ( ) + "," );
            sb.Append ( header.HeaderPeriod.ToSQL ( ) + "," );
            sb.Append ( header.AssignOperatives.ToSQL ( ) + "," );
            sb.Append ( header.ListSerial.ToSQL ( ) + "," );
            sb.Append ( header.ShowExisting.ToSQL ( ) + "," );
            sb.Append ( header.ProcessValues.ToSQL ( ) + "," );
            sb.Append ( header.SheetTolerancePC.ToSQL ( ) + "," );
            sb.Append ( header.ExpectedValue.ToSQL ( ) + "," );
            sb.Append ( header.Started.ToSQL ( ) + "," );
            sb.Append ( header.Finished.ToSQL ( ) + "," );
            sb.Append ( header.Completed.ToSQL ( ) + "," );
            sb.Append ( header.GrossValue.ToSQL ( ) + "," );
            sb.Append ( header.GrossAccuracy.ToSQL ( ) + "," );
            sb.Append ( header.NetAccuracy.ToSQL ( ) + "," );
            sb.Append ( header.Description.ToSQL ( ) + "," );
            sb.Append ( header.CompanyID.ToSQL ( ) + "," );
            sb.Append ( header.UseWarehouse.ToSQL ( ) + "," );
            sb.Append ( header.UseCategory.ToSQL ( ) + "," );
            sb.Append ( header.Status.ToSQL ( ) + ")" );
            newHeaderID = SStocktakeDatabase.RunCommandWithIdentity ( sb.ToString ( ) );
            header.SetID ( newHeaderID );
            allHeaders.Add ( header );
            return newHeaderID;
        }

        /// <summary>
        /// Writes only sh_finished, sh_completed and sh_status; any other change to the header
        /// stays in memory. Returns the number of affected rows, which is 0 when no row has this
        /// ID.
        /// </summary>
        internal static int UpdateHeader ( CHeader header )
        {
            var sb = new StringBuilder ( string.Empty );
            sb.Append ( "Update StocktakeHeader SET " );
            sb.Append ( "sh_finished=" + header.Finished.ToSQL ( ) + "," );
            sb.Append ( "sh_completed=" + header.Completed.ToSQL ( ) + "," );
            sb.Append ( "sh_status=" + header.Status.ToSQL ( ) + " " );
            sb.Append ( "WHERE sh_id=" + header.ID.ToSQL ( ) );
            return SStocktakeDatabase.RunCommandWithCount ( sb.ToString ( ) );
        }

        /// <summary>
        /// The steps depend on their order: the company must have its ID before the header is
        /// inserted, and the header must have its ID before the summaries refer to it. The items
        /// processed are the SOpera stock items whose GridSelect is set.
        /// </summary>
        internal static void CreateHeaderStocktake ( CHeader header, int systemNumber, string companyCode,
                                                     bool zeroQtyBatches, bool includeUnassignedBatches, bool includeUnassignedSerials )
        {
            bool itemsAdded = false;
            bool companyAdded = false;
            CCompany currentCompany = null;
            // A company not yet registered is built from the matching SOpera company and system
            // entries. Find returns null when neither matches, so both must exist there.
            if ( SCompanies.CompanyExists ( SGlobals.OperaVariant, systemNumber, companyCode ) )
            {
                currentCompany = SCompanies.GetCompany ( SGlobals.OperaVariant, systemNumber, companyCode );
            }
            else
            {
                var operaCompany = SOpera.Companies.Find ( x => x.CompanyCode == companyCode && x.SystemNumber == systemNumber );
                currentCompany = new CCompany();
                currentCompany.CompanyLetter = companyCode;
                currentCompany.CompanyName = operaCompany.CompanyName;
                currentCompany.CompanySystem = systemNumber;
                currentCompany.SystemName = SOpera.Systems.Find ( x => x.SystemNumber == systemNumber ).SystemName;
                currentCompany.DBCPath = operaCompany.DBCPath;
                currentCompany.ServerName = operaCompany.SQLServer;
                currentCompany.DatabaseName = operaCompany.SQLDatabase;
                currentCompany.Variant = SGlobals.OperaVariant;
                SCompanies.AddCompany ( currentCompany );
                companyAdded = true;
            }
            // Uses whatever ID currentCompany has after it was fetched or passed to AddCompany.
            header.CompanyID = currentCompany.ID;
            header.Started = DateTime.Now;
            header.Completed = false;
            // "P" is SGlobals.StocktakeStatus.InProgress.
            header.Status = "P";
            // Example: warehouse refs A, A and B give two distinct values, so UseWarehouse is
            // true, while a single warehouse gives false. The count covers all SOpera stock items,
            // not only the selected ones.
            header.UseWarehouse = SOpera.StockItems.Select ( x => x.WarehouseRef ).Distinct ( ).Count ( ) > 1;
            // Saved before any summary is built, so header.ID is set by the time the summaries
            // take it.
            AddHeader ( header );
            // Becomes the active header even if the stocktake is deleted again further down.
            SGlobals.ActiveHeader = header.ID;
            // The stock items are blocked before copying; an item that gives no summary is unblocked
            // below, so a rollback leaves none blocked.
            SOpera.BlockStockItems ( systemNumber, companyCode );
            // Loads this company's existing stock items so that GetStockItem below can match them
            // by StockRef.
            SStockItems.LoadStockItemsForCompany ( currentCompany.ID );
            var operaStockItems = SOpera.StockItems.FindAll ( x => x.GridSelect );
            foreach ( var item in operaStockItems )
            {
                bool thisItemWasUsed = false;
                // A known item has its description, unit and category refreshed and saved at once,
                // even if it later yields no summary. A new item is saved only when its summary is
                // kept.
                var thisStockItem = SStockItems.GetStockItem ( item.StockRef );
                if ( thisStockItem != null )
                {
                    thisStockItem.Description = item.StockDescription;
                    thisStockItem.Unit = item.Unit;
                    thisStockItem.Category = item.Category;
                    SStockItems.UpdateStockItem ( thisStockItem );
                }
                else
                {
                    thisStockItem = new CStockItem();
                    thisStockItem.Description = item.StockDescription;
                    thisStockItem.StockRef = item.StockRef;
                    thisStockItem.Unit = item.Unit;
                    thisStockItem.DPs = item.DPs;
                    thisStockItem.Factor = item.Factor;
                    thisStockItem.Category = item.Category;
                    thisStockItem.CompanyID = currentCompany.ID;
                    // Harnessing defaults.
                    thisStockItem.Barcode = string.Empty;
                    thisStockItem.Bonded = false;
                    thisStockItem.CountFrequency = "Q";
                    thisStockItem.Hazardous = false;
                    thisStockItem.MinLife = string.Empty;
                    // End of harness.
                }
                CSummary thisSummary = new CSummary();
                thisSummary.StockRef = item.StockRef;
                thisSummary.TraceableType = item.TraceableType;
                thisSummary.Warehouse = item.WarehouseRef;
                thisSummary.Bin = item.Bin;
                thisSummary.HeaderID = header.ID;
                // Factor and DPs come from the stored item, so an existing item keeps its saved
                // values rather than taking the current SOpera ones.
                thisSummary.Factor = thisStockItem.Factor;
                thisSummary.FactorSplit = item.FactorSplit;
                thisSummary.DPs = thisStockItem.DPs;
                thisSummary.Existing = ( decimal ) item.Existing;
                thisSummary.TolerancePC = item.TolerancePC;
                thisSummary.CostBasis = item.CostBasis;
                thisSummary.MinimumSubs = item.RequiredSheets;
                if ( thisSummary.TraceableType == SGlobals.TraceableTypes.Batch )
                {
                    var batchNumbers = SOpera.ReadBatchNumbers ( systemNumber, companyCode, thisSummary.StockRef, thisSummary.Warehouse, zeroQtyBatches );
                    decimal batchBalance = 0;
                    foreach ( var batchNumber in batchNumbers )
                    {
                        CBatchSerial batchSerial = new CBatchSerial();
                        batchSerial.Batch = batchNumber.BatchNumber;
                        batchSerial.Existing = ( decimal ) batchNumber.Existing;
                        batchSerial.Split = ( short ) batchNumber.Split;
                        batchSerial.Bin = batchNumber.Location;
                        batchSerial.TolerancePC = thisSummary.TolerancePC;
                        batchSerial.FactorSplit = thisSummary.FactorSplit;
                        thisSummary.AddTraceable ( batchSerial );
                        batchBalance += batchSerial.Existing;
                        thisItemWasUsed = true;
                    }
                    // Example: Existing 10 with batches of 4 and 3 gives batchBalance 7. With
                    // includeUnassignedBatches set and the item not in MismatchedBatchItems, a
                    // batch with an empty number and 3 units is added and the re-total gives 10;
                    // otherwise the re-total gives 7.
                    if ( batchBalance < thisSummary.Existing )
                    {
                        if ( includeUnassignedBatches )
                        {
                            if ( !SOpera.MismatchedBatchItems.Exists ( x => x == thisSummary.StockRef ) )
                            {
                                var newBatch = new CBatchSerial();
                                newBatch.Batch = string.Empty;
                                newBatch.Existing = thisSummary.Existing - batchBalance;
                                newBatch.Split = 1;
                                newBatch.Bin = thisSummary.Bin;
                                newBatch.TolerancePC = thisSummary.TolerancePC;
                                newBatch.FactorSplit = thisSummary.FactorSplit;
                                thisSummary.AddTraceable ( newBatch );
                                thisItemWasUsed = true;
                            }
                        }
                    }
                    //Regardless of whether we're adding an unspecific batch, we need to re-total all the batches for the summary in order to keep the numbers squared off.
                    thisSummary.Existing = thisSummary.TraceableNumbers.Sum ( x => (x as CBatchSerial).Existing );
                }
                // Each serial counts as one unit. Example: Existing 5 with 3 serials; with
                // includeUnassignedSerials set, a row of 2 with no serial number is added and
                // Existing stays 5, and without it Existing becomes 3.
                if ( thisSummary.TraceableType == SGlobals.TraceableTypes.Serial )
                {
                    var serialNumbers = SOpera.ReadSerialNumbers ( systemNumber, companyCode, thisSummary.StockRef, thisSummary.Warehouse );
                    decimal serialBalance = 0;
                    foreach ( var serialNumber in serialNumbers )
                    {
                        CBatchSerial batchSerial = new CBatchSerial();
                        batchSerial.SerialNo = serialNumber.SerialNumber;
                        batchSerial.Existing = 1;
                        batchSerial.Bin = serialNumber.Location;
                        thisSummary.AddTraceable ( batchSerial );
                        serialBalance++;
                        thisItemWasUsed = true;
                    }
                    if ( serialBalance < thisSummary.Existing )
                    {
                        if ( includeUnassignedSerials )
                        {
                            var newBatch = new CBatchSerial();
                            newBatch.Batch = string.Empty;
                            newBatch.Existing = thisSummary.Existing - serialBalance;
                            newBatch.Split = 1;
                            newBatch.Bin = thisSummary.Bin;
                            newBatch.TolerancePC = thisSummary.TolerancePC;
                            thisSummary.AddTraceable ( newBatch );
                            thisItemWasUsed = true;
                        }
                    }
                    if ( !includeUnassignedSerials )
                    {
                        thisSummary.Existing = serialBalance;
                    }
                }
                // An untracked item is always kept; a batch or serial item is kept only when at
                // least one row was added to it.
                if ( thisItemWasUsed || ( thisSummary.TraceableType == SGlobals.TraceableTypes.NotTraceable ) )
                {
                    // Harmless for an existing item, unless additional properties have been entered by a user!
                    if ( thisStockItem.ID <= 0 )
                    {
                        // A new item, with an ID not above zero, is saved here just before its
                        // summary.
                        SStockItems.AddStockItem ( thisStockItem );
                    }
                    SSummaries.AddSummary ( thisSummary );
                    itemsAdded = true;
                }
                else
                {
                    // An item that is not kept is unblocked again, keyed by its warehouse and its
                    // stock reference padded with spaces to 16 characters.
                    SOpera.UnblockStockItems ( systemNumber, companyCode, item.WarehouseRef, item.StockRef.PadRight ( 16 ) );
                }
            }
            // When no item was kept, the header rows are deleted and a company registered by this
            // call is removed. The stock items were already unblocked one by one in the loop.
            if ( !itemsAdded )
            {
                if ( companyAdded )
                {
                    SCompanies.DeleteCompany ( currentCompany.ID );
                }
                DeleteHeader ( header.ID );
                SStandardDialogs.MessageBoxOKOnly ( "Pegasus Stocktake", "Unable to include any of the selected items on the Stocktake.\nThe Stocktake has not been created." );
            }
        }

        /// <summary>
        /// Deletes the child tables before the header. Batch serials go before summaries, because
        /// they are found through the summary rows. The header also leaves the cached list.
        /// </summary>
        internal static void DeleteHeader ( int id )
        {
            var sb = new StringBuilder ( string.Empty );
            // StocktakeDetail and StocktakeSheets are matched directly on the header ID. All
            // statements go to the database as one command and run in the order listed.
            sb.AppendFormat ( "DELETE FROM StocktakeDetail WHERE st_header={0}\n\n", id );
            sb.AppendFormat ( "DELETE FROM BatchSerial WHERE tr_summary IN (SELECT ss_id FROM StocktakeSummary WHERE ss_header={0})\n\n", id );
            sb.AppendFormat ( "DELETE FROM StocktakeSheets WHERE sw_header={0}\n\n", id );
            sb.AppendFormat ( "DELETE FROM StocktakeSummary WHERE ss_header={0}\n\n", id );
            sb.AppendFormat ( "DELETE FROM Audit WHERE au_headerid={0}\n\n", id );
            sb.AppendFormat ( "DELETE FROM StocktakeHeader WHERE sh_id={0}\n", id );
            SStocktakeDatabase.RunCommandWithCount ( sb.ToString ( ) );
            // The cache entry is removed only after the command, so a command that throws leaves
            // the cache unchanged.
            allHeaders.RemoveAll ( x => x.ID == id );
        }
    }
}
