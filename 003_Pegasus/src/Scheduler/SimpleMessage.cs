using System.Runtime.Serialization;

namespace Pegasus.Scheduler
{
    /// <summary>
    /// The scheduler service's answer to a command.
    /// </summary>
    [DataContract]
    public class SimpleMessage
    {
        [DataMember]
        public bool Success { get; set; }

        [DataMember]
        public string MessageText { get; set; }
    }
}
