/*
 * Maps a one-letter row status string to a background brush for WPF bindings, in one direction
 * only. Each known status has a preference name and a fallback colour. If the preference holds an
 * eight-digit ARGB hex value, it overrides the fallback. A converter parameter of 1 turns the
 * result into a white-to-colour gradient, and unknown statuses get the system window brush.
 */
namespace Pegasus.Stocktake
{
    using System;
    using System.Globalization;
    using System.Windows.Data;
    using System.Windows.Media;

    public class CellBackgroundConverter : IValueConverter
    {
        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // A null value throws here; the empty string is a status of its own, shown as Ready.
            string status = value.ToString();
            // Only a parameter of 1 has an effect and any other number keeps the solid brush,
            // while a non-numeric parameter throws FormatException.
            int styleOverRide = parameter == null ? 0 : int.Parse(parameter.ToString());

            switch (status)
            {
                case "U":
                    return GetBrushFromPreferences("Unassigned", Colors.LightBlue, styleOverRide);
                case "R":
                    return GetBrushFromPreferences("Range", Colors.Pink, styleOverRide);
                case "S":
                    return GetBrushFromPreferences("SplitNotAllowed", Colors.Pink, styleOverRide);
                case "D":
                    return GetBrushFromPreferences("Discrepancy", Colors.Pink, styleOverRide);
                case "P":
                    return GetBrushFromPreferences("Pending", Colors.LightBlue, styleOverRide);
                case "X":
                    return GetBrushFromPreferences("Attention", Colors.Pink, styleOverRide);
                case "W":
                    return GetBrushFromPreferences("WriteBackComplete", Colors.LightGray, styleOverRide);
                case "Z":
                    return GetBrushFromPreferences("WriteBackImpossible", Colors.LightGray, styleOverRide);
                case "E":
                    return GetBrushFromPreferences("WriteBackWithExceptions", Colors.LightGray, styleOverRide);
                case "A":
                    return GetBrushFromPreferences("Accepted", Colors.PaleGreen, styleOverRide);
                case "L":
                    return GetBrushFromPreferences("Deleted", Colors.White, styleOverRide);
                case "J":
                    return GetBrushFromPreferences("Rejected", Colors.LightGray, styleOverRide);
                case "I":
                    return GetBrushFromPreferences("Incomplete", Colors.LightGray, styleOverRide);
                case "":
                    return GetBrushFromPreferences("Ready", Colors.PaleGreen, styleOverRide);
            }

            // Any status not listed above, lowercase letters included, falls back to the system
            // window brush.
            return System.Windows.SystemColors.WindowBrush;
        }

        private Brush GetBrushFromPreferences(string name, Color useIfNotFound, int styleOverRide)
        {
            //// Create a new brush and set to the default colour
            Brush ans = new SolidColorBrush(useIfNotFound);
            // Holds the colour the gradient fades to, so the gradient also follows a preference
            // override.
            Color secondary = useIfNotFound;

            //// See if we have the name we want in the preferences table
            string byName = string.Empty;
            byName = SPreferences.GetPreference("BackColour", name);

            // Only an eight-character value is read, as AARRGGBB hex; "FF90EE90" gives alpha 255,
            // red 144, green 238, blue 144. Other lengths keep the fallback, and non-hex
            // characters of the right length throw.
            if (byName.Length == 8)
            {
                //// Ok - We have a colour setting, so create a new brush from this
                byte alpha = System.Convert.ToByte(byName.Substring(0, 2), 16);
                byte red = System.Convert.ToByte(byName.Substring(2, 2), 16);
                byte green = System.Convert.ToByte(byName.Substring(4, 2), 16);
                byte blue = System.Convert.ToByte(byName.Substring(6, 2), 16);
                secondary = Color.FromArgb(alpha, red, green, blue);
                ans = new SolidColorBrush(secondary);
            }

            if (styleOverRide == 1)
            {
                // Replaces the solid brush with a gradient at 90 degrees, from white to the chosen
                // colour.
                ans = new LinearGradientBrush(Colors.White, secondary, 90.0);
            }

            return ans;
        }

        object IValueConverter.ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Conversion runs one way only, so binding back throws.
            throw new NotSupportedException();
        }
    }
}
