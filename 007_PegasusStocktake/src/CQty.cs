/*
 * Keeps a quantity as a whole number of smallest units in QtyRaw and converts it to and from
 * display text. With Factor above zero the text is packs/units, so with Factor 12 the value 40
 * shows as "3/04"; with Factor zero it is a decimal with DPs places, stored scaled up, so 1.15
 * with 2 DPs is 115. Setting QtyFormatted parses through ParseMultiQty and ParseQty, and reading
 * it formats through FormatQty, both with the current Factor and DPs.
 */
using System;
using System.Collections.Generic;

namespace Pegasus.Stocktake
{
    public class CQty
    {
        public double? QtyRaw { get; set; }
        public int Factor { get; set; }
        public int DPs { get; set; }
        public string QtyFormatted
        { 
            get { return FormatQty(this.QtyRaw, this.Factor, this.DPs); }
            // Factor and DPs are read at the moment of setting, so they must be set first; text
            // that yields no quantity sets QtyRaw to null.
            set { QtyRaw = ParseMultiQty(value, Factor, DPs); }
        }

        public CQty()
        {
            // QtyRaw starts at zero, not null, so a new instance formats as "0" rather than empty
            // text.
            this.QtyRaw = default(double);
            this.Factor = 0;
            this.DPs = 0;
        }

        public CQty(double? newQtyRaw, int newFactor, int newDPs)
        {
            this.QtyRaw = newQtyRaw;
            this.Factor = newFactor;
            this.DPs = newDPs;
        }

        public CQty(string newQtyFormatted, int newFactor, int newDPs)
        {
            this.Factor = newFactor;
            this.DPs = newDPs;
            // Must come after Factor and DPs, since the QtyFormatted setter parses with them.
            this.QtyFormatted = newQtyFormatted;
        }

        public static string ExampleFormat(int factor, int decimalPlaces)
        {
            // Formats zero, e.g. Factor 12 gives "0/00" and Factor 0 with 2 DPs gives "0.00".
            string result = new CQty(0, factor, decimalPlaces).QtyFormatted;

            return result;
        }

        public override string ToString()
        {
            return this.QtyFormatted;
        }

        private double? ParseMultiQty(string qtystring, int factor, int dps)
        {
            // Parts are split on "+" and summed, so "1/6 + 2" with Factor 12 gives 18 + 24 = 42.
            // Parts that do not parse are skipped, and total stays null when none parses, as with
            // empty text.
            double? total = null;
            List<string> parts = new List<string>(qtystring.Split('+'));

            foreach (string part in parts)
            {
                double? partQty = ParseQty(part.Trim(), factor, dps);
                if (partQty.HasValue) total = (total ?? 0) + partQty;
            }

            return total;
        }

        private double? ParseQty(string formattedQuantity, int factor, int decimalPlaces)
        {
            double? result = null;
            int sign = 1;

            if (formattedQuantity.Trim() != string.Empty)
            {
                formattedQuantity = formattedQuantity.Trim();
                if (formattedQuantity.StartsWith("-"))
                {
                    sign = -1;
                    formattedQuantity = formattedQuantity.Substring(1);
                }

                if (factor > 0)
                {
                    if (formattedQuantity.Contains("/"))
                    {
                        string[] parts = formattedQuantity.Split('/');
                        if (parts.Length == 2)
                        {
                            int packs = 0;
                            int units = 0;
                            // The non-short-circuit | runs both parses, then && binds before ||,
                            // so either side may be empty: with Factor 12, "/5" gives 5, "3/"
                            // gives 36 and "/" alone gives 0. Units must be below Factor, so
                            // "1/12" gives null.
                            if (int.TryParse(parts[0], out packs) | int.TryParse(parts[1], out units) && units < factor || formattedQuantity == "/")
                                result = packs * factor + units;
                        }
                    }
                    else
                    {
                        int packs = 0;
                        // A plain number counts whole packs: "2" with Factor 12 gives 24.
                        if (int.TryParse(formattedQuantity, out packs)) result = packs * factor;
                    }
                }
                else
                {
                    double quantity = 0;
                    // A lone "." is accepted as zero. The product is rounded to whole smallest units,
                    // so 1.15 with 2 DPs gives 115, not 114.99999999999999.
                    if (double.TryParse(formattedQuantity, out quantity) || formattedQuantity == ".")
                        result = Math.Round(quantity * Math.Pow(10, decimalPlaces));
                }
            }

            // The leading "-" stripped above is applied here, so "-1/6" with Factor 12 gives -18.
            if (result.HasValue) return result * sign;
            return result;
        }

        private string FormatQty(double? qty, int factor, int dps)
        {
            long remainder = 0;
            string sign = string.Empty;
            string wholePart = string.Empty;
            string fractionPart = string.Empty;
            string separator = ".";

            if (!qty.HasValue) return string.Empty;

            // Formatting works on the absolute value and puts the sign in front, so -18 with
            // Factor 12 shows as "-1/06".
            if (qty < 0)
            {
                qty = -qty;
                sign = "-";
            }

            if (factor == 0)
            {
                separator = dps == 0 ? string.Empty : ".";
                // The value is truncated to int and split by 10^DPs: 115 with 2 DPs gives 1 and
                // 15, shown "1.15", and 5 gives "0.05" after padding.
                wholePart = Math.DivRem((long)(int)qty.Value, (long)(int)Math.Pow(10, dps), out remainder).ToString();
                fractionPart = dps != 0 ? Math.Abs(remainder).ToString().PadLeft(dps, '0') : string.Empty;
            }
            else
            {
                separator = "/";
                wholePart = Math.DivRem((long)(int)qty.Value, (long)factor, out remainder).ToString();
                // Units are padded to ceiling(log10 Factor) digits: Factor 12 pads to 2, Factor 10
                // to 1, and Factor 1 to none, so 5 shows as "5/0".
                fractionPart = Math.Abs(remainder).ToString().PadLeft((int)Math.Ceiling(Math.Log(factor, 10)), '0');
            }

            return sign + wholePart + separator + fractionPart;
        }

        /// <summary>
        /// Tolerance is a percentage, e.g. expected 100 with tolerance 5 accepts 95 to 105
        /// inclusive, and expected -100 accepts -105 to -95.
        /// </summary>
        public static bool InRange(double qtyExpected, double qtyCounted, double tolerance)
        {
            // An expected quantity of zero makes both bounds zero, so only a count of zero passes
            // whatever the tolerance.
            double lower = qtyExpected * (1 - tolerance / 100), upper = qtyExpected * (1 + tolerance / 100);
            return qtyCounted >= Math.Min(lower, upper) && qtyCounted <= Math.Max(lower, upper);
        }
    }
}
