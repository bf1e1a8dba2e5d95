// Stand-in for the accounts system's two COM components, which 007_PegasusStocktake creates from
// their CLSIDs at run time and which cannot be had here: the stocktake importer
// (stocktakeimport.clsStockTakeImport) and the user component (goappusr.clsUser). It declares
// only the members 007 calls, in the shapes its calls need (arguments by reference as objects),
// so that 007 builds. The bodies keep their state in memory; nothing reaches accounts data.
using System.Collections.Generic;
using System.IO;

namespace stocktakeimport
{
    public class clsStockTakeImport
    {
        private readonly List<string> errors = new List<string>();
        private readonly List<object[]> queued = new List<object[]>();
        private readonly HashSet<string> blocked = new HashSet<string>();
        private string warehouse = string.Empty;

        public bool Setup(ref object warehouse, ref object user, ref object when, ref object company, ref object switches, ref object header)
        {
            this.warehouse = (warehouse ?? string.Empty).ToString().Trim();
            bool ok = this.warehouse != string.Empty && (company ?? string.Empty).ToString().Trim() != string.Empty;
            if (!ok) errors.Add($"00000001|E|{this.warehouse}|0|No warehouse or company");
            return ok;
        }

        public object AddToUpdateFile(ref object item, ref object quantity, ref object date, ref object time, ref object reference, ref object traceable, ref object split, ref object order, ref object account, ref object location, ref object forced, ref object costBasis)
        {
            queued.Add(new[] { item, quantity, traceable, split });
            return true;
        }

        public object SendUpdate(ref object showStatus)
        {
            int sent = queued.Count;
            queued.Clear();
            return sent;
        }

        public object BlockItems(ref object items)
        {
            foreach (string item in (items ?? string.Empty).ToString().Split(',')) blocked.Add(warehouse + "|" + item.Trim());
            return true;
        }

        public object UnBlockItems(ref object items)
        {
            foreach (string item in (items ?? string.Empty).ToString().Split(',')) blocked.Remove(warehouse + "|" + item.Trim());
            return true;
        }

        public object ErrorCollectionCount()
        {
            return errors.Count;
        }

        /// <summary>
        /// Numbered from 1, by the number as text.
        /// </summary>
        public string ErrorCollectionItem(object index)
        {
            return errors[int.Parse(index.ToString()) - 1];
        }
    }
}

namespace goappusr
{
    public class clsUser
    {
        private string operaPath = string.Empty;
        private int system;

        public string CALLINGPRODUCT { get; set; }

        public object SetOperaPath(ref object path)
        {
            operaPath = (path ?? string.Empty).ToString();
            return true;
        }

        public object SetSystem(ref object systemNumber)
        {
            system = (int)systemNumber;
            return true;
        }

        /// <summary>
        /// The main system's folder "System" and the numbered ones "System1", "System2"... beside
        /// it, each holding a system.dbc.
        /// </summary>
        public object NumberOfSystems()
        {
            int count = 0;
            while (File.Exists(Path.Combine(operaPath, SystemFolder(count), "system.dbc"))) count++;
            return count;
        }

        public object GetSystemName(ref object systemIndex)
        {
            return SystemFolder((int)systemIndex);
        }

        /// <summary>
        /// Company names live in the system's own data, which this stand-in cannot read: every
        /// code reads as having no company.
        /// </summary>
        public object strCompanyName(ref object companyCode)
        {
            return string.Empty;
        }

        private static string SystemFolder(int number)
        {
            return number == 0 ? "System" : "System" + number;
        }
    }
}
