using System;
using System.IO;
using Microsoft.Win32;

namespace Pegasus.SchedulerInterface
{
    static class CUtilities
    {
        /// <summary>
        /// A value of the scheduler's registry key, empty when absent.
        /// </summary>
        internal static string GetSchedulerSetting(string name)
        {
            try
            {
                return Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Pegasus\Scheduler", name, string.Empty).ToString();
            }
            catch { return string.Empty; }
        }

        /// <summary>
        /// VERNO from the [ReleaseInformation] section of a release file, trimmed; empty when the
        /// file, section or key is missing.
        /// </summary>
        internal static string GetPegrelVersion(string pegrelFile)
        {
            if (!File.Exists(pegrelFile))
                return string.Empty;

            string section = string.Empty;
            foreach (var rawLine in File.ReadAllLines(pegrelFile))
            {
                var line = rawLine.Trim();
                int equals = line.IndexOf('=');
                if (line.StartsWith("[") && line.EndsWith("]"))
                    section = line.Substring(1, line.Length - 2).Trim();
                else if (equals > 0 && section.Equals("ReleaseInformation", StringComparison.OrdinalIgnoreCase) &&
                         line.Substring(0, equals).Trim().Equals("VERNO", StringComparison.OrdinalIgnoreCase))
                    return line.Substring(equals + 1).Trim();
            }
            return string.Empty;
        }
    }
}
