/*
 * Checks the rules the stocktake screens rest on: reading and showing quantities, tolerance
 * windows and the statuses details, batch or serial entries, summaries and worksheets take from
 * their counts. It also checks SQL literals, CSV exclusion, grid sorting and settings persistence.
 * Details and summaries go into shared static caches, which the constructor empties so each test
 * starts from none. Each test calls Recalc after every change and then checks the status it
 * leaves.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using Xunit;

namespace Pegasus.Stocktake.Tests
{
    /// <summary>
    /// Quantities, the statuses counts give, and the utilities the screens rest on.
    /// </summary>
    public class RulesTests
    {
        public RulesTests()
        {
            // Calling the empty Init runs TestEnv's static constructor, which sets up the data
            // folder, the registry entry and the preferences before any test uses them.
            TestEnv.Init();
            TestEnv.ClearCaches();
        }

        /// <summary>
        /// With a factor of 12, 41 shows as 3 packs and 5 units, the units padded to two digits,
        /// but with a factor of 10 they are not padded. Without a factor the value is scaled by dps
        /// places, so -150 at 2 places shows -1.50. Null shows as empty text.
        /// </summary>
        [Theory]
        [InlineData(41.0, 12, 0, "3/05")]
        [InlineData(25.0, 10, 0, "2/5")]
        [InlineData(-150.0, 0, 2, "-1.50")]
        [InlineData(7.0, 0, 0, "7")]
        [InlineData(null, 12, 0, "")]
        public void QuantityShowsPacksAndUnitsOrDecimals(double? raw, int factor, int dps, string text)
        {
            Assert.Equal(text, new CQty(raw, factor, dps).QtyFormatted);
        }

        /// <summary>
        /// At factor 12, '1/2+3' is 14 plus 3 whole packs (36), giving 50. The minus in '-1/6'
        /// covers both parts, giving -(12+6). '1/12' gives null, and '/' reads as 0. At 2 places
        /// 1.5 becomes 150. 'x+2' keeps the readable 2, but 'abc' alone gives null.
        /// </summary>
        [Theory]
        [InlineData("3/05", 12, 0, 41.0)]
        [InlineData("1/2+3", 12, 0, 50.0)]
        [InlineData("-1/6", 12, 0, -18.0)]
        [InlineData("1/12", 12, 0, null)]
        [InlineData("/", 12, 0, 0.0)]
        [InlineData("1.5", 0, 2, 150.0)]
        [InlineData("1.15", 0, 2, 115.0)]
        [InlineData("x+2", 0, 0, 2.0)]
        [InlineData("abc", 0, 2, null)]
        public void QuantityReadsWhatIsTyped(string text, int factor, int dps, double? raw)
        {
            Assert.Equal(raw, new CQty(text, factor, dps).QtyRaw);
        }

        [Fact]
        public void ToleranceBoundsAreInclusive()
        {
            // Five per cent of 100 is 5, so the window runs from 95 to 105 with both ends
            // accepted. 94.9 and 105.1 fall outside.
            Assert.True(CQty.InRange(100, 95, 5));
            Assert.True(CQty.InRange(100, 105, 5));
            Assert.False(CQty.InRange(100, 94.9, 5));
            Assert.False(CQty.InRange(100, 105.1, 5));
        }

        /// <summary>
        /// Puts the detail, with Existing 100, into the shared cache so that later Recalc calls can
        /// see it.
        /// </summary>
        private static CDetail Detail(short sub, string status, decimal? counted, int summary = 1)
        {
            CDetail detail = new CDetail { SummaryID = summary, SubID = sub, Status = status, Counted = counted, Existing = 100 };
            SDetails.GetDetails().Add(detail);
            return detail;
        }

        [Fact]
        public void DetailStatusFollowsTheSummaryTolerance()
        {
            CSummary summary = TestEnv.Summary(1, "ITEM", "N");
            summary.TolerancePC = 5;
            SSummaries.GetSummaries().Add(summary);
            // Against Existing 100 at 5 per cent, 96 clears the status, 90 gives R and no count
            // gives P. A status of A stays whatever is counted.
            CDetail detail = Detail(1, "P", 96);
            detail.Recalc();
            Assert.Equal(string.Empty, detail.Status);
            detail.Counted = 90;
            detail.Recalc();
            Assert.Equal("R", detail.Status);
            detail.Counted = null;
            detail.Recalc();
            Assert.Equal("P", detail.Status);
            detail.Status = "A";
            detail.Counted = 90;
            detail.Recalc();
            Assert.Equal("A", detail.Status);
        }

        [Fact]
        public void BatchSerialStatusTakesPendingThenRangeThenSplitThenDisagreement()
        {
            CBatchSerial traceable = new CBatchSerial();
            List<CDetail> Lines(params (string Status, decimal? Counted)[] lines) => lines.Select(x => new CDetail { Status = x.Status, Counted = x.Counted }).ToList();

            // Any P wins, then R, then S. Agreeing counts clear the status and set Chosen, while
            // differing ones give D with no Chosen.
            traceable.Recalc(Lines(("R", 5), ("P", null)));
            Assert.Equal("P", traceable.Status);
            traceable.Recalc(Lines(("S", 5), ("R", 5)));
            Assert.Equal("R", traceable.Status);
            traceable.Recalc(Lines(("", 5), ("S", 6)));
            Assert.Equal("S", traceable.Status);
            traceable.Recalc(Lines(("", 5), ("", 6)));
            Assert.Equal("D", traceable.Status);
            Assert.Null(traceable.Chosen);
            // J and L lines stay out of the agreement, even an L with no count, so the two 5s
            // agree.
            traceable.Recalc(Lines(("", 5), ("", 5), ("J", 9)));
            Assert.Equal(string.Empty, traceable.Status);
            Assert.Equal(5, traceable.Chosen);
            traceable.Recalc(Lines(("L", null), ("J", 9), ("", 5), ("", 5)));
            Assert.Equal(string.Empty, traceable.Status);
            Assert.Equal(5, traceable.Chosen);
            // A is kept though 1 and 2 disagree.
            traceable.Status = "A";
            traceable.Recalc(Lines(("", 1), ("", 2)));
            Assert.Equal("A", traceable.Status);
        }

        [Fact]
        public void SummaryStatusAndChosenCountComeFromItsSheets()
        {
            CSummary summary = TestEnv.Summary(1, "ITEM", "N");
            // Two sheets are required but only one sub is set, so the summary shows U.
            summary.MinimumSubs = 2;
            summary.SubID1 = 1;
            SSummaries.GetSummaries().Add(summary);
            summary.Recalc();
            Assert.Equal("U", summary.Status);

            summary.SubID2 = 2;
            CDetail first = Detail(1, "P", null);
            CDetail second = Detail(2, "R", 8);
            summary.Recalc();
            Assert.Equal("P", summary.Status);
            first.Status = "S";
            first.Counted = 8;
            summary.Recalc();
            Assert.Equal("S", summary.Status);
            // No count is chosen while a sheet still has a status.
            Assert.Null(summary.ChosenCount);

            first.Status = second.Status = string.Empty;
            first.Counted = second.Counted = 7;
            summary.Recalc();
            Assert.Equal(string.Empty, summary.Status);
            // Both sheets count 7, so 7 is chosen and both are counted as returned.
            Assert.Equal(7, summary.ChosenCount);
            Assert.Equal(2, summary.SubsReturned);

            second.Counted = 9;
            summary.Recalc();
            // 7 against 9 gives D and drops the chosen count.
            Assert.Equal("D", summary.Status);
            Assert.Null(summary.ChosenCount);
        }

        /// <summary>
        /// Each string splits on commas into line statuses for sheet 3, empty parts included. P
        /// beats blank, all L stays L, and blank with A, J and L clears. Blank with R gives X, and
        /// W comes before Z and L.
        /// </summary>
        [Theory]
        [InlineData("P,", "P")]
        [InlineData("L,L", "L")]
        [InlineData(",A,J,L", "")]
        [InlineData(",R", "X")]
        [InlineData("W,Z,L", "W")]
        public void WorksheetStatusFollowsItsLines(string lines, string status)
        {
            foreach (string line in lines.Split(',')) Detail(3, line, 1);
            CWorksheet sheet = new CWorksheet { Sub = 3, Status = "U" };
            sheet.Recalc();
            Assert.Equal(status, sheet.Status);
        }

        [Fact]
        public void ValuesBecomeSqlLiterals()
        {
            // Strings are quoted as N'...' with apostrophes doubled. Nulls become NULL, booleans 1
            // or 0, and dates an ISO form with milliseconds. A long throws.
            Assert.Equal("N'O''Neil'", "O'Neil".ToSQL());
            Assert.Equal("NULL", ((string)null).ToSQL());
            Assert.Equal("NULL", ((int?)null).ToSQL());
            Assert.Equal("5", ((short?)5).ToSQL());
            Assert.Equal("3", ((byte)3).ToSQL());
            Assert.Equal("1", true.ToSQL());
            Assert.Equal("0", false.ToSQL());
            Assert.Equal("N'2021-03-05T14:07:09.250'", new DateTime(2021, 3, 5, 14, 7, 9, 250).ToSQL());
            Assert.Throws<NotImplementedException>(() => 5L.ToSQL());

            // Finnish culture writes decimals with a comma, so these checks show output stays the
            // same under any culture. The finally restores the culture for later tests.
            CultureInfo culture = CultureInfo.CurrentCulture;
            CultureInfo.CurrentCulture = new CultureInfo("fi-FI");
            try
            {
                Assert.Equal("-1.5", (-1.5m).ToSQL());
                Assert.Equal("0.25", ((double?)0.25).ToSQL());
                Assert.Equal("N'2021-03-05T14:07:09.250'", new DateTime(2021, 3, 5, 14, 7, 9, 250).ToSQL());
            }
            finally
            {
                CultureInfo.CurrentCulture = culture;
            }
        }

        [Fact]
        public void CsvListLosesTheExcludedItems()
        {
            // Every copy of b goes. Matching is exact, so ' b' with its space stays.
            Assert.Equal("a,c", SUtilities.CSVexcludeCSV("a,b,c,b", "b"));
            Assert.Equal("a, b", SUtilities.CSVexcludeCSV("a, b", "b"));
            Assert.Equal(string.Empty, SUtilities.CSVexcludeCSV(string.Empty, "x"));
        }

        [Fact]
        public void GridSortRulesOrderTheSummaries()
        {
            IQueryable<CSummary> summaries = new[] { ("W2", "A"), ("W1", "B"), ("W1", "C") }.Select(x => new CSummary { Warehouse = x.Item1, StockRef = x.Item2 }).AsQueryable();

            // Ascending by Warehouse puts W1's B and C first in input order. ThenBy on StockRef
            // descending turns them round to C, B.
            Assert.Equal(new[] { "B", "C", "A" }, summaries.OrderBy(new SortDescription("Warehouse", ListSortDirection.Ascending)).Select(x => x.StockRef));
            Assert.Equal(new[] { "A", "B", "C" }, summaries.OrderBy(new SortDescription("Warehouse", ListSortDirection.Descending)).Select(x => x.StockRef));
            Assert.Equal(new[] { "C", "B", "A" }, summaries.OrderBy(new SortDescription("Warehouse", ListSortDirection.Ascending)).ThenBy(new SortDescription("StockRef", ListSortDirection.Descending)).Select(x => x.StockRef));
        }

        [Fact]
        public void SettingsSurviveSaveAndReload()
        {
            SSettingsXML.LoadFile();
            SSettingsXML.UpdateSetting("SQLServer", "127.0.0.1,1433");
            SSettingsXML.UpdateSetting("SQLDatabase", "Stocktake");
            SSettingsXML.UpdateSetting("Empty", string.Empty);
            SSettingsXML.SaveFile();
            // Changed after SaveFile, so the reload below loses it.
            SSettingsXML.UpdateSetting("SQLServer", "unsaved");

            SSettingsXML.LoadFile();
            Assert.Equal("127.0.0.1,1433", SSettingsXML.GetSetting("SQLServer"));
            Assert.Equal("Stocktake", SSettingsXML.GetSetting("SQLDatabase"));
            Assert.Equal(string.Empty, SSettingsXML.GetSetting("Empty"));
            // An empty value reads back empty, and an unknown name gives null.
            Assert.Null(SSettingsXML.GetSetting("Missing"));

            SSettingsXML.RemoveSetting("Empty");
            SSettingsXML.SaveFile();
            // SaveFile keeps the previous file as Settings.Backup.xml, which still has Empty,
            // while the new Settings.xml has dropped it.
            Assert.Contains("Empty", File.ReadAllText(Path.Combine(TestEnv.DataPath, "Settings.Backup.xml")));
            Assert.DoesNotContain("Empty", File.ReadAllText(Path.Combine(TestEnv.DataPath, "Settings.xml")));
        }
    }
}
