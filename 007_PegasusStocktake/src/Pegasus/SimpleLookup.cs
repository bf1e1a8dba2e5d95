/*
 * Holds one lookup-list entry: a value key, a separate sort key, one or two captions and a
 * first-column width. The three-argument constructor sets the second caption to empty and the
 * width to 0. The parameterless one leaves every string null.
 */
namespace Pegasus
{
    namespace Stocktake
    {
        public class SimpleLookup
        {
            public string ValueKey { get; set; }
            public string SortKey { get; set; }
            public string Caption { get; set; }
            public string Caption2 { get; set; }
            public int FirstColWidth { get; set; }


            public SimpleLookup(string newValue, string newSort, string newCaption)
            {
                ValueKey = newValue;
                SortKey = newSort;
                Caption = newCaption;
                // Set to empty rather than null so callers can use Caption2 without a null check
                // when only one caption is given.
                Caption2 = string.Empty;
                FirstColWidth = 0;
            }
            public SimpleLookup(string newValue, string newSort, string newCaption, string newCaption2, int firstColWidth)
            {
                ValueKey = newValue;
                SortKey = newSort;
                Caption = newCaption;
                Caption2 = newCaption2;
                FirstColWidth = firstColWidth;
            }
            /// <summary>
            /// Leaves all string properties null and FirstColWidth 0, unlike the three-argument
            /// form.
            /// </summary>
            public SimpleLookup() { }
        }
    }
}
