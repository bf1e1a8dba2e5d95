using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Pegasus.Scheduler
{
    /// <summary>
    /// The named parameters of a command sent to the scheduler service.
    /// </summary>
    [DataContract]
    public class NamedStringsMessage
    {
        [DataMember]
        public Dictionary<string, string> Items { get; private set; } = new Dictionary<string, string>();

        /// <summary>
        /// Adds the value under the name, replacing a value already held under that name.
        /// </summary>
        public void AddItem(string name, string value)
        {
            Items[name] = value;
        }
    }
}
