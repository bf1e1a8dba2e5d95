/*
 * Holds process-wide state as static members: connection and open flags, a variant string, the
 * active header ID and user, and a preferred system number. Nested constant classes name the
 * one-letter codes stored in the stocktake tables. Translate looks up word substitutions in the
 * "Translate" preference set and caches each result, so each word is read once until
 * ResetTranslate clears the cache.
 */
using System.Collections.Generic;

namespace Pegasus.Stocktake
{
    internal static class SGlobals
    {
        public const string OperaStocktakeUserName = "STCKTAKE";

        private const string MsgSummaries = "Summaries";

        /// <summary>
        /// Keyed by source word. It holds both real translations and words that have no preference,
        /// so a missing translation is not queried again.
        /// </summary>
        private static Dictionary<string, string> translationTable = new Dictionary<string, string> ( );

        /// <summary>
        /// -1 marks that no header is active; CreateHeaderStocktake sets it to the ID of the header
        /// it creates.
        /// </summary>
        static SGlobals()
        {
            ActiveHeader = -1;
            ActiveUser = string.Empty;
            PreferSystem = 0;
        }

        /// <summary>
        /// Null until SetOperaVariant is called. CreateHeaderStocktake uses it to find companies
        /// and to tag new ones.
        /// </summary>
        public static string OperaVariant { get; private set; }

        public static void SetOperaVariant ( string variant )
        {
            OperaVariant = variant;
        }

        public static bool IsConnected { get; private set; }

        public static void SetIsConnected ( bool connected )
        {
            IsConnected = connected;
        }

        public static bool IsOpen { get; private set; }

        public static void SetIsOpen ( bool open )
        {
            IsOpen = open;
        }

        internal static int ActiveHeader { get; set; }

        internal static string ActiveUser { get; set; }

        internal static int PreferSystem { get; set; }

        /// <summary>
        /// Example: if the "Translate" preference for "Summaries" is empty, "Summaries" itself is
        /// returned and cached. A null sourceWord makes the dictionary lookup throw.
        /// </summary>
        public static string Translate ( string sourceWord )
        {
            if ( translationTable.ContainsKey ( sourceWord ) ) { return translationTable[sourceWord]; }
            var targetWord = SPreferences.GetPreference ( "Translate", sourceWord );
            // GetPreference returns empty both for a missing row and for a stored empty value, and
            // either case falls back to the source word.
            if ( targetWord == string.Empty ) { targetWord = sourceWord; }
            translationTable.Add ( sourceWord, targetWord );
            return targetWord;
        }

        /// <summary>
        /// Clears only this cache. SPreferences keeps its own copy of the values, so a change made
        /// to the table outside SetPreference is still not seen.
        /// </summary>
        public static void ResetTranslate ( )
        {
            translationTable.Clear ( );
        }

        /// <summary>
        /// Stored in sh_status and shown by CHeader.StatusText. Ready is the empty string, so it
        /// cannot be told apart from a status that was never filled in.
        /// </summary>
        internal static class StocktakeStatus
        {
            internal const string InProgress = "P";
            internal const string Ready = "";
            internal const string Finished = "W";
            internal const string Incomplete = "I";
        }

        internal static class StocktakeTypes
        {
            internal const string Full = "F";
            internal const string Partial = "P";
        }

        /// <summary>
        /// Letters repeat across these classes with different meanings. For example, "P" is Pending
        /// here but Partial in StocktakeTypes, so a code only has meaning together with the column
        /// it came from.
        /// </summary>
        internal static class ItemStatus
        {
            internal const string Unassigned = "U";
            internal const string Pending = "P";
            internal const string OutOfRange = "R";
            internal const string Discrepancy = "D";
            internal const string SplitNotAllowed = "S";
            internal const string Ready = "";
            internal const string Accepted = "A";
            internal const string Deleted = "L";
            internal const string Rejected = "J";
            internal const string WriteBackComplete = "W";
            internal const string WriteBackWithExceptions = "E";
            internal const string WriteBackImpossible = "Z";
        }

        internal static class WorksheetStatus
        {
            internal const string Unassigned = "U";
            internal const string Pending = "P";
            internal const string Attention = "X";
            internal const string Ready = "";
            internal const string Deleted = "L";
            internal const string WriteBackComplete = "W";
            internal const string WriteBackFailed = "F";
            internal const string WriteBackImpossible = "Z";
        }

        internal static class OperativeAssignments
        {
            internal const string Mandatory = "M";
            internal const string NotAllowed = "N";
            internal const string Optional = "O";
        }

        /// <summary>
        /// CreateHeaderStocktake compares these with CSummary.TraceableType to choose the batch,
        /// serial or untracked path.
        /// </summary>
        internal static class TraceableTypes
        {
            internal const string NotTraceable = "N";
            internal const string Batch = "B";
            internal const string Serial = "S";
        }
    }
}
