/*
 * Writes stocktake results back to Opera 3 and marks or unmarks items there through an importer
 * DLL, keeping all state in static fields. InitImporter chooses and opens the DLL and
 * InitWarehouse sets the warehouse, user and company context; then AddItemForUpdate queues items,
 * RunUpdates sends them, BlockItems and UnblockItems mark and unmark, and ReleaseImporter closes
 * the DLL. After each DLL call GetErrors rebuilds the shared errors list from the DLL's
 * pipe-separated error strings, and the calling method turns particular error numbers into
 * conflicts, writeback errors, audit lines, log entries or dialogs stamped with the last set
 * warehouse.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Pegasus.Stocktake
{
    internal class SOperaImporter
    {
        /// <summary>
        /// Set by InitImporter and cleared by ReleaseImporter; the other methods call it without a
        /// null check, so InitImporter must have succeeded first.
        /// </summary>
        static IOperaImportDLL importerDLL;

        /// <summary>
        /// One item that could not be written back, as returned by RunUpdates. The constructor
        /// starts CanForceThrough and PartialError at false; RunUpdates turns them on with object
        /// initialisers for particular error numbers.
        /// </summary>
        public struct WritebackError
        {
            public string Warehouse;
            public string StockRef;
            public string TraceableRef;
            public bool IsTemporary;
            public bool CanForceThrough;
            public string Message;
            public bool PartialError;

            public WritebackError(string warehouse, string stockRef, string traceableRef, bool isTemporary, string message)
            {
                this.Warehouse = warehouse;
                this.StockRef = stockRef;
                this.TraceableRef = traceableRef;
                this.IsTemporary = isTemporary;
                this.CanForceThrough = false;
                this.Message = message;
                this.PartialError = false;
            }
        }

        /// <summary>
        /// HasTransactedErrors is set when AddItemForUpdate records a conflict and HasOtherErrors
        /// when RunUpdates sees any other error number; both, with NominalPeriodError, are reset
        /// only by a successful InitImporter.
        /// </summary>
        public static bool HasTransactedErrors { get; private set; }
        public static bool HasOtherErrors { get; private set; }
        public static string NominalPeriodError { get; private set; }

        /// <summary>
        /// Holds only the latest batch from the DLL, since GetErrors replaces it on each call;
        /// RunUpdates narrows it to unclassified errors before logging.
        /// </summary>
        static List<ImportError> errors = new List<ImportError>();
        static string lastWarehouse = string.Empty;
        /// <summary>
        /// Written by InitWarehouse and printed above each diagnostic log entry.
        /// </summary>
        static string diagnosticHeader = string.Empty;

        /// <summary>
        /// One parsed error string: the fields follow the order of the pipe-separated parts, and
        /// FullString keeps the whole raw string for logging.
        /// </summary>
        public struct ImportError
        {
            public string ErrNumber;
            public string ErrType;
            public string Alias;
            public string RecNo;
            public string Message;
            public string Part6;
            public string Part7;
            public string Part8;

            public string FullString;
        }

        #region Initialisation, Error Processing etc...

        public static bool InitImporter()
        {
            try
            {
                // "VFP3" selects the VFP importer and any other variant the SQL one.
                if (SGlobals.OperaVariant == "VFP3") importerDLL = new COperaImportVFP();
                else importerDLL = new COperaImportSQL();
                // On a failed open false is returned before the flags are reset, and importerDLL
                // stays assigned.
                if (!importerDLL.OpenDLL()) return false;
            }
            catch (Exception ex)
            {
                SUtilities.LogException(ex, "Error while initialising Stocktake Import DLL");
                return false;
            }

            HasTransactedErrors = false;
            HasOtherErrors = false;
            NominalPeriodError = string.Empty;
            return true;
        }

        public static void ReleaseImporter()
        {
            if (importerDLL != null)
            {
                // Nulling it makes a second call do nothing.
                importerDLL.CloseDLL();
                importerDLL = null;
            }
        }

        public static bool InitWarehouse(string warehouse, string user, DateTime when, string company, string switches, bool intendingToWriteback)
        {
            // Argument 3 is switches and 2 is company, so the header reads switches/company then
            // warehouse; user is passed but not shown.
            diagnosticHeader = string.Format("System/Company: {3}/{2}  Warehouse: {0}", warehouse, user, company, switches);

            bool ok = importerDLL.Setup(warehouse, user, when, company, switches);
            // Only a successful Setup moves lastWarehouse, so after a failure later errors and
            // audits carry the previous warehouse.
            if (ok) lastWarehouse = warehouse;

            errors = new List<ImportError>();
            GetErrors();
            if (errors.Count == 1 && errors[0].ErrNumber == "55000001")     // Sys_Trans0 is busted, or nominal period is closed.
            {
                // With a single 55000001 and a writeback intended, setup is reported as failed and
                // the user message is prepared; without a writeback the error is dropped so it is
                // neither logged nor shown. If 55000001 comes with other errors, the else branch
                // logs them all instead.
                if (intendingToWriteback)
                {
                    ok = false;
                    SUtilities.LogToFile("ImportErrors.txt", string.Format("Warning logged: {0} at {1:G}", errors[0].Message, DateTime.Now));
                    // Built for the caller to show; it names today's date in the short local date
                    // format.
                    NominalPeriodError = "Stocktake cannot update the relevant period in the Nominal Ledger\n" +
                                         "because it is either closed, has been blocked for new postings or is\n" +
                                         "not the current period.\n\n" +
                                         "Opera 3 has not been updated. " +
                                         "To update Opera 3, please open the\n" +
                                         $"Nominal Ledger period relating to { DateTime.Now.ToShortDateString()} and check that\n" +
                                         "today is in the current period.\n" +
                                         "Then run the Update Opera 3 command from Stocktake again.";
                }
                else errors = new List<ImportError>();
            }
            else
            {
                // These are shown and logged only when one has type "E"; the diagnostic copy
                // depends on the LogImporter preference.
                LogExistingErrors();
                LogImporterDiagnostic("Setting System/Company/Warehouse");
            }

            return ok;
        }

        #endregion Initialisation, Error Processing etc...

        #region Item Update, Marking Processes...

        public static bool AddItemForUpdate(string item, double quantity, bool forced, byte costBasis)
        {
            // Untraced item: no traceable code, split 1 and no location.
            return AddItemForUpdate(item, string.Empty, 1, quantity, string.Empty, forced, costBasis);
        }

        public static bool AddItemForUpdate(string item, string traceableCode, int splitNumber, double quantity, string location, bool forced, byte costBasis)
        {
            int localErrorCount = importerDLL.ErrorCollectionCount();
            bool got = importerDLL.AddItemForUpdate(item, traceableCode, splitNumber, quantity, location, forced, costBasis);
            // True when the DLL's error count rose during this call. GetErrors then reloads the
            // whole collection, and its last entry is taken to be this item's error.
            if (localErrorCount <= importerDLL.ErrorCollectionCount() - 1)
            {
                GetErrors();
                ImportError localError = errors.FindLast(x => true);
                // For a changed-item error on an unforced update, Message must hold a number and
                // RecNo a dd/MM/yyyy date, or the parses throw. The new quantity is twice the
                // requested quantity less that number, e.g. quantity 10 with 7 in the message
                // gives 13.
                if (localError.ErrNumber == "62500173" && !forced)
                {
                    double newQuantity = 2 * quantity - double.Parse(localError.Message);
                    DateTime dateStarted = DateTime.ParseExact(localError.RecNo, "dd/MM/yyyy", CultureInfo.InvariantCulture);
                    // Matches by stock ref and the current warehouse; traceable type "N" picks the
                    // conflict constructor without a traceable code.
                    CSummary orig = SSummaries.GetSummaries().Find(x => x.StockRef == item && x.Warehouse == SOperaImporter.lastWarehouse);
                    CConflict conf = null;
                    if (orig.TraceableType == "N") conf = new CConflict(orig, newQuantity, dateStarted);
                    else conf = new CConflict(orig, traceableCode, newQuantity, dateStarted);
                    SConflicts.Conflicts.Add(conf);
                    HasTransactedErrors = true;
                }
            }

            return got;
        }

        public static List<WritebackError> RunUpdates()
        {
            List<WritebackError> writebackErrors = new List<WritebackError>();
            List<ImportError> genericErrors = new List<ImportError>();

            // Every error after sending is classified: known numbers become WritebackError
            // entries, 55000001 however often gives one entry with StockRef "*" at the end,
            // 62599999 is only written to DiagnosticLog.txt, and anything else is kept for
            // ImportErrors.txt.
            importerDLL.SendUpdates();
            GetErrors();
            bool nominalError = false;
            // Set from the whole list before the loop, so one number outside these two is enough;
            // a later clean run does not clear it.
            if (errors.Exists(x => x.ErrNumber != "62500173" && x.ErrNumber != "62599999")) HasOtherErrors = true;
            foreach (ImportError localError in errors)
            {
                switch (localError.ErrNumber)
                {
                    case "62000420":    // Stock record is locked
                        // This error carries the stock ref in Part6, while the others below use
                        // Alias.
                        writebackErrors.Add(new WritebackError(SOperaImporter.lastWarehouse, localError.Part6, string.Empty, true, "Stock record is locked."));
                        break;
                    case "62500171":    // Item no longer exists in warehouse
                        writebackErrors.Add(new WritebackError(SOperaImporter.lastWarehouse, localError.Alias, string.Empty, false, "Item no longer exists in warehouse."));
                        break;
                    case "62500172":    // Item no longer on stocktake
                        writebackErrors.Add(new WritebackError(SOperaImporter.lastWarehouse, localError.Alias, string.Empty, false, "Item no longer on stocktake."));
                        break;
                    case "62500030": 
                        writebackErrors.Add(new WritebackError(SOperaImporter.lastWarehouse, localError.Alias, string.Empty, false, "Stock record has been deleted."));
                        break;
                    case "62500031": 
                        writebackErrors.Add(new WritebackError(SOperaImporter.lastWarehouse, localError.Alias, string.Empty, false, "Stock record is dormant."));
                        break;
                    case "55000001":    // Nominal Period is blocked or closed
                        nominalError = true;
                        break;
                    case "62600080":    // Serial number already exists in another warehouse
                        // Alias is read at fixed positions: the first 16 characters are the stock
                        // ref and from index 19 the serial ref, so it needs at least 19 characters
                        // or Substring throws. GetErrors keeps Alias untrimmed, which preserves
                        // these positions.
                        string stockRef = localError.Alias.Substring(0, 16).Trim();
                        string serialRef = localError.Alias.Substring(19).Trim();
                        writebackErrors.Add(new WritebackError(SOperaImporter.lastWarehouse, stockRef, serialRef, false, $"Serial number {serialRef} already exists in another warehouse."));
                        break;
                    case "62600090":    // Batch number already exists in another warehouse
                        string stockRef2 = localError.Alias.Substring(0, 16).Trim();
                        string batchRef = localError.Alias.Substring(19).Trim();
                        writebackErrors.Add(new WritebackError(SOperaImporter.lastWarehouse, stockRef2, batchRef, false, $"Batch number {batchRef} already exists in another warehouse."));
                        break;
                    case "62700040":    // Unassigned quantity cannot be decreased
                        // PartialError is set only for this number.
                        WritebackError err = new WritebackError(SOperaImporter.lastWarehouse, localError.Alias, string.Empty, false, "Unassigned quantity cannot be decreased.")
                                             {
                                                 PartialError = true
                                             };
                        writebackErrors.Add(err);
                        break;
                    case "62500173":    // Item has changed
                        // Only this number gets CanForceThrough, and it is the one case where
                        // Alias is trimmed.
                        SOperaImporter.WritebackError err2 = new SOperaImporter.WritebackError(SOperaImporter.lastWarehouse, localError.Alias.Trim(), string.Empty, true, "Stock item has changed in Opera 3 since the stocktake started.")
                        {
                            CanForceThrough = true
                        };
                        writebackErrors.Add(err2);
                        break;
                    case "62599999":    // Less severe 62500173 generated under a certain test mode
                        SUtilities.LogToFile("DiagnosticLog.txt", localError.FullString);
                        break;
                    default:
                        genericErrors.Add(localError);
                        break;
                }
            }

            if (nominalError) writebackErrors.Add(new WritebackError(SOperaImporter.lastWarehouse, "*", string.Empty, true, "Nominal Period is Blocked."));

            // The diagnostic log gets the full list before it is narrowed, and ImportErrors.txt
            // then gets only the unclassified errors.
            LogImporterDiagnostic("Writing back");
            errors = genericErrors;
            LogExistingErrors();
            return writebackErrors;
        }

        /// <summary>
        /// Returns the items left unmarked as a comma-separated list: all of them when 00000108
        /// says the table was locked, which wins over 00000109, else the Alias of each 00000109
        /// record, else empty text.
        /// </summary>
        public static string BlockItems(string commaSeparatedItems)
        {
            string nonBlockedItems = string.Empty;

            importerDLL.BlockItems(commaSeparatedItems);
            GetErrors();
            if (errors.Exists(x => x.ErrNumber == "00000108"))
            {
                if (SAudit.MustAudit("Writebacks")) SAudit.AddAuditLine(new CAuditLine("BlkF", $"Stock/Warehouse table locked. No items in warehouse {SOperaImporter.lastWarehouse} marked.") { Warehouse = SOperaImporter.lastWarehouse });
                nonBlockedItems = commaSeparatedItems;
            }
            else if (errors.Exists(x => x.ErrNumber == "00000109"))
            {
                foreach (ImportError er in errors.FindAll(x => x.ErrNumber == "00000109"))
                {
                    // Adds a comma only between entries, so "A" then "B" gives "A,B". Items keep
                    // their Alias padding; the audit text strips the spaces.
                    nonBlockedItems += (nonBlockedItems == string.Empty ? string.Empty : ",") + er.Alias;
                }
                if (SAudit.MustAudit("Writebacks"))
                {
                    CAuditLine audit = new CAuditLine("BlkF", $"One or more Stock/Warehouse records locked. {nonBlockedItems.Replace(" ", string.Empty)} in warehouse {SOperaImporter.lastWarehouse} not marked.");
                    audit.Warehouse = SOperaImporter.lastWarehouse;
                    SAudit.AddAuditLine(audit);
                }
            }
            // Any other number triggers LogExistingErrors, which logs the whole list, 00000108 and
            // 00000109 entries included, provided one has type "E".
            if (errors.Exists(x => x.ErrNumber != "00000109" && x.ErrNumber != "00000108")) LogExistingErrors();

            LogImporterDiagnostic("Marking");
            return nonBlockedItems;
        }

        public static string UnblockItems(string commaSeparatedItems)
        {
            bool audit = SAudit.MustAudit("Writebacks");
            // The request is audited, after BeginGroup, before the DLL is called, so it is
            // recorded even if the DLL reports every item locked.
            if (audit) { SAudit.BeginGroup(); SAudit.AddAuditLine(new CAuditLine("UnbA", "Unmarking: " + commaSeparatedItems.Replace(" ", string.Empty)) { Warehouse = SOperaImporter.lastWarehouse }); }
            string nonUnblockedItems = string.Empty;

            importerDLL.UnblockItems(commaSeparatedItems);
            GetErrors();
            // Same classification as BlockItems: 00000108 returns every item, 00000109 returns
            // each locked record's Alias.
            if (errors.Exists(x => x.ErrNumber == "00000108"))
            {
                if (SAudit.MustAudit("Writebacks")) SAudit.AddAuditLine(new CAuditLine("UnbF", $"Stock/Warehouse table locked. No items in warehouse {SOperaImporter.lastWarehouse} unmarked.") { Warehouse = SOperaImporter.lastWarehouse });
                nonUnblockedItems = commaSeparatedItems;
            }
            else if (errors.Exists(x => x.ErrNumber == "00000109"))
            {
                foreach (ImportError er in errors.FindAll(x => x.ErrNumber == "00000109"))
                {
                    nonUnblockedItems += (nonUnblockedItems == string.Empty ? string.Empty : ",") + er.Alias;
                }
                if (SAudit.MustAudit("Writebacks"))
                {
                    CAuditLine line = new CAuditLine("UnbF", $"One or more Stock/Warehouse records locked. { nonUnblockedItems.Replace(" ", string.Empty) } in warehouse {SOperaImporter.lastWarehouse} not unmarked.");
                    line.Warehouse = SOperaImporter.lastWarehouse;
                    SAudit.AddAuditLine(line);
                }
            }
            if (errors.Exists(x => x.ErrNumber != "00000109" && x.ErrNumber != "00000108")) LogExistingErrors();

            LogImporterDiagnostic("Unmarking");
            return nonUnblockedItems;
        }

        #endregion Item Update, Marking Processes...

        #region Error Processing

        static void LogExistingErrors()
        {
            // Nothing is written or shown unless at least one error has type "E"; then every
            // error, warnings included, is logged and a dialog points to the file.
            if (errors.Exists(x => x.ErrType == "E"))
            {
                SUtilities.LogToFile("ImportErrors.txt", string.Format("Errors while updating Opera 3 at {0:G}", DateTime.Now));
                foreach (ImportError er in errors)
                {
                    SUtilities.LogToFile("ImportErrors.txt", er.FullString);
                }
                SStandardDialogs.MessageBoxOKOnly("Errors from StocktakeImporter", "See ImportErrors.txt in the Stocktake data folder.");
            }
        }

        static void LogImporterDiagnostic(string activity)
        {
            // Runs only when the Diagnostic/LogImporter preference is "ALL" in any case, and
            // writes the activity, the header, each error or a no-errors line, then a blank line.
            if (SPreferences.GetPreference("Diagnostic", "LogImporter").ToUpper() == "ALL")
            {
                SUtilities.LogToFile("DiagnosticLog.txt", string.Format($"Errors/Warnings while {activity} at {DateTime.Now:G}"));
                SUtilities.LogToFile("DiagnosticLog.txt", diagnosticHeader);
                foreach (ImportError er in errors)
                {
                    SUtilities.LogToFile("DiagnosticLog.txt", er.FullString);
                }
                if (errors.Count == 0) SUtilities.LogToFile("DiagnosticLog.txt", "No Errors or Warnings");
                SUtilities.LogToFile("DiagnosticLog.txt", string.Empty);
            }
        }

        static void LogErrors()     // LEGACY
        {
            // Unlike LogExistingErrors it reloads errors from the DLL first and ends the log entry
            // with a blank line.
            errors = new List<ImportError>();
            GetErrors();
            if (errors.Exists(x => x.ErrType == "E"))
            {
                SUtilities.LogToFile("ImportErrors.txt", string.Format("Errors while updating Opera 3 at {0:G}", DateTime.Now));
                foreach (ImportError er in errors)
                {
                    SUtilities.LogToFile("ImportErrors.txt", er.FullString);
                }
                SUtilities.LogToFile("ImportErrors.txt", string.Empty);
                SStandardDialogs.MessageBoxOKOnly("Errors from StocktakeImporter", "See ImportErrors.txt in the Stocktake data folder.");
            }
        }

        static void GetErrors()
        {
            // Replaces the list; a count of -1 adds one entry with only FullString set, so its
            // ErrNumber is null and no number test matches it.
            errors = new List<ImportError>();
            int count = importerDLL.ErrorCollectionCount();
            if (count == -1)
            {
                ImportError newErr = new ImportError
                {
                    FullString = "Unable to get ErrorCollectionCount from StockTakeImporter"
                };
                errors.Add(newErr);
            }
            if (count > 0)
            {
                List<string> incoming = importerDLL.GetErrors();
                // Reads the first count strings. Each needs at least five pipe-separated fields;
                // Alias is kept untrimmed, and Part6 to Part8 are empty when missing. For example
                // "62500172|E|ABC  |12|Text" gives Alias "ABC  ", RecNo "12" and an empty Part6.
                for (int i = 0; i < count; i++)
                {
                    string localString = incoming[i];
                    string[] splat = localString.Split('|');
                    ImportError newErr = new ImportError
                    {
                        FullString = localString,
                        ErrNumber = splat[0].Trim(),
                        ErrType = splat[1].Trim(),
                        Alias = splat[2],
                        RecNo = splat[3].Trim(),
                        Message = splat[4].Trim(),
                        Part6 = splat.Length < 6 ? string.Empty : splat[5].Trim(),
                        Part7 = splat.Length < 7 ? string.Empty : splat[6].Trim(),
                        Part8 = splat.Length < 8 ? string.Empty : splat[7].Trim(),  
                    };
                    errors.Add(newErr);
                }
            }
        }
        #endregion Error Processing
    }
}
