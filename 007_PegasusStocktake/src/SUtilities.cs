using GalaSoft.MvvmLight.Messaging;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Linq.Expressions;

namespace Pegasus.Stocktake {
    /// <summary>
    /// UTILITY FUNCTION HELPER CLASS
    /// </summary>
    internal static class SUtilities {

        // to avoid expensive repeated function calls the registry stuff is cached
        private static Dictionary<string, string> cachedRegistry = new Dictionary<string, string>();
        
        /// <summary>
        /// Get the software station path, read from the registry and cached after first read
        /// </summary>
        /// <param name="setting">the setting name, e.g. DataPath</param>
        /// <returns>the registry path</returns>
        public static string GetStocktakeRegistrySetting(string setting) {
            string path = string.Empty;
            if (!cachedRegistry.TryGetValue(setting, out path)) {
                // A missing value or key yields the default empty string, which is cached like any
                // other, so the registry is not re-read for that setting until the process
                // restarts.
                path = (Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Pegasus\Stocktake", setting, string.Empty) ?? string.Empty).ToString();
                // The dictionary has no lock, so two threads missing the cache on the same setting
                // at once can both reach Add, and the second throws a duplicate key exception.
                cachedRegistry.Add(setting, path);
            }
            return path;
        }


        /// <summary>
        /// Format the exception...
        /// </summary>
        /// <param name="ex">exception object</param>
        /// <returns>formatted string with a few newlines/tabs</returns>
        public static string FormatException(Exception ex) => $"Exception:\t{ex.GetType()}{Environment.NewLine}Message:\t{ex.Message.Replace("\r", string.Empty).Replace('\n', '\t')}{Environment.NewLine}" +
                $"Source:\t\t{ex.Source}{Environment.NewLine}TargetSite:\t{ex.TargetSite.ToString()}{Environment.NewLine}{Environment.NewLine}StackTrace{Environment.NewLine}--------------{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}";

        /// <summary>
        /// Format the exception, with a narrative on the first line
        /// </summary>
        /// <param name="ex">exception object</param>
        /// <param name="narrative">first row of output</param>
        /// <returns>formatted string with a few newlines/tabs</returns>
        public static string FormatException(Exception ex, string narrative) => $"{narrative}{Environment.NewLine}Exception:\t{ex.GetType()}{Environment.NewLine}Message:\t{ex.Message.Replace("\r", string.Empty).Replace('\n', '\t')}{Environment.NewLine}" +
                $"Source:\t\t{ex.Source}{Environment.NewLine}TargetSite:\t{ex.TargetSite.ToString()}{Environment.NewLine}{Environment.NewLine}StackTrace{Environment.NewLine}--------------{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}";

        /// <summary>
        /// Check for a full path with trailing backslash
        /// </summary>
        /// <param name="path">path to check</param>
        /// <returns>true if ok, else false</returns>
        public static bool IsWellFormedFullPath(string path) {
            // Both conditions are needed: GetFullPath rejects relative paths by normalising them
            // to something different, and the last-character check demands the trailing backslash.
            // For example "C:\Data\" passes, while "C:\Data" and "Data\" both fail. Any exception,
            // including on null or empty input, returns false.
            try { return (Path.GetFullPath(path.Trim()) == path.Trim() && path[path.Length - 1] == '\\'); } catch { return false; }
        }


        /// <summary>
        /// Convert a C# type into an SQL string
        /// </summary>
        /// <typeparam name="T">an underlying SQL type that understands null</typeparam>
        /// <param name="value">the value of the type</param>
        /// <returns>the SQL string</returns>
        public static string ToSQL<T>(this T value) {
            string outputString = string.Empty;
            // A null reference, or a Nullable with no value, both become the SQL keyword NULL with
            // no quotes.
            if (value == null) {
                outputString = "NULL";
            } else {
                // odd I know but this is to allow for Nullable types - we have had no issue coding against reference types (like strings) vs reference types within a Nullable
                string t = typeof(T).Name.ToLower();
                // For Nullable<T> the type name is "Nullable`1", so the inner type's name is used
                // instead. For example int? is treated as "int32".
                if (typeof(T).Name.ToLower() == "nullable`1") {
                    t = (Nullable.GetUnderlyingType(typeof(T)).Name.ToLower());
                }
                switch (t) {
                    case "string":
                        // Single quotes are doubled so the value stays inside the N'...' literal.
                        // For example O'Neil becomes N'O''Neil'.
                        outputString = "N'" + value.ToString().Replace("'", "''") + "'";
                        break;
                    case "boolean":
                    case "bool":
                        // The result depends on bool.ToString giving exactly "True". A value of
                        // true gives 1 and false gives 0.
                        outputString = (value.ToString() == "True" ? "1" : "0");
                        break;
                    case "datetime":
                        // The output is ISO 8601 with milliseconds, which SQL Server reads the
                        // same way under any language or date-format setting. For example 5 Mar
                        // 2021 14:07:09.250 becomes N'2021-03-05T14:07:09.250'. The invariant culture
                        // keeps ':' as the time separator.
                        outputString = string.Format(System.Globalization.CultureInfo.InvariantCulture, "N'{0:yyyy-MM-dd}T{0:HH:mm:ss.fff}'", value);
                        break;
                    case "int":
                    case "short":
                    case "byte":
                    case "int16":
                    case "int32":
                    case "decimal":
                    case "double":
                        // Numbers are written with the invariant culture, so a decimal or double
                        // literal keeps its '.' whatever the current culture.
                        outputString = Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    default:
                        // Types not listed, such as long, float and Guid, always throw here rather
                        // than producing SQL.
                        throw new NotImplementedException("ToSQL failure UNKNOWN: " + typeof(T).UnderlyingSystemType);
                }
            }
            return outputString;
        }
        
        internal static string GetMachineName() {
            return Environment.MachineName;
        }

        // The only thing that would stop this from working is another thread subscribing to this kind of message. 
        internal static void Broadcast(object source, string message) {
            Messenger.Default.Send(new NotificationMessage(source, message));
        }

        internal static void ShowHelp(GalaSoft.MvvmLight.Messaging.NotificationMessage message) {
            string helpString = string.Empty;
            // The notification is expected in the form "<anything>¬<screen>". Any other number of
            // parts shows no help at all.
            string[] noteInformation = message.Notification.Split('¬');
            if (noteInformation.Length == 2) {
                switch (noteInformation[1]) {
                    case "Bootstrap":
                        helpString = "Stocktake-Bootstrap";
                        break;
                    case "Headers":
                        helpString = "Pegasus_Stocktake";
                        break;
                    case "HeaderCreate":
                        helpString = "Stocktake-Company_Selection";
                        break;
                    case "StockPicker":
                        helpString = "Select_Items";
                        break;
                    case "Summaries":
                        helpString = "View_Stock";
                        break;
                    case "SheetCreate":
                        helpString = "Stocktake-Create_Sheets";
                        break;
                    case "Resolve":
                        helpString = "Stocktake-Resolve";
                        break;
                    case "Worksheets":
                        helpString = "View_Worksheets";
                        break;
                    case "DataEntry":
                        helpString = "Stocktake-Enter_Quantities";
                        break;
                    case "Options":
                        helpString = "Stocktake_Options";
                        break;
                    case "Discovery":
                        helpString = "Discovered_Items";
                        break;
                    case "Conflict":
                        helpString = "Stocktake_Update_Opera_3";
                        break;
                    case "Audit":
                        helpString = "Stocktake_AuditLog";
                        break;
                    default:
                        break;
                }
                // An unknown screen name leaves helpString empty, so the request goes to ".htm" in
                // Stocktake.chm.
                System.Windows.Forms.Help.ShowHelp(null, "Stocktake.chm", System.Windows.Forms.HelpNavigator.Topic, $"{helpString}.htm");
            }
        }

        /// <summary>
        /// local log file placed in datapath. 
        /// </summary>
        /// <param name="fileName">log file name</param>
        internal static void DeleteLogFile(string fileName) {
            // The path is relative to the DataPath registry setting. If no file exists, nothing
            // happens.
            if (File.Exists(Path.Combine(GetStocktakeRegistrySetting("DataPath"), fileName))) {
                File.Delete(Path.Combine(GetStocktakeRegistrySetting("DataPath"), fileName));
            }
        }

        /// <summary>
        /// local log file placed in datapath. 
        /// </summary>
        /// <param name="fileName">log file name</param>
        /// <param name="contents">log file contents</param>
        internal static void LogToFile(string fileName, string contents) {
            StreamWriter writer;
            // AppendText would also create a missing file; the explicit branch only chooses
            // between append and create.
            if (File.Exists(Path.Combine(GetStocktakeRegistrySetting("DataPath"), fileName))) {
                writer = new FileInfo(Path.Combine(GetStocktakeRegistrySetting("DataPath"), fileName)).AppendText();
            } else {
                writer = new FileInfo(Path.Combine(GetStocktakeRegistrySetting("DataPath"), fileName)).CreateText();
            }
            // The writer is closed even if WriteLine throws, so the file handle is not left open.
            try {
                writer.WriteLine(contents);
            } finally {
                writer.Close();
            }
        }

        /// <summary>
        /// USed for recoverable exceptions which are worth noting...
        /// </summary>
        /// <param name="e">exception</param>
        /// <param name="narrative">short narrative for first output line</param>
        internal static void LogSilentException(Exception e, string narrative) {
            // The file name has a resolution of one second, so several exceptions within the same
            // second are appended to the same file.
            LogToFile($"ErrorLog_{DateTime.Now:yyMMdd_HHmmss}.txt", FormatException(e, narrative));
        }

        /// <summary>
        /// Log the exception to the file system, and show a warning to the user
        /// Used for non-recoverable exceptions with narrative
        /// </summary>
        /// <param name="e">exception</param>
        /// <param name="narrative">short narrative for first output line</param>
        internal static void LogException(Exception e, string narrative) {
            LogToFile($"ErrorLog_{DateTime.Now:yyMMdd_HHmmss}.txt", FormatException(e, narrative));
            // The file is written before the dialog is shown, so the log exists even if the user
            // never dismisses it. This method only shows the message; it does not close the
            // application.
            SStandardDialogs.MessageBoxOKOnly("Critical Error", $"{narrative}\n\nLog file placed in Stocktake data folder.\n\nStocktake application will now close.");
        }

        /// <summary>
        /// Log the exception to the file system, and show a warning to the user
        /// Used for non-recoverable exceptions with no narrative
        /// </summary>
        /// <param name="e">exception</param>
        internal static void LogException(Exception e) {
            LogToFile($"ErrorLog_{DateTime.Now:yyMMdd_HHmmss}.txt", FormatException(e));
            SStandardDialogs.MessageBoxOKOnly("Critical Error","Log file placed in Stocktake data folder.\n\nStocktake application will now close.");
        }

        /// <summary>
        /// Encoding hook for stored credentials; currently returns the source unchanged
        /// </summary>
        /// <param name="source">thing to encode</param>
        /// <returns>the encoded version</returns>
        internal static string Encode(string source) {
            return source;
        }

        /// <summary>
        /// reverse the above...
        /// </summary>
        /// <param name="source">thig to decode</param>
        /// <returns>decoded string</returns>
        internal static string Decode(string source) {
            return source;
        }

        /// <summary>
        /// Subtract two CSV lists and return CSV
        /// </summary>
        /// <param name="mainCSVList">Main list</param>
        /// <param name="excludeCSVList">List to exclude</param>
        /// <returns>resultant list</returns>
        internal static string CSVexcludeCSV(string mainCSVList, string excludeCSVList) {

            string output = string.Empty;
            // The comparison is exact and case-sensitive, with no trimming, so "a, b" and "b" do
            // not match on " b". Except also removes duplicates from the main list, and an empty
            // main list gives "".
            List<string> mainCSV = new List<string>(mainCSVList.Split(','));
            List<string> removeCSV = new List<string>(excludeCSVList.Split(','));
            List<string> subtracted = new List<string>(mainCSV.Except(removeCSV));

            output = String.Join(",", subtracted);

            return output;
        }

        /// <summary>
        /// Sorts by the property the grid's sort description names, in its direction.
        /// </summary>
        internal static IOrderedQueryable<T> OrderBy<T>(this IQueryable<T> source, SortDescription sort) {
            return SortBy(source, sort, "OrderBy");
        }

        internal static IOrderedQueryable<T> ThenBy<T>(this IOrderedQueryable<T> source, SortDescription sort) {
            return SortBy(source, sort, "ThenBy");
        }

        private static IOrderedQueryable<T> SortBy<T>(IQueryable<T> source, SortDescription sort, string method) {
            ParameterExpression item = Expression.Parameter(typeof(T), "x");
            MemberExpression property = Expression.Property(item, sort.PropertyName);
            string name = method + (sort.Direction == ListSortDirection.Descending ? "Descending" : string.Empty);
            MethodCallExpression call = Expression.Call(typeof(Queryable), name, new[] { typeof(T), property.Type }, source.Expression, Expression.Quote(Expression.Lambda(property, item)));
            return (IOrderedQueryable<T>)source.Provider.CreateQuery<T>(call);
        }

    }
}
