/*
 * Maps an Opera variant code to a display name and to the registry keys holding that variant's
 * settings. Settings are read from the server key first, with the client key as fallback.
 * GetOperaSystemFolder builds on that lookup to locate the system folder.
 */
using System;
using System.IO;
using Microsoft.Win32;

namespace Pegasus.SchedulerInterface
{
    static class COpera
    {
        internal static string GetVariantDescription(string variant)
        {
            if (variant == "VFP")
                return "Opera II Enterprise";

            if (variant == "SQL")
                return "Opera II Enterprise SQL";

            if (variant == "VFP3")
                return "Opera 3";

            if (variant == "SQL3")
                return "Opera 3 SQL";

            // Unknown codes, null included, yield an empty description.
            return string.Empty;
        }

        private static string GetVariantRegistryBaseClient(string variant)
        {
           switch (variant)
           {
              case "VFP":
                 return @"HKEY_LOCAL_MACHINE\SOFTWARE\Pegasus\Client VFP";
              case "SQL":
                 return @"HKEY_LOCAL_MACHINE\SOFTWARE\Pegasus\Client SQL";
              case "VFP3":
                 return @"HKEY_LOCAL_MACHINE\SOFTWARE\Pegasus\O3 Client VFP";
              case "SQL3":
                 return @"HKEY_LOCAL_MACHINE\SOFTWARE\Pegasus\O3 Client SQL";
           }
           return string.Empty;
        }

        private static string GetVariantRegistryBaseServer(string variant)
        {
            // Derives the server key by text substitution, so "...\Pegasus\O3 Client SQL" becomes
            // "...\Pegasus\O3 Server SQL", while an unknown variant stays empty.
            return GetVariantRegistryBaseClient(variant).Replace("Client", "Server");
        }

        public static string GetOperaRegistrySetting(string variant, string setting)
        {
            string result = string.Empty;

            try
            {
                // A missing key makes GetValue return null and ToString throw, and an unknown
                // variant gives the rootless path "\System". Both fall into the empty catch and
                // leave result empty.
                result = Registry.GetValue(GetVariantRegistryBaseServer(variant) + @"\System", setting, string.Empty).ToString();
            }
            catch { }

            // A server value that is empty, whether missing or blank, falls back to the client
            // key.
            if (result == string.Empty)
            {
                try
                {
                    result = Registry.GetValue(GetVariantRegistryBaseClient(variant) + @"\System", setting, string.Empty).ToString();
                }
                catch { }
            }
            return result;
        }

        public static string GetOperaSystemFolder(string variant)
        {
            // If neither key has PathToServerDynamic, Path.Combine("", "system") yields the
            // relative path "system".
            return Path.Combine(GetOperaRegistrySetting(variant, "PathToServerDynamic"), "system");
        }
    }
}
