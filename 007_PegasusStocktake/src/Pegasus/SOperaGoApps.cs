/*
 * Wraps a COM object, created from a fixed class ID, that reports the Opera systems and the
 * companies in each one, and keeps its answers in static caches. InitGoApps must run first: it
 * creates the object, gives it the calling product and the Opera INI path, and then tests the path
 * by reading the system count and one company name. Any failure in that test makes it return
 * false. The system count, the system names and each system's company list are each read once and
 * then served from the cache. goodCache turns true once the last system's companies are loaded,
 * and after that InitGoApps skips all setup.
 */
using System;
using System.Windows;
using System.Xml.Serialization;
using goappusr;
using System.Runtime.InteropServices;

namespace Pegasus
{
  namespace Stocktake
  {
    internal class SOperaGoApps
    {
      private static clsUser dllGoAppUsr;
      /// <summary>
      /// One company list per system index, with the system number used directly as the array
      /// index, so only indexes 0 to 99 fit.
      /// </summary>
      private static CompInfo[][] compCache = new CompInfo[100][];
      /// <summary>
      /// -1 means the count has not been read yet; GetSystemsCount fills it on first use.
      /// </summary>
      private static int sysCountCache = -1;
      private static string[] sysCache;
      /// <summary>
      /// Set only by GetCompaniesInSystem, when the last system index is loaded, and that needs
      /// sysCountCache to have been filled first.
      /// </summary>
      private static bool goodCache = false;

      public struct CompInfo
      {
        public string Code;
        public string Name;
      }

      public static bool GoodCache()
      {
        return goodCache;
      }

      public static bool InitGoApps(string operaINIPath)
      {
        //Create and initialise the GoAppUsr DLL
        if (!goodCache)
        {
          try
          {
            // A COMException here is logged and the method returns false, leaving dllGoAppUsr
            // unset.
            dllGoAppUsr = (clsUser)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("3DDC9766-FD9B-41C0-A3A4-90F988B005FC")));
          }
          catch (COMException ex)
          {
            SUtilities.LogException(ex, "Unable to initialise GoAppUsr.Dll");
            return false;
          }

          dllGoAppUsr.CALLINGPRODUCT = "DOTNET";

          object myOperaPath = operaINIPath;
          // The COM method takes its argument by reference as an object, so the path is boxed into
          // a local first.
          dllGoAppUsr.SetOperaPath(ref myOperaPath);

          //Check that the Opera path can be accessed
          object noneCoCode = "X";
          try
          {
            // Besides testing access, this fills sysCountCache, which GetCompaniesInSystem
            // compares against to set goodCache.
            GetSystemsCount();

            string tmp = (string)dllGoAppUsr.strCompanyName(ref noneCoCode);
          }
          catch
          {
            return false;
          }
        }
        return true;
      }

      public static int GetSystemsCount()
      {
        if (sysCountCache == -1)
          sysCountCache = (int)dllGoAppUsr.NumberOfSystems();

        return sysCountCache;
      }

      public static string[] GetSystems()
      {
        if (sysCache == null)
        {
          // The count is read from the COM object here directly, not through sysCountCache.
          int sysCount = (int)dllGoAppUsr.NumberOfSystems();
          var systems = new string[sysCount];

          for (int i = 0; i < sysCount; i++)
          {
            object systemIndex = i;
            systems[i] = dllGoAppUsr.GetSystemName(ref systemIndex).ToString();
          }
          sysCache = systems;
        }
        return sysCache;
      }

      public static CompInfo[] GetCompaniesInSystem(int system, string user)
      {
        // A null slot means this system has not been loaded yet; after the first load the cached
        // array is returned without asking the COM object.
        if (compCache[system] == null)
        {
          //Get all the first characters available for this system.
          var firstChars = string.Empty;
          CompInfo[] companyList;
          var tempcompany = new string[36];
          string work;
          const string thechars = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ";

          object mySystem = system;

          // The system must be selected before the name lookups, so that strCompanyName answers
          // for this system.
          dllGoAppUsr.SetSystem(ref mySystem);

          // Each of the 36 single-character codes is tried, and an empty name means no company.
          // For example, if only "1" and "B" return names, firstChars becomes "1B".
          for (var i = 0; i < 36; i++)
          {
            object testCode = thechars.Substring(i, 1);
            work = (string)dllGoAppUsr.strCompanyName(ref testCode);
            tempcompany[i] = work;
            if (work != string.Empty)
            {
              firstChars += thechars.Substring(i, 1);
            }
          }

          //Load the the company list for this system.
          companyList = new CompInfo[firstChars.Length];
          for (var i = 0; i < firstChars.Length; i++)
          {
            companyList[i].Code = firstChars.Substring(i, 1);
            // The name is found again through the code's position in thechars. For "B" that is
            // index 11, and the name is trimmed.
            companyList[i].Name = tempcompany[thechars.IndexOf(firstChars.Substring(i, 1))].Trim();
          }
          compCache[system] = companyList;

          if(system == sysCountCache - 1)
            goodCache = true;
        }

        return compCache[system];
      }
    }
  }
}
