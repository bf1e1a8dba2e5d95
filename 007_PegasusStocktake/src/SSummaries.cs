/*
 * Keeps a static, in-memory cache of stocktake summary rows for one header, each with its
 * batch/serial child rows, and saves changes to the StocktakeSummary and BatchSerial tables
 * through SStocktakeDatabase. LoadSummariesForHeader sets the active header and refills the cache.
 * AddSummary, DeleteSummary and AddTraceableToSummary change the tables and keep the cache or the
 * summary's own list in step. WriteBackSummaries sends chosen counts to SOperaImporter one
 * warehouse at a time, marks summaries, details and traceable rows from the errors it returns, and
 * reports problems through the audit log and dialogs. ReleaseSummaries unblocks stock items
 * through SOpera per warehouse, then deletes or resets each summary that was not reported as a
 * failure.
 */
using GalaSoft.MvvmLight.Messaging;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// All members are static, so every caller in the program shares one cache and one active
    /// header.
    /// </summary>
    class SSummaries
    {
        /// <summary>
        /// Filled by LoadSummariesForHeader. GetSummaries returns this list itself, not a copy, so
        /// a caller that changes the returned list changes the cache.
        /// </summary>
        static List<CSummary> someSummaries = new List<CSummary>();
        /// <summary>
        /// Header whose summaries are in the cache. AddSummary compares against it to decide
        /// whether a new summary joins the cache. It holds 0 until the first load.
        /// </summary>
        static int activeHeader = 0;
        /// <summary>
        /// Passed to every SOperaImporter.AddItemForUpdate call in WriteBackSummaries. It is true
        /// only while ForceWriteBackSummaries is running.
        /// </summary>
        static bool forced = false;

        /// <summary>
        /// Replaces the cache with every StocktakeSummary row for headerID, ordered by ss_id. For
        /// each summary whose TraceableType is not "N" it runs one more query to load that
        /// summary's BatchSerial rows. Field&lt;T&gt; throws on a database null for any column read
        /// as a non-nullable value type (int, byte, double, decimal, bool, short), so those columns
        /// must hold values.
        /// </summary>
        internal static void LoadSummariesForHeader(int headerID)
        {
            // Load a new batch for the selected header and replace cached summaries
            activeHeader = headerID;

            // headerID is an int, so the query text is built only from its digits.
            string sqlCommand = "select * from StocktakeSummary where ss_header=" + headerID.ToString() + " order by ss_id";
            var record = SStocktakeDatabase.GetDataSet(sqlCommand);

            // The cache is cleared only after the query has returned, so a failing query leaves
            // the earlier summaries in place.
            someSummaries.Clear();
            foreach (DataRow row in record.Tables[0].Rows)
            {
                CSummary summary = new CSummary();

                summary.SetID(row.Field<int>("ss_id"));
                summary.HeaderID = row.Field<int>("ss_header");
                summary.SubsIssued = row.Field<Byte>("ss_subsissued");
                summary.SubsReturned = row.Field<Byte>("ss_subsreturned");
                summary.MinimumSubs = row.Field<Byte>("ss_minsubs");
                summary.Warehouse = row.Field<string>("ss_whar");
                summary.Bin = row.Field<string>("ss_bin");
                summary.StockRef = row.Field<string>("ss_cnref");
                summary.TraceableType = row.Field<string>("ss_traceabletype");
                summary.ItemValueEach = row.Field<double>("ss_itemvalueeach");
                // The counts, operatives, sub IDs and chosen values are read as nullable types or
                // strings, so a database null stays null instead of throwing.
                summary.Counted1 = row.Field<decimal?>("ss_count1");
                summary.Counted2 = row.Field<decimal?>("ss_count2");
                summary.Counted3 = row.Field<decimal?>("ss_count3");
                summary.Operative1 = row.Field<string>("ss_operative1");
                summary.Operative2 = row.Field<string>("ss_operative2");
                summary.Operative3 = row.Field<string>("ss_operative3");
                summary.Existing = row.Field<decimal>("ss_existing");
                summary.TolerancePC = row.Field<decimal>("ss_tolerancepc");
                summary.DiscrepancyPC = row.Field<decimal>("ss_discrepancypc");
                summary.DiscrepancyValue = row.Field<double>("ss_discrepancyvalue");
                summary.SubID1 = row.Field<short?>("ss_sub1");
                summary.SubID2 = row.Field<short?>("ss_sub2");
                summary.SubID3 = row.Field<short?>("ss_sub3");
                summary.Factor = row.Field<int>("ss_factor");
                summary.FactorSplit = row.Field<bool>("ss_factorsplit");
                summary.DPs = row.Field<Byte>("ss_dps");
                summary.Status = row.Field<string>("ss_status");
                summary.ChosenCount = row.Field<decimal?>("ss_chosencount");
                summary.ChosenSub = row.Field<Int16?>("ss_chosensub");
                summary.ChosenOperative = row.Field<string>("ss_chosenoperative");
                summary.CostBasis = row.Field<Byte>("ss_costbasis");
                // Always a non-null list, even for type "N", so later code can iterate or count it
                // without a null check.
                summary.TraceableNumbers = new List<CBatchSerial>();

                if (summary.TraceableType != "N")
                {
                    // One extra query per traceable summary. summary.ID was set from ss_id above,
                    // so it is the key that tr_summary refers to.
                    string sqlCommand1 = "select * from BatchSerial where tr_summary=" + summary.ID.ToString();
                    var record1 = SStocktakeDatabase.GetDataSet(sqlCommand1);

                    foreach (DataRow rowItem in record1.Tables[0].Rows)
                    {
                        CBatchSerial batchSerial = new CBatchSerial();
                        batchSerial.SetID(rowItem.Field<int>("tr_id"));
                        batchSerial.Batch = rowItem.Field<string>("tr_batch");
                        batchSerial.SerialNo = rowItem.Field<string>("tr_serial");
                        batchSerial.Split = rowItem.Field<Int16>("tr_split");
                        batchSerial.Existing = rowItem.Field<decimal>("tr_existing");
                        // QtyExisting and QtyChosen are built from the raw decimal together with
                        // summary.Factor and summary.DPs, so those summary fields must be read
                        // first, as they are above. A null chosen count is passed as a null
                        // double? rather than zero.
                        batchSerial.QtyExisting = new CQty((double)batchSerial.Existing, summary.Factor, summary.DPs);
                        batchSerial.Chosen = rowItem.Field<decimal?>("tr_chosencount");
                        batchSerial.QtyChosen = new CQty(batchSerial.Chosen == null ? null : (double?)(batchSerial.Chosen), summary.Factor, summary.DPs);
                        batchSerial.Bin = rowItem.Field<string>("tr_bin");
                        batchSerial.Status = rowItem.Field<string>("tr_status");

                        summary.TraceableNumbers.Add(batchSerial);
                    }
                }

                someSummaries.Add(summary);
            }
        }

        /// <summary>
        /// Inserts the summary, takes the identity returned by RunCommandWithIdentity as its ID,
        /// and adds it to the cache if it belongs to the active header. It then inserts all its
        /// traceable rows in one batched command and reads their new IDs back. Returns the new
        /// summary ID.
        /// </summary>
        internal static int AddSummary(CSummary summary)
        {
            // Called after details are first imported.
            // Create stocktake summary and add to current cached list
            int lastID;
            StringBuilder sqlCommand = new StringBuilder(string.Empty);

            // The column list and the appended values below are matched by position, so adding or
            // moving a column means changing both in the same order.
            sqlCommand.Append("Insert Into StocktakeSummary (ss_header,ss_subsissued,ss_subsreturned,ss_minsubs,ss_whar,ss_bin,ss_cnref,ss_traceabletype,ss_itemvalueeach,ss_count1,ss_count2,ss_count3,ss_operative1,ss_operative2,ss_operative3,ss_existing,ss_tolerancepc,ss_discrepancypc,ss_discrepancyvalue,ss_sub1,ss_sub2,ss_sub3,ss_factor,ss_factorsplit,ss_dps,ss_status,ss_chosencount,ss_chosensub,ss_chosenoperative,ss_costbasis) VALUES (");
            sqlCommand.Append(SUtilities.ToSQL(summary.HeaderID) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.SubsIssued) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.SubsReturned) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.MinimumSubs) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.Warehouse) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.Bin) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.StockRef) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.TraceableType) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.ItemValueEach) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.Counted1) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.Counted2) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.Counted3) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.Operative1) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.Operative2) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.Operative3) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.Existing) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.TolerancePC) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.DiscrepancyPC) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.DiscrepancyValue) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.SubID1) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.SubID2) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.SubID3) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.Factor) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.FactorSplit) + ",");
            // The type argument is given explicitly here, so DPs is formatted as an int.
            sqlCommand.Append(SUtilities.ToSQL<int>(summary.DPs) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.Status) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.ChosenCount) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.ChosenSub) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.ChosenOperative) + ",");
            sqlCommand.Append(SUtilities.ToSQL(summary.CostBasis) + ")");

            // The ID must be set on the summary before the traceable inserts, which use lastID as
            // tr_summary.
            lastID = SStocktakeDatabase.RunCommandWithIdentity(sqlCommand.ToString());
            summary.SetID(lastID);

            // A summary for another header is still inserted but is not cached. A later
            // LoadSummariesForHeader for that header would pick it up.
            if (activeHeader == summary.HeaderID)
                someSummaries.Add(summary);

            // Add any traceable numbers
            sqlCommand.Clear();
            // The StringBuilder is reused. Each traceable row adds one INSERT ended by a
            // semicolon, and all are sent in one RunCommandWithCount call. tr_chosencount is not
            // in the column list, so Chosen is not stored here.
            if (summary.TraceableNumbers.Count > 0)
            {
                foreach (CBatchSerial batchSerial in summary.TraceableNumbers)
                {
                    sqlCommand.Append("Insert Into BatchSerial (tr_summary,tr_batch,tr_serial,tr_split,tr_existing,tr_bin,tr_status) VALUES (");
                    sqlCommand.Append(SUtilities.ToSQL(lastID) + ",");
                    sqlCommand.Append(SUtilities.ToSQL(batchSerial.Batch) + ",");
                    sqlCommand.Append(SUtilities.ToSQL(batchSerial.SerialNo) + ",");
                    sqlCommand.Append(SUtilities.ToSQL(batchSerial.Split) + ",");
                    sqlCommand.Append(SUtilities.ToSQL(batchSerial.Existing) + ",");
                    sqlCommand.Append(SUtilities.ToSQL(batchSerial.Bin) + ",");
                    sqlCommand.Append(SUtilities.ToSQL(batchSerial.Status) + ");");
                }
                SStocktakeDatabase.RunCommandWithCount(sqlCommand.ToString());
                // The lines were inserted in list order, so their new IDs come back in that order.
                DataRowCollection ids = SStocktakeDatabase.GetDataSet("select tr_id from BatchSerial where tr_summary=? order by tr_id", lastID).Tables[0].Rows;
                // IDs are paired by position. With three traceable rows inserted and tr_id values
                // 41, 42 and 43 returned, row 0 gets 41, row 1 gets 42 and row 2 gets 43. lastID
                // is a new summary ID, so the rows found are those inserted just above.
                for (int i = 0; i < ids.Count; i++)
                    summary.TraceableNumbers[i].SetID(ids[i].Field<int>("tr_id"));
            }

            // If there were no traceable rows, only the summary row was written.
            return lastID;
        }

        /// <summary>
        /// Writes the editable summary columns and, for each traceable row, its status and chosen
        /// count as one batched command. Returns what RunCommandWithCount reports for that batch.
        /// Header, warehouse, bin, stock reference, traceable type, item value, existing quantity,
        /// factor, DPs and cost basis are not written, so in-memory changes to them are not saved
        /// here.
        /// </summary>
        internal static int UpdateSummary(CSummary summary)
        {
            int rowsAffected;
            StringBuilder sqlCommand = new StringBuilder(string.Empty);
            // Each column assignment ends with a comma except the last one before WHERE, which
            // ends with a space. Keep that pattern when adding columns.
            sqlCommand.Append("Update StocktakeSummary SET ");
            sqlCommand.Append("ss_subsissued=" + SUtilities.ToSQL(summary.SubsIssued) + ",");
            sqlCommand.Append("ss_subsreturned=" + SUtilities.ToSQL(summary.SubsReturned) + ",");
            sqlCommand.Append("ss_minsubs=" + SUtilities.ToSQL(summary.MinimumSubs) + ",");
            sqlCommand.Append("ss_count1=" + SUtilities.ToSQL(summary.Counted1) + ",");
            sqlCommand.Append("ss_count2=" + SUtilities.ToSQL(summary.Counted2) + ",");
            sqlCommand.Append("ss_count3=" + SUtilities.ToSQL(summary.Counted3) + ",");
            sqlCommand.Append("ss_operative1=" + SUtilities.ToSQL(summary.Operative1) + ",");
            sqlCommand.Append("ss_operative2=" + SUtilities.ToSQL(summary.Operative2) + ",");
            sqlCommand.Append("ss_operative3=" + SUtilities.ToSQL(summary.Operative3) + ",");
            sqlCommand.Append("ss_tolerancepc=" + SUtilities.ToSQL(summary.TolerancePC) + ",");
            sqlCommand.Append("ss_discrepancypc=" + SUtilities.ToSQL(summary.DiscrepancyPC) + ",");
            sqlCommand.Append("ss_discrepancyvalue=" + SUtilities.ToSQL(summary.DiscrepancyValue) + ",");
            sqlCommand.Append("ss_sub1=" + SUtilities.ToSQL(summary.SubID1) + ",");
            sqlCommand.Append("ss_sub2=" + SUtilities.ToSQL(summary.SubID2) + ",");
            sqlCommand.Append("ss_sub3=" + SUtilities.ToSQL(summary.SubID3) + ",");
            sqlCommand.Append("ss_status=" + SUtilities.ToSQL(summary.Status) + ",");
            sqlCommand.Append("ss_chosencount=" + SUtilities.ToSQL(summary.ChosenCount) + ",");
            sqlCommand.Append("ss_chosensub=" + SUtilities.ToSQL(summary.ChosenSub) + ",");
            sqlCommand.Append("ss_chosenoperative=" + SUtilities.ToSQL(summary.ChosenOperative) + " ");
            // The summary row is matched only by ss_id, so the summary must already have its ID
            // from a load or from AddSummary.
            sqlCommand.Append("WHERE ss_id=" + SUtilities.ToSQL(summary.ID) + ";");

            // Any traceable numbers to also update?
            foreach (CBatchSerial batchSerial in summary.TraceableNumbers)
            {
                // One UPDATE per traceable row, matched by tr_id and appended to the same command.
                // Only tr_status and tr_chosencount change.
                sqlCommand.Append("Update BatchSerial SET ");
                sqlCommand.Append("tr_status=" + SUtilities.ToSQL(batchSerial.Status) + ",");
                sqlCommand.Append("tr_chosencount=" + SUtilities.ToSQL(batchSerial.Chosen) + " ");
                sqlCommand.Append("WHERE tr_id=" + SUtilities.ToSQL(batchSerial.ID) + ";");
            }

            rowsAffected = SStocktakeDatabase.RunCommandWithCount(sqlCommand.ToString());
            return rowsAffected;
        }

        /// <summary>
        /// Removes the summary from the cache first. It then deals with each detail on the summary
        /// against the worksheets, and finally deletes the summary row and its BatchSerial rows in
        /// one command. Returns the RunCommandWithCount result for those deletes.
        /// </summary>
        internal static int DeleteSummary(CSummary summary)
        {
            // Called when all summary details are dropped.
            // Delete stocktake summary and remove from current cached list
            int summaryID = summary.ID;
            // GetDetailsOnSummary draws on the details loaded for SGlobals.ActiveHeader, which
            // this call refreshes before the lookup.
            SDetails.LoadDetailsForHeader(SGlobals.ActiveHeader);
            List<CDetail> detailsList = SDetails.GetDetailsOnSummary(summaryID);

            someSummaries.Remove(summary);

            // Update associated worksheets
            foreach (CDetail detail in detailsList)
            {
                // A detail whose sub has a printed worksheet is kept and reset: its count,
                // operative, notes and time are cleared, Dropped is set and its status becomes
                // "L". Otherwise the detail row is deleted.
                if (SWorksheets.GetWorksheets().Exists(x => x.Sub == detail.SubID && x.Printed == true))
                {
                    // Mark line for auto reassign
                    detail.Counted = null;
                    detail.Dropped = true;
                    detail.Operative = string.Empty;
                    detail.Observations = string.Empty;
                    detail.RecordedTime = null;
                    detail.Status = "L";
                    SDetails.UpdateDetail(detail);
                }
                else
                {
                    // Can remove it as not printed yet
                    SDetails.DeleteDetail(detail);
                }

                // The worksheet is found by sub with Find, which returns null if the detail is on
                // no worksheet; there is then nothing to recalculate. A worksheet left in status
                // "L" after recalculation is deleted.
                CWorksheet worksheet = SWorksheets.GetWorksheets().Find(x => x.Sub == detail.SubID);
                if (worksheet == null)
                    continue;
                // Recalc runs once for each detail, so a worksheet shared by several details of
                // this summary is recalculated and saved several times.
                worksheet.Recalc();
                if (worksheet.Status == "L")
                {
                    // no longer any lines remaining
                    SWorksheets.DeleteWorksheet(worksheet);
                }
                else
                {
                    SWorksheets.UpdateWorksheet(worksheet);
                }
            }

            // Now delete the summary itself
            StringBuilder sqlCommand = new StringBuilder(string.Empty);

            // Both deletes go in one command, removing the summary by ss_id and its batch/serial
            // rows by tr_summary.
            sqlCommand.Append("DELETE StocktakeSummary ");
            sqlCommand.Append("WHERE ss_id=" + SUtilities.ToSQL(summaryID) + ";");
            sqlCommand.Append("DELETE BatchSerial ");
            sqlCommand.Append("WHERE tr_summary=" + SUtilities.ToSQL(summaryID) + ";");

            return SStocktakeDatabase.RunCommandWithCount(sqlCommand.ToString());
        }

        /// <summary>
        /// Inserts one BatchSerial row under summary.ID, appends the item to the summary's list and
        /// returns the new tr_id. The returned ID is not set on traceableItem here. summary.ID must
        /// already be set, as it is after AddSummary or a load.
        /// </summary>
        internal static int AddTraceableToSummary(CSummary summary, CBatchSerial traceableItem)
        {
            // Add newly imported traceable stock
            int lastID;
            StringBuilder sqlCommand = new StringBuilder(string.Empty);

            sqlCommand.Append("Insert Into BatchSerial (tr_summary,tr_batch,tr_serial,tr_split,tr_existing,tr_bin,tr_status) VALUES (");
            sqlCommand.Append(SUtilities.ToSQL(summary.ID) + ",");
            sqlCommand.Append(SUtilities.ToSQL(traceableItem.Batch) + ",");
            sqlCommand.Append(SUtilities.ToSQL(traceableItem.SerialNo) + ",");
            sqlCommand.Append(SUtilities.ToSQL(traceableItem.Split) + ",");
            sqlCommand.Append(SUtilities.ToSQL(traceableItem.Existing) + ",");
            sqlCommand.Append(SUtilities.ToSQL(traceableItem.Bin) + ",");
            sqlCommand.Append(SUtilities.ToSQL(traceableItem.Status) + ");");

            // Chosen is not among the inserted columns, so a new traceable row starts with no
            // chosen count in the table.
            lastID = SStocktakeDatabase.RunCommandWithIdentity(sqlCommand.ToString());
            summary.TraceableNumbers.Add(traceableItem);
            return lastID;
        }

        /// <summary>
        /// Returns the cache list itself, so callers see and share every later change to it.
        /// </summary>
        internal static List<CSummary> GetSummaries()
        {
            return someSummaries;
        }

        /// <summary>
        /// Returns null when no cached summary has the ID. The list is searched twice, once with
        /// Exists and once with Find.
        /// </summary>
        internal static CSummary GetSummary(int id)
        {
            if (someSummaries.Exists(x => x.ID == id))
                return someSummaries.Find(x => x.ID == id);
            else
                return null;
        }

        internal static List<CSummary> GetSummaries(int sub)
        {
            // Matches a summary if any of its three sub slots equals sub. && binds tighter than
            // ||, so each slot's pair of tests is evaluated as a unit. For example, a summary with
            // SubID1 null and SubID2 = 5 matches sub 5 through the second pair.
            return someSummaries.FindAll(x => x.SubID1 == sub && x.SubID1 != null || x.SubID2 == sub && x.SubID2 != null || x.SubID3 == sub && x.SubID3 != null);
        }

        /// <summary>
        /// The shared forced flag is read inside WriteBackSummaries each time an item is queued, so
        /// it must be set before that call and cleared after it.
        /// </summary>
        internal static int ForceWriteBackSummaries(List<CSummary> summariesToWrite)
        {
            // We can't just pass the 'forced' parameter around, because it is
            // used by other sub-systems that do not want forced writebacks.
            forced = true;
            int result = WriteBackSummaries(summariesToWrite);
            forced = false;
            return result;
        }

        /// <summary>
        /// Sends chosen counts for the given summaries to SOperaImporter per warehouse, then marks
        /// each summary, its ready details and its traceable rows from the errors RunUpdates
        /// returned. Afterwards it recalculates worksheets, completes the active header if every
        /// cached summary is Finished, logs and shows any errors, and copies conflicts onto
        /// matching summaries as OperaIncrease. Returns the audit group ID when the user's answer
        /// selects it, otherwise 0.
        /// </summary>
        internal static int WriteBackSummaries(List<CSummary> summariesToWrite)
        {
            int result = 0;
            bool anyErrors = false;
            bool partialErrors = false;
            List<SOperaImporter.WritebackError> writebackErrors = new List<SOperaImporter.WritebackError>();
            // Reset at the start, so the conflict loop at the end reads only what has been added
            // during this call.
            SConflicts.Conflicts = new List<CConflict>();

            if (summariesToWrite.Count > 0)
            {
                // The importer is opened once only as a check and released at once; each warehouse
                // opens it again below. If this first open fails, nothing is written and no dialog
                // is shown, but the conflict loop and the final release still run.
                if (SOperaImporter.InitImporter())
                {
                    SOperaImporter.ReleaseImporter();

                    // The company letter and system come from the active header, so every summary
                    // passed in is written under that company.
                    string companyLetter = SCompanies.GetCompany(SHeaders.GetHeader(SGlobals.ActiveHeader).CompanyID).CompanyLetter;
                    string companySystem = SCompanies.GetCompany(SHeaders.GetHeader(SGlobals.ActiveHeader).CompanyID).CompanySystem.ToString();

                    // Each distinct warehouse gets its own InitWarehouse and RunUpdates. For
                    // summaries in warehouses A, B, A the loop runs twice: once for A with two
                    // summaries and once for B with one.
                    List<string> uniqueWarehouses = summariesToWrite.Select(x => x.Warehouse).Distinct().ToList();
                    foreach (string thisWarehouse in uniqueWarehouses)
                    {
                        SOperaImporter.InitImporter();
                        if (SOperaImporter.InitWarehouse(thisWarehouse, "STCKTAKE", DateTime.Now, companyLetter, companySystem, true))
                        {
                            foreach (CSummary summary in summariesToWrite.FindAll(x => x.Warehouse == thisWarehouse))
                            {
                                // A non-traceable item is queued as one quantity, and
                                // ChosenCount.Value throws if the count is null, so such summaries
                                // must have a chosen count. A traceable item queues one update per
                                // batch/serial row whose Status is "A" or empty, and Chosen must
                                // be set on each of those rows.
                                if (summary.TraceableType == "N")
                                {
                                    SOperaImporter.AddItemForUpdate(summary.StockRef, (double)summary.ChosenCount.Value, forced, summary.CostBasis);
                                }
                                else
                                {
                                    // This summary item contains 1 or more traceable numbers - need to send those as a new import
                                    foreach (CBatchSerial batchSerial in summary.TraceableNumbers.FindAll(x => x.Status == "A" || x.Status == ""))
                                    {
                                        // The traceable reference sent is batch followed by
                                        // serial, as the error match further down compares it.
                                        SOperaImporter.AddItemForUpdate(summary.StockRef, batchSerial.Batch + batchSerial.SerialNo,
                                            (int)batchSerial.Split, (double)batchSerial.Chosen.Value, batchSerial.Bin, forced, summary.CostBasis);
                                    }
                                }
                            }

                            // RunUpdates sends everything queued for this warehouse. Its errors
                            // are used for the marking below and are also added to writebackErrors
                            // for the audit log.
                            List<SOperaImporter.WritebackError> errors = SOperaImporter.RunUpdates();
                            writebackErrors.AddRange(errors);

                            // Perform any writebacks to database for this warehouse
                            foreach (CSummary summary in summariesToWrite.FindAll(x => x.Warehouse == thisWarehouse))
                            {
                                // Set when any detail or traceable row of this summary is marked
                                // "Z". It turns a successful summary status into "E" instead of
                                // "W".
                                bool partial = false;

                                // Perform any writebacks to database for this warehouse
                                List<CDetail> summaryDetails = SDetails.GetDetailsOnSummary(summary.ID);
                                // Only details that are IsReady and in this warehouse are marked
                                // or saved below.
                                var detailsList = summaryDetails.FindAll(x => x.IsReady == true && x.Warehouse == thisWarehouse);

                                // Traceable
                                foreach (CDetail detail in detailsList.FindAll(x => x.TraceableType != "N" ))
                                {
                                    // A non-temporary error naming this detail's stock reference
                                    // and traceable text sets the detail to "Z" and saves it at
                                    // once.
                                    if (errors.Exists(x => x.StockRef == detail.StockRef && x.TraceableRef == detail.TraceableText && x.IsTemporary == false))
                                    {
                                        // This detail was not updated on Opera and so a writeback was needed
                                        detail.Status = "Z";
                                        SDetails.UpdateDetail(detail);
                                        partial = true;
                                    }
                                }

                                // Parent batch / serial number
                                foreach (CBatchSerial traceable in summary.TraceableNumbers)
                                {
                                    // Traceable rows get "Z" in memory only. UpdateSummary below
                                    // saves that status, but only if one of the two status
                                    // branches runs.
                                    if (errors.Exists(x => x.StockRef == summary.StockRef && x.TraceableRef == (traceable.Batch + traceable.SerialNo) && x.IsTemporary == false))
                                    {
                                        // This traceable number was not updated on Opera and so a writeback was needed
                                        traceable.Status = "Z";
                                        partial = true;
                                    }
                                }

                                // Summary
                                if (errors.Exists(x => x.IsTemporary == false && (x.StockRef == summary.StockRef || x.StockRef == "*")))
                                {
                                    // Any non-temporary error for this stock reference, or for the
                                    // "*" wildcard, raises the error alert, even when the summary
                                    // is still marked as written back below.
                                    partialErrors = true;
                                }

                                // A summary with no error for its stock reference (or "*") that
                                // has an empty TraceableRef and PartialError false gets "E" if
                                // partial, else "W". Example: one rejected batch gives an error
                                // with a non-empty TraceableRef, so this test passes, partial is
                                // true and the status becomes "E". A non-temporary, non-partial
                                // error gives "Z". Otherwise the summary is left alone and
                                // anyErrors is set.
                                if (!errors.Exists(x => (x.StockRef == summary.StockRef || x.StockRef == "*") 
                                && (x.TraceableRef == string.Empty && x.PartialError == false)))
                                {
                                    // No errors on this summary sub so mark as written back
                                    summary.Status = partial ? "E" : "W";

                                    // Set detail rows as written back
                                    foreach (CDetail detail in detailsList)
                                    {
                                        // Details already marked "Z" above keep that status. Every
                                        // detail is saved either way.
                                        if (detail.Status != "Z")
                                            detail.Status = "W";
                                        SDetails.UpdateDetail(detail);
                                    }
                                    // GridSelect is cleared before UpdateSummary, which also saves
                                    // the traceable statuses set above.
                                    summary.GridSelect = false;
                                    UpdateSummary(summary);

                                }
                                else if (errors.Exists(x => x.IsTemporary == false && x.PartialError == false && (x.StockRef == summary.StockRef || x.StockRef == "*")))
                                {
                                    // Another error type  - mark this summary sub and detail rows as in error
                                    partialErrors = true;
                                    // Every ready detail is set to "Z" here, including any already
                                    // marked in the traceable pass.
                                    summary.Status = "Z";
                                    foreach (CDetail detail in detailsList)
                                    {
                                        detail.Status = "Z";
                                        SDetails.UpdateDetail(detail);
                                    }
                                    summary.GridSelect = false;
                                    UpdateSummary(summary);
                                }
                                else
                                {
                                    // Every error that matched the first test was temporary, so
                                    // nothing is saved for this summary and it keeps its current
                                    // status.
                                    anyErrors = true;
                                }
                            }
                        }
                        else
                        {
                            // Could not initialise opera - mark all items in warehouse bad
                            anyErrors = true;

                            // When InitWarehouse fails, nothing is queued for this warehouse.
                            // Without a nominal period message, one error covering all items is
                            // logged and the loop moves on to the next warehouse.
                            if (SOperaImporter.NominalPeriodError != string.Empty)
                            {
                                SStandardDialogs.MessageBoxOKOnly("Pegasus Stocktake", SOperaImporter.NominalPeriodError);
                                // A nominal period error ends the whole write-back at once and
                                // returns 0. Warehouses not yet processed, the worksheet
                                // recalculation, the header update and the conflict handling are
                                // all skipped; the importer opened for this warehouse is released.
                                SOperaImporter.ReleaseImporter();
                                return 0;
                            }

                            // This one entry stands for every item in the warehouse in the audit
                            // log and in the alert below.
                            writebackErrors.Add(new SOperaImporter.WritebackError(thisWarehouse, "ALL Items", string.Empty, true, "Unable to access Opera 3 database"));
                        }
                    }

                    // Update everything and reload
                    SWorksheets.RecalcAndUpdateWorksheets(summariesToWrite);

                    // Update main stocktake header status
                    if (GetSummaries().TrueForAll(x => x.Finished == true))
                    {
                        // All counted and written back - complete
                        CHeader header = SHeaders.GetHeader(SGlobals.ActiveHeader);
                        // The header is completed only when every summary in the cache, not just
                        // those written in this call, reports Finished.
                        header.Status = "W";
                        header.Finished = DateTime.Now;
                        header.Completed = true;
                        SHeaders.UpdateHeader(header);
                    }

                    // Show alert and audit log if errors were detected
                    if (anyErrors || partialErrors)
                    {
                        // The audit group is opened only when auditing of writebacks is on. Every
                        // collected error, from any warehouse, then becomes one line under a group
                        // line. Without auditing, only a plain OK message is shown and the result
                        // stays 0.
                        if (SAudit.MustAudit("Writebacks"))
                        {
                            // Create the errors in the audit log for viewing
                            int auditGID = SAudit.BeginGroup();
                            CAuditLine groupLine = new CAuditLine("WriF", "One or more problems while attempting to update Opera 3. Details follow.");
                            SAudit.AddAuditLine(groupLine);
                            foreach (SOperaImporter.WritebackError thisError in writebackErrors)
                            {
                                SAudit.AddAuditLine(new CAuditLine("WriF",
                                    string.Format("Warehouse: {0}, Item: {1}, Reason: {2}", thisError.Warehouse, thisError.StockRef, thisError.Message))
                                {
                                    HeaderID = SGlobals.ActiveHeader,
                                    Warehouse = thisError.Warehouse,
                                    StockRef = thisError.StockRef
                                });
                            }

                            // The message text depends on two importer flags: transacted errors
                            // with other errors, transacted errors alone, or no transacted errors.
                            string actionString;
                            // Show the alert box
                            if (SOperaImporter.HasTransactedErrors)
                            {
                                if (SOperaImporter.HasOtherErrors)
                                {
                                    actionString = "Some items could not be updated automatically.\n"
                                        + "This may be because the in-stock quantity for some items has changed\n"
                                        + "since they were selected for counting or items are locked in Opera 3.\n\n"
                                        + "Do you want to see the details in the audit log before entering the\n"
                                        + "quantities for those items with unexpected in-stock quantities?";
                                }
                                else
                                {
                                    actionString = "Some items could not be updated automatically.\n"
                                        + "The in-stock quantity for some items has changed since they were\n"
                                        + "selected for counting.\n\n"
                                        + "Do you want to see the details in the audit log before entering the quantities?";
                                }
                            }
                            else
                            {
                                actionString = "Some items could not be updated automatically.\n"
                                    + "This may be because some items are locked in Opera 3.\n\n"
                                    + "Do you want to see the details?";
                            }

                            // The method returns auditGID only when MessageBoxYesNo returns 0. Any
                            // other answer leaves the result at 0.
                            if (SStandardDialogs.MessageBoxYesNo("Pegasus Stocktake", actionString, SConstants.ePegMessageBoxDefault.First) == 0)
                            {
                                result = auditGID;
                            }
                        }
                        else
                        {
                            SStandardDialogs.MessageBoxOKOnly("Pegasus Stocktake", "Some items could not be updated automatically.");
                        }
                    }
                }
            }

            // Were any conflicts detected ?
            foreach (CConflict oneConflict in SConflicts.Conflicts)
            {
                // Each conflict is matched to the first summary with the same stock reference and
                // warehouse. Conflicts for summaries not in this batch are skipped.
                if (summariesToWrite.Exists(x => x.StockRef == oneConflict.StockRef && x.Warehouse == oneConflict.Warehouse))
                {
                    CSummary summary = summariesToWrite.Find(x => x.StockRef == oneConflict.StockRef && x.Warehouse == oneConflict.Warehouse);
                    if (summary.TraceableType == "N")
                    {
                        // For a non-traceable summary, the conflict's CountedPlusOpera raw
                        // quantity, or null, becomes the summary's OperaIncrease.
                        summary.OperaIncrease = oneConflict.CountedPlusOpera.QtyRaw == null ? null : (decimal?)oneConflict.CountedPlusOpera.QtyRaw;
                    }
                    else
                    {
                        // Just add the increased traceable quantity to the matching item
                        summary.OperaIncrease = new decimal(0);
                        // For a traceable summary, the summary's own increase is set to zero and
                        // the quantity goes to the batch/serial row whose ID equals the conflict's
                        // TraceableID. Each such conflict must name a row of this summary, because
                        // Find returns null when none matches.
                        CBatchSerial thisBatchSerial = summary.TraceableNumbers.Find(x => x.ID == oneConflict.TraceableID);
                        thisBatchSerial.OperaIncrease = oneConflict.CountedPlusOpera.QtyRaw == null ? null : (decimal?)oneConflict.CountedPlusOpera.QtyRaw;
                    }
                }
            }

            // Reached on every path except the nominal period return, including when
            // summariesToWrite is empty or the first open failed.
            SOperaImporter.ReleaseImporter();
            return result;
        }

        /// <summary>
        /// For each warehouse, asks SOpera.UnblockStockItems to unblock all of its stock
        /// references. Each summary not named in the returned failure text is then deleted (when
        /// delete is true) or set to status "Z" and saved. Returns false if any warehouse reported
        /// a failure. An audit group is begun first when writeback auditing is on.
        /// </summary>
        internal static bool ReleaseSummaries(List<CSummary> summariesToRelease, bool delete)
        {
            // Starts true and only ever changes to false. One failing warehouse makes the whole
            // call return false, but the other warehouses are still processed.
            bool fullyReleased = true;
            string failures = string.Empty;

            if (summariesToRelease.Count > 0)
            {
                string companyLetter = SCompanies.GetCompany(SHeaders.GetHeader(SGlobals.ActiveHeader).CompanyID).CompanyLetter;
                int companySystem = SCompanies.GetCompany(SHeaders.GetHeader(SGlobals.ActiveHeader).CompanyID).CompanySystem;
                List<string> uniqueWarehouses = summariesToRelease.Select(x => x.Warehouse).Distinct().ToList();
                if (SAudit.MustAudit("Writebacks"))
                {
                    SAudit.BeginGroup();
                }

                // Perform processing for each different warehouse
                foreach (string thisWarehouse in uniqueWarehouses)
                {
                    // Build array of string versions of stock refs for this warehouse
                    string[] items = summariesToRelease.FindAll(x => x.Warehouse == thisWarehouse).Select(x => x.StockRef.PadRight(16)).ToArray();

                    // Merge together with comma for use in remote procedure call
                    string allItems = string.Join(",", items);

                    // Each stock reference is padded to 16 characters and the results are joined
                    // with commas: "AB1" and "CD22" are sent as "AB1" plus 13 spaces, a comma,
                    // then "CD22" plus 12 spaces. An empty return means no item failed.
                    failures = SOpera.UnblockStockItems(companySystem, companyLetter, thisWarehouse, allItems);
                    if (failures != string.Empty)
                        fullyReleased = false;

                    // Spaces are stripped and the text is wrapped in commas so that only whole
                    // references match. A failure text of "CD22" padded with spaces becomes
                    // ",CD22,", so only a summary whose StockRef is exactly CD22 is skipped. An
                    // empty failure text becomes ",," and matches nothing, so every summary is
                    // processed.
                    failures = "," + failures.Replace(" ", string.Empty) + ",";

                    // Delete or release each summary (where it's not in the failures list)
                    foreach (CSummary summary in summariesToRelease.FindAll(x => x.Warehouse == thisWarehouse && !failures.Contains("," + x.StockRef + ",")))
                    {
                        if (delete)
                        {
                            // DeleteSummary also resets or deletes the summary's details and
                            // updates or deletes the worksheets they are on.
                            DeleteSummary(summary);
                        }
                        else
                        {
                            // Return count status back to ready state and update display
                            summary.Status = "Z";
                            // Only UpdateSummary's columns are saved, so the new status goes to
                            // the database together with the current counts and chosen values.
                            SSummaries.UpdateSummary(summary);
                        }
                    }
                }
            }

            return fullyReleased;
        }
    }
}
