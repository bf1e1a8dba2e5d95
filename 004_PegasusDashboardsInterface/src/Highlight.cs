/*
 * Range holds string bounds and a background colour; HighlightSingleValues is a serializable list
 * of SingleValue entries.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Pegasus.DashboardsInterface
{
    [Serializable]
    public class Range
    {
        public string MinValue;
        public string MaxValue;
        public string BgColor;
    }

    [Serializable]
    public class HighlightSingleValues : List<SingleValue>
    {
    }
}
