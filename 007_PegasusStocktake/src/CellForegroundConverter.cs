/*
 * Turns a one-letter item or worksheet status into the foreground brush for a WPF data grid cell.
 * Each known code names a preference in the "ForeColour" set, and GetBrushFromPreferences reads it
 * through SPreferences. An eight-digit ARGB hex value becomes a new solid brush; otherwise a fixed
 * default brush for that code is used. Conversion only works one way.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace Pegasus.Stocktake
{
    public class CellForegroundConverter : IValueConverter
    {
        object IValueConverter.Convert ( object value, Type targetType, object parameter, CultureInfo culture )
        {
            // The value must not be null, because ToString is called on it directly; an empty
            // string selects the Ready colour.
            var itemStatus = value.ToString ( );
            switch ( itemStatus )
            {
                // The letters cover item, worksheet and stocktake status codes from SGlobals. A
                // letter shared by two lists, such as "P" or "W", gets one colour whichever list
                // it came from.
                case "U":
                    return GetBrushFromPreferences ( "Unassigned", Brushes.Black );
                case "R":
                    return GetBrushFromPreferences ( "Range", Brushes.Black );
                case "S":
                    return GetBrushFromPreferences ( "SplitNotAllowed", Brushes.Black );
                case "D":
                    return GetBrushFromPreferences ( "Discrepancy", Brushes.Black );
                case "P":
                    return GetBrushFromPreferences ( "Pending", Brushes.Black );
                case "X":
                    return GetBrushFromPreferences ( "Attention", Brushes.Black );
                case "W":
                    return GetBrushFromPreferences ( "WriteBackComplete", Brushes.DarkBlue );
                case "Z":
                    return GetBrushFromPreferences ( "WriteBackImpossible", Brushes.DarkRed );
                case "E":
                    return GetBrushFromPreferences ( "WriteBackWithExceptions", Brushes.Indigo );
                case "A":
                    return GetBrushFromPreferences ( "Accepted", Brushes.Black );
                case "L":
                    return GetBrushFromPreferences ( "Deleted", Brushes.DarkGray );
                case "J":
                    return GetBrushFromPreferences ( "Rejected", Brushes.Black );
                case "I":
                    return GetBrushFromPreferences ( "Incomplete", Brushes.DarkRed );
                case "":
                    return GetBrushFromPreferences ( "Ready", Brushes.Black );
                default:
                    // Any code not listed gets the window text brush.
                    return SystemColors.WindowTextBrush;
            }
        }
        /// <summary>
        /// Example: "FF00008B" splits into a=255, r=0, g=0, b=139. A value of any other length,
        /// including the empty string that SPreferences returns for a missing preference, gives
        /// useIfNotFound. An eight-character value with a non-hex character makes Convert.ToByte
        /// throw FormatException. A new brush is built on every call.
        /// </summary>
        private Brush GetBrushFromPreferences ( string name, Brush useIfNotFound )
        {
            var colourCode = string.Empty;
            colourCode = SPreferences.GetPreference ( "ForeColour", name );
            // An argb hex colour code will be two hex characters per component.
            if ( colourCode.Length == 8 )
            {
                var a = Convert.ToByte ( colourCode.Substring ( 0, 2 ), 16 );
                var r = Convert.ToByte ( colourCode.Substring ( 2, 2 ), 16 );
                var g = Convert.ToByte ( colourCode.Substring ( 4, 2 ), 16 );
                var b = Convert.ToByte ( colourCode.Substring ( 6, 2 ), 16 );
                return new SolidColorBrush ( Color.FromArgb ( a, r, g, b ) );
            }
            return useIfNotFound;
        }
        object IValueConverter.ConvertBack ( object value, Type targetType, object parameter, CultureInfo culture )
        {
            // A brush cannot be mapped back to a status code, so any binding that writes back
            // through this converter gets NotSupportedException.
            throw new NotSupportedException ( );
        }
    }
}
