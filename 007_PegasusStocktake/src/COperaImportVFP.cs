/*
 * Wraps a COM stocktake importer created from a fixed class ID and exposes it through
 * IOperaImportDLL. OpenDLL must run first, since it fills the importer field that every other call
 * uses. Setup then passes the warehouse, user, date, company, switches and active header, after
 * which AddItemForUpdate queues item lines and SendUpdates submits them; BlockItems and
 * UnblockItems are called around that as the caller decides. Arguments are boxed into object
 * locals because the COM methods take them by ref. When ImporterDiagnostics auditing is on, each
 * step writes an ImpD audit line, often with the exact call text in Internal.
 */
namespace Pegasus.Stocktake
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;
    using System.Windows;

    /// <summary>
    /// Wraps the stocktake import COM object.
    /// </summary>
    internal class COperaImportVFP : IOperaImportDLL
    {
        /// <summary>
        /// Set by OpenDLL and cleared by CloseDLL; calls made while it is null throw, and only
        /// Setup and ErrorCollectionCount catch the resulting exception, while the other wrappers
        /// let it escape.
        /// </summary>
        private stocktakeimport.clsStockTakeImport importer;

        /// <summary>
        /// Opens the DLL.
        /// </summary>
        /// <returns>True if the DLL initialised OK</returns>
        public bool OpenDLL()
        {
            // Stays false unless the instance is created and cast, so any failure is logged and
            // reported as false rather than thrown.
            bool ans = false;

            try
            {
                // Resolves the COM type from its class ID and creates an instance; an unregistered
                // class or a failed cast throws into the catch below.
                importer = (stocktakeimport.clsStockTakeImport)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("1A5E5CD7-EF89-4BF4-A610-7FC334603BF0")));

                if (SAudit.MustAudit("ImporterDiagnostics"))
                {
                    CAuditLine diag = new CAuditLine("ImpD", "(V) Created object");
                    SAudit.AddAuditLine(diag);
                }

                ans = true;
            }
            catch (Exception ex)
            {
                if (SAudit.MustAudit("ImporterDiagnostics"))
                {
                    CAuditLine diag = new CAuditLine("ImpD", "(V) Failed to create object");
                    SAudit.AddAuditLine(diag);
                }

                SUtilities.LogException(ex, "Error while creating Stocktake Import DLL");
            }

            return ans;
        }

        public bool CloseDLL()
        {
            // Only drops the reference held here, and the method always reports success.
            importer = null;

            if (SAudit.MustAudit("ImporterDiagnostics"))
            {
                CAuditLine diag = new CAuditLine("ImpD", "(V) Releasing object");
                SAudit.AddAuditLine(diag);
            }

            return true;
        }

        public bool Setup(string warehouse, string user, DateTime when, string company, string switches)
        {
            // Pads the warehouse code to four characters, so "01" becomes "01" followed by two
            // spaces; longer codes pass unchanged, and a null warehouse throws here, before the
            // try block.
            string paddedWarehouse = warehouse.PadRight(4);
            bool ans = false;

            try
            {
                object warehouseArg = paddedWarehouse;
                object userArg = user;
                // The date is sent as a day/month/year string with two-digit day and month and a
                // four-digit year.
                object whenArg = when.ToString("dd/MM/yyyy");
                object companyArg = company;
                object switchesArg = switches;
                object headerArg = SGlobals.ActiveHeader;
                // The COM Setup result becomes this method's return value; a false result is
                // audited with the importer's error text when Writebacks auditing is on.
                ans = importer.Setup(ref warehouseArg, ref userArg, ref whenArg, ref companyArg, ref switchesArg, ref headerArg);
                if (SAudit.MustAudit("ImporterDiagnostics"))
                {
                    SAudit.AddAuditLine(new CAuditLine("ImpD", $"(V) System: {switches}, Company: {company}, Warehouse: {warehouse}") { Internal = $"importer.Setup(\"{paddedWarehouse}\", \"{user}\", \"{when.ToString("dd/MM/yyyy")}\", \"{company}\", \"{switches}\", {SGlobals.ActiveHeader});" });
                }

                if (SAudit.MustAudit("Writebacks") && !ans)
                {
                    // Error text is only fetched here, for the failed-setup audit line.
                    SAudit.AddAuditLine(new CAuditLine("WriF", "Unable to connect to Opera 3 data") { Internal = GetErrorsContinuous() });
                }
            }
            catch (Exception ex)
            {
                if (SAudit.MustAudit("ImporterDiagnostics"))
                {
                    CAuditLine diag = new CAuditLine("ImpD", "(V) Failed to perform Setup");
                    SAudit.AddAuditLine(diag);
                }

                SUtilities.LogException(ex, "Error while calling Setup in Stocktake Import DLL");
            }

            return ans;
        }

        public bool AddItemForUpdate(string item, string traceableCode, int splitNumber, double quantity, string location, bool forced, byte costBasis)
        {
            // Date and time are taken from one reading of the clock, so both strings describe the
            // same instant.
            DateTime now = DateTime.Now;
            string dateString = now.ToString("dd/MM/yyyy");
            string timeString = now.ToString("HH:mm:ss");
            // Order and account are always sent empty.
            string order = string.Empty;
            string account = string.Empty;
            // Each queued line carries the active header's description as its reference.
            string reference = SHeaders.GetHeader(SGlobals.ActiveHeader).Description;
            // The traceable code is padded to 32 characters and the item below to 16, so an empty
            // traceable code is sent as 32 spaces.
            string paddedTraceable = traceableCode.PadRight(32);
            // The cast truncates toward zero, so 3.7 is sent as 3 and -2.5 as -2.
            int wholeQuantity = (int)quantity;
            string paddedItem = item.PadRight(16);
            object itemArg = paddedItem;
            object quantityArg = wholeQuantity;
            object dateArg = dateString;
            object timeArg = timeString;
            object referenceArg = reference;
            object traceableArg = paddedTraceable;
            object splitArg = splitNumber;
            object orderArg = order;
            object accountArg = account;
            object locationArg = location;
            object forcedArg = forced;
            object costBasisArg = costBasis;
            importer.AddToUpdateFile(ref itemArg, ref quantityArg, ref dateArg, ref timeArg, ref referenceArg, ref traceableArg, ref splitArg, ref orderArg, ref accountArg, ref locationArg, ref forcedArg, ref costBasisArg);

            if (SAudit.MustAudit("ImporterDiagnostics"))
            {
                SAudit.AddAuditLine(new CAuditLine("ImpD", $"(V) Item: {paddedItem.Trim()}, Batch/Serial: {(paddedTraceable.Trim() == string.Empty ? "n/a" : paddedTraceable.Trim())}, Quantity: {wholeQuantity}") { Internal = $"importer.AddToUpdateFile(\"{paddedItem}\", {wholeQuantity}, \"{dateString}\", \"{timeString}\", \"{reference}\", \"{paddedTraceable}\", {splitNumber}, \"\", \"\", \"{location}\", {forced}, {costBasis});" });
            }

            // Always reports success; failures inside the COM call surface only as exceptions.
            return true;
        }

        public bool SendUpdates()
        {
            if (SAudit.MustAudit("ImporterDiagnostics"))
            {
                CAuditLine diag = new CAuditLine("ImpD", "(V) Sending updates");
                SAudit.AddAuditLine(diag);
            }

            object showStatus = true;
            // The boxed true is the only argument passed; the method returns true whatever the
            // importer does.
            importer.SendUpdate(ref showStatus);
            return true;
        }

        public bool BlockItems(string commaSeparatedItems)
        {
            object items = commaSeparatedItems;
            importer.BlockItems(ref items);

            if (SAudit.MustAudit("ImporterDiagnostics"))
            {
                // The audit text strips outer and inner spaces, so " A, B " is shown as "A,B",
                // while Internal keeps the string as passed.
                SAudit.AddAuditLine(new CAuditLine("ImpD", $"(V) BlockItems: {commaSeparatedItems.Trim().Replace(" ", string.Empty)}") { Internal = $"importer.BlockItems(\"{commaSeparatedItems}\");" });
            }

            return true;
        }

        public bool UnblockItems(string commaSeparatedItems)
        {
            object items = commaSeparatedItems;
            importer.UnBlockItems(ref items);

            if (SAudit.MustAudit("ImporterDiagnostics"))
            {
                // Same space stripping as BlockItems; Internal records the raw argument.
                SAudit.AddAuditLine(new CAuditLine("ImpD", $"(V) UnBlockItems: {commaSeparatedItems.Trim().Replace(" ", string.Empty)}") { Internal = $"importer.UnBlockItems(\"{commaSeparatedItems}\");" });
            }

            return true;
        }

        /// <summary>
        /// Get a count of the number of errors.
        /// </summary>
        /// <returns>Count of errors</returns>
        public int ErrorCollectionCount()
        {
            // A value of -1 signals the count could not be read, for instance before OpenDLL;
            // GetErrors then returns an empty list because its loop never runs.
            int ans = -1;

            try
            {
                ans = (int)importer.ErrorCollectionCount();
            }
            catch
            {
                ans = -1;
            }

            return ans;
        }

        private string GetErrorsContinuous()
        {
            string errors = string.Empty;

            // Joins errors with newlines and trims the trailing one, so no errors gives an empty
            // string.
            foreach (string oneError in GetErrors())
            {
                errors += $"{oneError}\n";
            }

            return errors.Trim();
        }

        public List<string> GetErrors()
        {
            int count = ErrorCollectionCount();
            List<string> errors = new List<string>();

            // The importer's error collection is read from index 1, each index passed as its
            // decimal string, so a count of 2 reads "1" then "2".
            for (int errorNumber = 1; errorNumber <= count; errorNumber++)
            {
                string oneError = importer.ErrorCollectionItem($"{errorNumber}");
                errors.Add(oneError);
            }

            return errors;
        }
    }
}
