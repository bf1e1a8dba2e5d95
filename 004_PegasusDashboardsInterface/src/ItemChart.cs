/*
 * Holds the settings for one dashboard chart item as public fields, with no methods. Numbers,
 * flags, limits and colours are all kept as strings, so the class itself does no parsing or range
 * checking. A few settings are grouped into nested objects instead. Every field, strings and
 * nested objects alike, starts as null until it is assigned.
 */
using System;

namespace Pegasus.DashboardsInterface
{
    [Serializable]
    public class ItemChart
    {
        /// <summary>
        /// Because this is a string rather than a numeric or boolean type, an unset value stays
        /// null and can be told apart from an explicit zero or false; the same holds for the other
        /// string settings.
        /// </summary>
        public string YValueField;
        public string RealTimeRefreshInterval;
        public string Animate;
        /// <summary>
        /// ColorsRanges and ColorsRangesXAxis are separate fields of the same type, so each needs
        /// its own instance.
        /// </summary>
        public ColorsRanges ColorsRanges;
        public string DecimalPrecision;
        public string DivLineDecimalPrecision;
        public string NumberPrefix;
        public string NumberSuffix;
        public string FormatNumberScale;
        public string YAxisLowerLimit;
        public string YAxisUpperLimit;
        public string YAxisLowerLimitLabel;
        public string YAxisUpperLimitLabel;
        public string YAxisDivLines;
        public string MinorTMNumber;
        public string LinkType;
        public string LinkDashboardId;
        public string LinkUrl;
        /// <summary>
        /// The link parameters are a fixed set of three numbered fields rather than a collection.
        /// </summary>
        public string LinkItemParam1Field;
        public string LinkItemParam2Field;
        public string LinkItemParam3Field;
        public LinkPopup LinkPopup;
        public string MultiDataSetMode;
        public DataSets DataSets;
        public string DefaultChart;
        public string XValueField;
        public string ZValueField;
        public string CategoryField;
        public string SetField;
        public string XAxisLabel;
        public string YAxisLabel;
        public string SecondaryYAxisLabel;
        public string CombLineSeriesName;
        public string RefreshInterval;
        public string NumDisplaySets;
        /// <summary>
        /// The series are five fixed field and name pairs, so a sixth series can only be supported
        /// by adding new fields here.
        /// </summary>
        public string SeriesField1;
        public string SeriesName1;
        public string SeriesField2;
        public string SeriesName2;
        public string SeriesField3;
        public string SeriesName3;
        public string SeriesField4;
        public string SeriesName4;
        public string SeriesField5;
        public string SeriesName5;
        public string ShowValues;
        public string ShowNames;
        public string Caption;
        public string SubCaption;
        public string NumVisiblePlot;
        public string XAxisLabelMaxLen;
        public string ShowLegend;
        public string FullHoverTxt;
        public string BgColor;
        public string CanvasBgColor;
        public string CanvasBorderColor;
        public DataColors DataColors;
        public ColorsRanges ColorsRangesXAxis;
        public string DataPlotStyle;
        public string LinkItemId;
        public string SecondaryYAxisUpperLimit;
        public string SecondaryYAxisLowerLimit;
        public string XAxisUpperLimit;
        public string XAxisLowerLimit;
        public string XAxisDivInterval;
        public string SmartLabels;
        public string SkipOverlapLabels;
        public string SmartLineSlanted;
        public TextArea TextArea;
        public string TLMode;
    }
}
