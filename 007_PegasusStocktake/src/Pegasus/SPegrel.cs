/*
 * Reads the RELNO, VERNO, RDESC and BTIME values from the ReleaseInformation section of an INI
 * file through the Win32 GetPrivateProfileString call. Two such files count as matching only when
 * all four values are equal.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace Pegasus
{
    namespace Stocktake
    {
        internal class SPegrel
        {
            public struct Pegrel
            {
                public string RelNo;
                public string VerNo;
                public string RDesc;
                public string BTime;
            }

            [DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
            private static extern int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath);

            private static string IniReadValue(string fileINI, string section, string key)
            {
                // The buffer holds 255 characters; the API cuts longer values short.
                var value = new StringBuilder(255);
                try
                {
                    // The default is empty, so a missing file, section or key gives an empty
                    // string. Any exception is swallowed and also leaves it empty.
                    GetPrivateProfileString(section, key, string.Empty, value, 255, fileINI);
                }
                catch
                {
                }
                return value.ToString().Trim();
            }

            internal static Pegrel GetPegrel(string pegrelFile)
            {
                return new Pegrel
                {
                    RelNo = IniReadValue(pegrelFile, "ReleaseInformation", "RELNO"),
                    VerNo = IniReadValue(pegrelFile, "ReleaseInformation", "VERNO"),
                    RDesc = IniReadValue(pegrelFile, "ReleaseInformation", "RDESC"),
                    BTime = IniReadValue(pegrelFile, "ReleaseInformation", "BTIME")
                };
            }

            internal static bool PegRelsMatch(string pegrelFile1, string pegrelFile2)
            {
                var first = GetPegrel(pegrelFile1);
                var second = GetPegrel(pegrelFile2);
                // Strings are compared exactly after trimming, so two files that are both missing
                // match, because every field is empty.
                return first.RelNo == second.RelNo && first.VerNo == second.VerNo && first.RDesc == second.RDesc && first.BTime == second.BTime;
            }
        }
    }
}
