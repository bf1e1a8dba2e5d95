using System;
using System.Collections;
using System.IO;
using System.Reflection;
using Microsoft.Win32;
using Pegasus.Stocktake;
using Xunit;

// The rules below share the application's static caches (summaries, details, importer).
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Pegasus.Stocktake.Tests
{
    /// <summary>
    /// A data folder of its own, named in a registry kept beside it (Mono's MONO_REGISTRY_PATH),
    /// and the preferences the importer reads, as the stocktake database would hold them.
    /// </summary>
    internal static class TestEnv
    {
        internal static readonly string DataPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "stocktake-data");

        static TestEnv()
        {
            if (Directory.Exists(DataPath)) Directory.Delete(DataPath, true);
            Directory.CreateDirectory(DataPath);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(DataPath, "registry"));
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Pegasus\Stocktake"))
            {
                key.SetValue("DataPath", DataPath);
            }

            FieldInfo field = typeof(SPreferences).GetField("preferences", BindingFlags.NonPublic | BindingFlags.Static);
            Type preference = field.FieldType.GetGenericArguments()[0];
            IList preferences = (IList)field.GetValue(null);
            preferences.Add(Activator.CreateInstance(preference, "Auditing", "Writebacks", "0"));
            preferences.Add(Activator.CreateInstance(preference, "Diagnostic", "LogImporter", "NONE"));
        }

        internal static void Init()
        {
        }

        internal static CSummary Summary(int id, string stockRef, string traceableType)
        {
            CSummary summary = new CSummary { StockRef = stockRef, Warehouse = "W1", TraceableType = traceableType };
            summary.SetID(id);
            return summary;
        }

        internal static void ClearCaches()
        {
            SSummaries.GetSummaries().Clear();
            SDetails.GetDetails().Clear();
        }
    }
}
