using System;
using System.Collections.Generic;

namespace Pegasus.Stocktake
{
    /// <summary>
    /// An importer that marks, unmarks and updates stock in the accounts data. Problems are
    /// collected as "number|type|alias|recno|message" lines.
    /// </summary>
    internal interface IOperaImportDLL
    {
        bool OpenDLL();
        bool CloseDLL();
        bool Setup(string warehouse, string user, DateTime when, string company, string switches);
        bool AddItemForUpdate(string item, string traceableCode, int splitNumber, double quantity, string location, bool forced, byte costBasis);
        bool SendUpdates();
        bool BlockItems(string commaSeparatedItems);
        bool UnblockItems(string commaSeparatedItems);
        int ErrorCollectionCount();
        List<string> GetErrors();
    }
}
