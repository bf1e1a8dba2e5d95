namespace Pegasus.Stocktake
{
    using System;
    using System.Collections.Generic;
    using System.Data.OleDb;
    using System.Globalization;
    using System.Linq;

    /// <summary>
    /// The importer for the accounts data reached through its own connection (every variant but
    /// VFP3): marks and unmarks the stock/warehouse rows with the stocktake's id, and writes the
    /// counted quantities back. Problems are collected as "number|type|alias|recno|message" lines
    /// with the codes SOperaImporter reads.
    /// </summary>
    internal class COperaImportSQL : IOperaImportDLL
    {
        private struct UpdateItem
        {
            public string Item;
            public string Traceable;
            public int Split;
            public double Quantity;
        }

        private readonly List<string> errors = new List<string>();
        private readonly List<UpdateItem> updates = new List<UpdateItem>();
        private readonly HashSet<string> refused = new HashSet<string>();
        private OleDbConnection connection;
        private string warehouse = string.Empty;
        private DateTime when;
        private int stocktakeID;
        private string state = string.Empty;

        public bool OpenDLL()
        {
            errors.Clear();
            updates.Clear();
            refused.Clear();
            return true;
        }

        public bool CloseDLL()
        {
            connection?.Dispose();
            connection = null;
            return true;
        }

        /// <summary>
        /// The switches hold the system number; the company is looked up among SOpera's companies
        /// and its connection opened once to prove it.
        /// </summary>
        public bool Setup(string warehouse, string user, DateTime when, string company, string switches)
        {
            this.warehouse = warehouse.Trim();
            this.when = when.Date;
            stocktakeID = SGlobals.ActiveHeader;
            // The SQL data keeps every row version, the live one with state 1.
            state = SOpera.OperaIsSQL ? " and state=1" : string.Empty;
            int system;
            if (!int.TryParse(switches, out system) || !SOpera.Companies.Exists(x => x.CompanyCode == company && x.SystemNumber == system))
            {
                AddError("00000001", "E", company, "0", $"Company {company} in system {switches} is not available");
                return false;
            }

            // The companies' connections are opened for reading only; this one writes.
            connection = new OleDbConnection(SOpera.Companies.Find(x => x.CompanyCode == company && x.SystemNumber == system).Connectionstring.Replace("Mode=Read;", string.Empty));
            try
            {
                connection.Open();
                return true;
            }
            catch (Exception ex)
            {
                AddError("00000001", "E", company, "0", ex.Message);
                return false;
            }
            finally
            {
                connection.Close();
            }
        }

        /// <summary>
        /// Queues the count, unless the item left the warehouse or the stocktake, or (not forced)
        /// its quantity there changed since the stocktake read it.
        /// </summary>
        public bool AddItemForUpdate(string item, string traceableCode, int splitNumber, double quantity, string location, bool forced, byte costBasis)
        {
            string stockRef = item.Trim();
            string code = traceableCode.Trim();
            try
            {
                connection.Open();
                object takeID = Scalar(null, "Select cs_takeid from cstwh where cs_ref=? and cs_whar=?" + state, stockRef, warehouse);
                if (takeID == null || takeID == DBNull.Value)
                {
                    return Refuse(stockRef, "62500171", item, "0", "Item no longer exists in warehouse");
                }
                if (Convert.ToInt32(takeID) != stocktakeID)
                {
                    return Refuse(stockRef, "62500172", item, "0", "Item no longer on stocktake");
                }

                CSummary summary = SSummaries.GetSummaries().Find(x => x.StockRef == stockRef && x.Warehouse.Trim() == warehouse);
                double? started = null;
                double? now = null;
                if (code == string.Empty)
                {
                    started = (double?)summary?.Existing;
                    now = Convert.ToDouble(Scalar(null, "Select cs_instock from cstwh where cs_ref=? and cs_whar=?" + state, stockRef, warehouse));
                }
                else if (summary?.TraceableType == SGlobals.TraceableTypes.Batch)
                {
                    started = (double?)summary.TraceableNumbers.Find(x => x.Batch == code && x.Split == splitNumber)?.Existing;
                    object inStock = Scalar(null, "Select sum(cz_qty-cz_qtyiss-cz_qtyret) from csplit where cz_cnref=? and cz_cwref=? and cz_cubref=? and cz_split=?" + state, stockRef, warehouse, code, splitNumber);
                    now = inStock == DBNull.Value ? 0 : Convert.ToDouble(inStock);
                }
                else if (summary?.TraceableType == SGlobals.TraceableTypes.Serial)
                {
                    started = (double?)summary.TraceableNumbers.Find(x => x.SerialNo == code)?.Existing;
                    now = Convert.ToDouble(Scalar(null, "Select count(*) from cserno where ce_cnref=? and ce_cwref=? and ce_cusref=? and ce_issued=? and ce_return=? and ce_discard=?" + state, stockRef, warehouse, code, false, false, false));
                }

                if (!forced && started.HasValue && now != started)
                {
                    // The record number carries the stocktake's start and the message the count
                    // less the movements since, which SOperaImporter turns back into the count
                    // plus the movements.
                    DateTime start = SHeaders.GetHeader(stocktakeID)?.Started ?? when;
                    return Refuse(stockRef, "62500173", item, start.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture), (quantity - (now.Value - started.Value)).ToString());
                }

                updates.Add(new UpdateItem { Item = stockRef, Traceable = code, Split = splitNumber, Quantity = quantity });
                return true;
            }
            finally
            {
                connection.Close();
            }
        }

        /// <summary>
        /// Writes every queued item in one transaction: the batch or serial rows, then the
        /// stock/warehouse row's quantity (the sum of its counts) and count date, clearing its
        /// stocktake id. An item with a refused count is left whole, marked, for a forced attempt;
        /// a failure leaves every item for a later attempt.
        /// </summary>
        public bool SendUpdates()
        {
            if (updates.Count == 0) return true;
            try
            {
                connection.Open();
                using (OleDbTransaction transaction = connection.BeginTransaction())
                {
                    foreach (IGrouping<string, UpdateItem> item in updates.Where(x => !refused.Contains(x.Item)).GroupBy(x => x.Item))
                    {
                        foreach (UpdateItem traceable in item.Where(x => x.Traceable != string.Empty))
                        {
                            Execute(transaction, "Update csplit set cz_qty=?+cz_qtyiss+cz_qtyret where cz_cnref=? and cz_cwref=? and cz_cubref=? and cz_split=?" + state, traceable.Quantity, item.Key, warehouse, traceable.Traceable, traceable.Split);
                            Execute(transaction, "Update cserno set ce_discard=? where ce_cnref=? and ce_cwref=? and ce_cusref=? and ce_issued=? and ce_return=?" + state, traceable.Quantity <= 0, item.Key, warehouse, traceable.Traceable, false, false);
                        }
                        if (Execute(transaction, "Update cstwh set cs_instock=?,cs_takedte=?,cs_takeid=0 where cs_ref=? and cs_whar=? and cs_takeid=?" + state, item.Sum(x => x.Quantity), when, item.Key, warehouse, stocktakeID) == 0)
                        {
                            AddError("62500172", "E", item.Key, "0", "Item no longer on stocktake");
                        }
                    }
                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                foreach (string item in updates.Select(x => x.Item).Distinct())
                {
                    AddError("62000420", "E", "cstwh", "0", ex.Message, item);
                }
            }
            finally
            {
                connection.Close();
                updates.Clear();
            }

            return true;
        }

        public bool BlockItems(string commaSeparatedItems)
        {
            return Mark(commaSeparatedItems, true);
        }

        public bool UnblockItems(string commaSeparatedItems)
        {
            return Mark(commaSeparatedItems, false);
        }

        public int ErrorCollectionCount()
        {
            return errors.Count;
        }

        public List<string> GetErrors()
        {
            return new List<string>(errors);
        }

        /// <summary>
        /// Marking takes rows that are free or already this stocktake's; a row on another
        /// stocktake is reported (00000109) with the item as given, so it can be retried. A failure
        /// marks nothing (00000108).
        /// </summary>
        private bool Mark(string commaSeparatedItems, bool block)
        {
            try
            {
                connection.Open();
                using (OleDbTransaction transaction = connection.BeginTransaction())
                {
                    foreach (string item in commaSeparatedItems.Split(','))
                    {
                        string stockRef = item.Trim();
                        if (block)
                        {
                            if (Execute(transaction, "Update cstwh set cs_takeid=? where cs_ref=? and cs_whar=? and (cs_takeid=0 or cs_takeid=?)" + state, stocktakeID, stockRef, warehouse, stocktakeID) == 0
                                && Convert.ToInt32(Scalar(transaction, "Select count(*) from cstwh where cs_ref=? and cs_whar=?" + state, stockRef, warehouse)) > 0)
                            {
                                AddError("00000109", "E", item, "0", "Stock/warehouse record is on another stocktake");
                            }
                        }
                        else
                        {
                            Execute(transaction, "Update cstwh set cs_takeid=0 where cs_ref=? and cs_whar=? and cs_takeid=?" + state, stockRef, warehouse, stocktakeID);
                        }
                    }
                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                AddError("00000108", "E", "cstwh", "0", ex.Message);
            }
            finally
            {
                connection.Close();
            }

            return true;
        }

        private bool Refuse(string stockRef, string number, string item, string recNo, string message)
        {
            refused.Add(stockRef);
            AddError(number, number == "62500173" ? "W" : "E", item, recNo, message);
            return true;
        }

        private void AddError(string number, string type, string alias, string recNo, string message, string part6 = null)
        {
            string line = $"{number}|{type}|{alias}|{recNo}|{message.Replace('|', '/')}";
            errors.Add(part6 == null ? line : $"{line}|{part6}");
        }

        private OleDbCommand Command(OleDbTransaction transaction, string sql, object[] values)
        {
            OleDbCommand command = new OleDbCommand(sql, connection, transaction);
            foreach (object value in values)
            {
                command.Parameters.AddWithValue("?", value);
            }
            return command;
        }

        private int Execute(OleDbTransaction transaction, string sql, params object[] values)
        {
            using (OleDbCommand command = Command(transaction, sql, values))
            {
                return command.ExecuteNonQuery();
            }
        }

        private object Scalar(OleDbTransaction transaction, string sql, params object[] values)
        {
            using (OleDbCommand command = Command(transaction, sql, values))
            {
                return command.ExecuteScalar();
            }
        }
    }
}
