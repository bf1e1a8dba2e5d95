/*
 * Checks how SOperaImporter turns the pipe-separated error lines an importer reports into
 * write-back errors, conflicts, nominal-period messages and lists of locked items. Each test puts
 * a TestImporter into SOperaImporter's private importer field through reflection and queues lines
 * in its Next list. It then calls SOperaImporter, and the next working importer call moves those
 * lines into the collected errors. Lines must therefore be queued before the call expected to
 * report them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Xunit;

namespace Pegasus.Stocktake.Tests
{
    /// <summary>
    /// Reading the importer's error lines: SOperaImporter over an importer that reports what the
    /// test hands it at its next call, the way the accounts components collect their errors.
    /// </summary>
    public class ImporterTests
    {
        /// <summary>
        /// Every working call moves the queued lines into its error list and returns true, so
        /// failures show only through the collected errors.
        /// </summary>
        private class TestImporter : IOperaImportDLL
        {
            private readonly List<string> errors = new List<string>();
            /// <summary>
            /// Lines for the next working call to report. The test fills it just before the call
            /// under test.
            /// </summary>
            internal readonly List<string> Next = new List<string>();

            private bool Report()
            {
                errors.AddRange(Next);
                Next.Clear();
                return true;
            }

            /// <summary>
            /// Opening and closing report nothing, so queued lines wait for the next working call.
            /// </summary>
            public bool OpenDLL() => true;
            public bool CloseDLL() => true;
            public bool Setup(string warehouse, string user, DateTime when, string company, string switches) => Report();
            public bool AddItemForUpdate(string item, string traceableCode, int splitNumber, double quantity, string location, bool forced, byte costBasis) => Report();
            public bool SendUpdates() => Report();
            public bool BlockItems(string commaSeparatedItems) => Report();
            public bool UnblockItems(string commaSeparatedItems) => Report();
            public int ErrorCollectionCount() => errors.Count;
            /// <summary>
            /// Returns a copy, so a caller changing the returned list leaves the collected errors
            /// as they were.
            /// </summary>
            public List<string> GetErrors() => new List<string>(errors);
        }

        public ImporterTests()
        {
            TestEnv.Init();
            SGlobals.SetOperaVariant("SQL3");
        }

        private static TestImporter Inject()
        {
            // InitImporter must succeed first, and the private static field is replaced afterwards
            // so that later SOperaImporter calls reach this TestImporter.
            Assert.True(SOperaImporter.InitImporter());
            TestImporter importer = new TestImporter();
            typeof(SOperaImporter).GetField("importerDLL", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, importer);
            return importer;
        }

        private static TestImporter Open()
        {
            TestImporter importer = Inject();
            // Next is still empty here, so the Setup call inside InitWarehouse adds no errors and
            // lines queued later go to the call under test.
            Assert.True(SOperaImporter.InitWarehouse("W1", "STCKTAKE", DateTime.Now, "A", "0", true));
            return importer;
        }

        [Fact]
        public void WriteBackErrorsFollowTheirCodes()
        {
            TestImporter importer = Open();
            // The first line takes its stock reference from the sixth field rather than the third.
            // The serial line packs a reference padded to 16 characters, followed by the serial.
            importer.Next.AddRange(new[]
            {
                "62000420|E|cstwh|0|Record locked|LOCKED",
                "62500171|E|GONE|0|x",
                "62500172|E|OFF|0|x",
                "62600080|E|" + "SER".PadRight(16) + "   SN1|0|x",
                "62700040|E|PART|0|x",
                "62500173|W|CHANGED   |05/03/2024|4",
                "55000001|E|NL|0|closed",
                "55000001|E|NL|0|closed",
                "12345678|W|ODD|0|unknown",
            });

            List<SOperaImporter.WritebackError> errors = SOperaImporter.RunUpdates();

            // Nine lines give seven entries. The first six map one to one, the trailing spaces of
            // CHANGED are dropped, and the last three lines yield a single '*' entry.
            Assert.Equal(new[] { "LOCKED", "GONE", "OFF", "SER", "PART", "CHANGED", "*" }, errors.Select(x => x.StockRef));
            Assert.Equal(new[] { true, false, false, false, false, true, true }, errors.Select(x => x.IsTemporary));
            Assert.Equal("SN1", errors[3].TraceableRef);
            Assert.True(errors[4].PartialError);
            Assert.True(errors[5].CanForceThrough);
            Assert.All(errors, x => Assert.Equal("W1", x.Warehouse));
            Assert.True(SOperaImporter.HasOtherErrors);

            // Changed items, and their test-mode form, are not other errors.
            importer = Open();
            importer.Next.AddRange(new[] { "62500173|W|CHANGED|05/03/2024|4", "62599999|W|CHANGED|0|test mode" });
            Assert.Single(SOperaImporter.RunUpdates());
            Assert.False(SOperaImporter.HasOtherErrors);
        }

        [Fact]
        public void ChangedItemBecomesAConflict()
        {
            // The caches are static and shared between tests, so they are emptied before the two
            // summaries are added.
            TestEnv.ClearCaches();
            SSummaries.GetSummaries().Add(TestEnv.Summary(1, "ITEM", "N"));
            CSummary batched = TestEnv.Summary(2, "BAT", "B");
            CBatchSerial batch = new CBatchSerial { Batch = "B1" };
            batch.SetID(7);
            batched.TraceableNumbers.Add(batch);
            SSummaries.GetSummaries().Add(batched);
            SConflicts.Conflicts = new List<CConflict>();
            TestImporter importer = Open();

            // Each queued line is reported by the AddItemForUpdate call that follows it.
            importer.Next.Add("62500173|W|ITEM|05/03/2024|4");
            SOperaImporter.AddItemForUpdate("ITEM", 10, false, 1);
            importer.Next.Add("62500173|W|BAT|05/03/2024|3");
            SOperaImporter.AddItemForUpdate("BAT", "B1", 1, 5, string.Empty, false, 1);
            importer.Next.Add("62500173|W|ITEM|05/03/2024|4");
            SOperaImporter.AddItemForUpdate("ITEM", 10, true, 1);

            // The third, forced call for ITEM raises no third conflict.
            Assert.Equal(2, SConflicts.Conflicts.Count);
            CConflict plain = SConflicts.Conflicts[0];
            Assert.Equal(1, plain.ID);
            Assert.Equal(16, plain.CountedPlusOpera.QtyRaw);
            // The line's date 05/03/2024 is read day first, giving 5 March.
            Assert.Equal(new DateTime(2024, 3, 5), plain.DateStarted);
            Assert.Null(plain.Chosen.QtyRaw);
            Assert.Equal(7, SConflicts.Conflicts[1].TraceableID);
            Assert.Equal(7, SConflicts.Conflicts[1].CountedPlusOpera.QtyRaw);
            Assert.True(SOperaImporter.HasTransactedErrors);
        }

        [Fact]
        public void ClosedNominalPeriodStopsOnlyAWriteBack()
        {
            // Inject is used rather than Open, so the InitWarehouse call below is the one that
            // reports the queued line.
            TestImporter importer = Inject();
            importer.Next.Add("55000001|E|NL|0|Period closed");
            // With the last argument false, the closed-period line neither fails InitWarehouse nor
            // sets NominalPeriodError. With true it does both, and its text reaches
            // ImportErrors.txt.
            Assert.True(SOperaImporter.InitWarehouse("W1", "STCKTAKE", DateTime.Now, "A", "0", false));
            Assert.Equal(string.Empty, SOperaImporter.NominalPeriodError);

            importer = Inject();
            importer.Next.Add("55000001|E|NL|0|Period closed");
            Assert.False(SOperaImporter.InitWarehouse("W1", "STCKTAKE", DateTime.Now, "A", "0", true));
            Assert.Contains("Nominal Ledger", SOperaImporter.NominalPeriodError);
            Assert.Contains("Period closed", File.ReadAllText(Path.Combine(TestEnv.DataPath, "ImportErrors.txt")));
        }

        [Fact]
        public void LockedItemsAreReturnedUnmarked()
        {
            TestImporter importer = Open();
            importer.Next.AddRange(new[] { "00000109|E|A   |0|locked", "00000109|E|C   |0|locked" });
            // Only the items reported as locked come back, kept with their padding. B is left out.
            Assert.Equal("A   ,C   ", SOperaImporter.BlockItems("A   ,B   ,C   "));

            importer = Open();
            importer.Next.AddRange(new[] { "00000109|E|A|0|locked", "00000108|E|cstwh|0|table locked" });
            // A line for the cstwh table makes the whole list come back, though only A was
            // reported on its own.
            Assert.Equal("A,B", SOperaImporter.BlockItems("A,B"));

            Open();
            // With nothing queued, no items come back.
            Assert.Equal(string.Empty, SOperaImporter.UnblockItems("A,B"));
        }
    }
}
