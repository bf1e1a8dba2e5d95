/*
 * ColorRange holds string bounds, a colour and a label; ColorsRanges is a serializable list of
 * them.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Pegasus.DashboardsInterface
{
    [Serializable]
    public class ColorRange
    {
        public string MinValue;
        public string MaxValue;
        public string Color;
        public string Label;
    }

    [Serializable]
    public class ColorsRanges : List<ColorRange>
    {
    }
}
