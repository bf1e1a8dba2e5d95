/*
 * Gathers SimpleLookup entries and returns them ordered by SortKey, for use as a list of captions.
 */
using System.Collections.Generic;

namespace Pegasus.Stocktake
{
    public class CSimpleLookup
    {
        private List<SimpleLookup> lookup;

        public CSimpleLookup ( )
        {
            lookup = new List<SimpleLookup> ( );
        }

        /// <summary>
        /// Replaces the list rather than clearing it, so a list returned earlier by GetLookup keeps
        /// its old entries.
        /// </summary>
        public void Reset ( )
        {
            lookup = new List<SimpleLookup> ( );
        }

        public void Add ( string valueKey, string sortKey, string caption )
        {
            SimpleLookup newEntry = new SimpleLookup();
            newEntry.ValueKey = valueKey;
            newEntry.SortKey = sortKey;
            newEntry.Caption = caption;
            lookup.Add ( newEntry );
        }

        public void AddRange ( List<SimpleLookup> items )
        {
            foreach ( var item in items )
            {
                lookup.Add ( item );
            }
        }

        /// <summary>
        /// Sorts in place on every call and returns the internal list itself, so a caller's changes
        /// carry over. List.Sort is not stable, so entries with equal keys may swap places.
        /// </summary>
        public List<SimpleLookup> GetLookup ( )
        {
            lookup.Sort ( ( x, y ) => x.SortKey.CompareTo ( y.SortKey ) );
            return lookup;
        }
    }
}
