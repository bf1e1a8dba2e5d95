/*
 * Defines the WCF operations of the scheduler service; only RunCommand returns a structured reply,
 * and every other operation answers with a plain string.
 */
using System.ServiceModel;

namespace Pegasus.Scheduler
{
    /// <summary>
    /// The scheduler service's contract, reached by Connection over net.tcp.
    /// </summary>
    [ServiceContract]
    public interface ISchedulerMessage
    {
        /// <summary>
        /// Parameters travel as a name-to-value dictionary, where AddItem keeps only the last value
        /// added under a repeated name; the reply carries a success flag and message text.
        /// </summary>
        [OperationContract]
        SimpleMessage RunCommand(string commandName, NamedStringsMessage parameters);

        [OperationContract]
        string ConvertFile(string fileNameIn, string fileNameOut);

        [OperationContract]
        string GetBatchStatusCounts(int batchId);

        [OperationContract]
        string GetBatchItems(int batchId, string statusCode);

        [OperationContract]
        string GetItemDetails(int batchId, string reference);

        [OperationContract]
        string GetServiceVersion();

        [OperationContract]
        string ResendMessages(string batchesAndReferences);

        [OperationContract]
        string IsConfigured();
    }
}
