/*
 * Maps chart type names read from XML to the ChartType enum and to display descriptions, using two
 * arrays kept in enum order.
 */
using System;

namespace Pegasus.DashboardsInterface
{
    internal static class ChartTypes
    {
        public enum ChartType
        {
            Grid,
            SingleValue,
            SingleSeries,
            MultiSeries,
            Unknown
        }

        static string[] Types =
	{
		"Grid",
		"Chart_SingleValue",
		"Chart_SingleSet",
		"Chart_MultiSet",
		"Unknown"
	};
        static string[] Descriptions =
	{
		"General Grid",
		"Single Value",
        "Single Series",
		"Multi Series",
		"Unknown"
	};

        public static ChartType Type(string XmlType)
        {
            ChartType Type = ChartType.Grid;
            // A case-insensitive linear search; with no match the loop ends at Unknown. For
            // example "chart_singleset" stops at SingleSeries and "Pie" gives Unknown.
            for (; Type < ChartType.Unknown; Type++)
                if (string.Compare(Types[(int)Type], XmlType, true) == 0) break;
            return Type;
        }

        public static string Description(string XmlType)
        {
            // Unknown maps to the last description, so every input gives some text.
            return Descriptions[(int)Type(XmlType)];
        }
    }
}
