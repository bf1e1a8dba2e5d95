/*
 * Reads and writes name/value preferences grouped into sets, backed by the Preferences table with
 * an in-memory cache. GetPreference checks the cache first, then queries the table and caches both
 * hits and misses. A miss is cached as a placeholder that reads back as empty. SetPreference
 * updates or inserts a row, or deletes it when the new value is empty, then replaces the cached
 * entry; DeletePreferenceSet drops a whole set from both places.
 */
using System.Collections.Generic;

namespace Pegasus.Stocktake
{
    internal static class SPreferences
    {
        private struct Preference
        {
            internal string Set;
            internal string Name;
            internal string Value;

            public Preference ( string newSet, string newName, string newValue )
            {
                Set = newSet;
                Name = newName;
                Value = newValue;
            }
        }

        /// <summary>
        /// Stands for an empty or missing preference in the cache, so the table is not queried
        /// again for it; GetPreference strips it, so callers see an empty string.
        /// </summary>
        private const string PlaceholderPreferenceValue = "@@@###QWERTY###@@@";

        private static List<Preference> preferences = new List<Preference> ( );

        /// <summary>
        /// Doubles each single quote, so that it's becomes it''s inside the quoted SQL literals
        /// built below; null passes through unchanged.
        /// </summary>
        private static string EscapeSql ( string value )
        {
            return value == null ? null : value.Replace ( "'", "''" );
        }

        internal static string GetPreference ( string preferenceSet, string preferenceName )
        {
            if ( preferences.Exists ( x => x.Set == preferenceSet && x.Name == preferenceName ) )
            {
                return preferences.Find ( x => x.Set == preferenceSet && x.Name == preferenceName ).Value.Replace ( PlaceholderPreferenceValue, string.Empty );
            }
            string preference = string.Empty;
            preference = SStocktakeDatabase.GetSingleString ( "SELECT pr_value FROM Preferences WHERE pr_set='" + EscapeSql ( preferenceSet ) + "' AND pr_name='" + EscapeSql ( preferenceName ) + "'" ).ToString ( );
            // An empty result, whether from a missing row or an empty stored value, is cached as
            // the placeholder.
            if ( preference != string.Empty )
            {
                preferences.Add ( new Preference ( preferenceSet, preferenceName, preference ) );
            }
            else
            {
                preferences.Add ( new Preference ( preferenceSet, preferenceName, PlaceholderPreferenceValue ) );
            }
            return preference;
        }

        internal static void SetPreference ( string preferenceSet, string preferenceName, string newValue )
        {
            // Example: an empty newValue for ("ForeColour", "Pending") deletes the row and caches
            // the placeholder, so a later GetPreference returns empty without querying.
            if ( newValue == string.Empty )
            {
                newValue = PlaceholderPreferenceValue;
            }
            if ( newValue != PlaceholderPreferenceValue )
            {
                int affectedRows = SStocktakeDatabase.RunCommandWithCount ( "UPDATE Preferences SET pr_value='" + EscapeSql ( newValue ) + "' WHERE pr_set='" + EscapeSql ( preferenceSet ) + "' AND pr_name='" + EscapeSql ( preferenceName ) + "'" );
                // An UPDATE that touches no rows means the pair is not in the table yet, so an
                // INSERT follows.
                if ( affectedRows == 0 )
                {
                    SStocktakeDatabase.RunCommandWithCount ( "INSERT INTO Preferences (pr_set,pr_name,pr_value ) VALUES ('" + EscapeSql ( preferenceSet ) + "','" + EscapeSql ( preferenceName ) + "','" + EscapeSql ( newValue ) + "')" );
                }
            }
            else
            {
                SStocktakeDatabase.RunCommandWithCount ( "DELETE FROM Preferences WHERE pr_set='" + EscapeSql ( preferenceSet ) + "' AND pr_name='" + EscapeSql ( preferenceName ) + "'" );
            }
            // Removing and then adding keeps a single cached entry for each set and name.
            preferences.RemoveAll ( x => x.Set == preferenceSet && x.Name == preferenceName );
            preferences.Add ( new Preference ( preferenceSet, preferenceName, newValue ) );
        }

        /// <summary>
        /// Cached entries are dropped first and then the rows, so a later GetPreference for this
        /// set queries the table again.
        /// </summary>
        internal static void DeletePreferenceSet ( string preferenceSet )
        {
            preferences.RemoveAll ( x => x.Set == preferenceSet );
            SStocktakeDatabase.RunCommandWithCount ( "DELETE FROM Preferences WHERE pr_set='" + EscapeSql ( preferenceSet ) + "'" );
        }
    }
}
