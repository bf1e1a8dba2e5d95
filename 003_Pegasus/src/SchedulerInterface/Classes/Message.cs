using System.Runtime.InteropServices;

namespace Pegasus.SchedulerInterface.Classes
{
    /// <summary>
    /// A scheduler message described by its control XML, made by Messaging.NewMessage.
    /// </summary>
    [ComVisible(true)]
    public class Message
    {
        private readonly string controlXML;

        public Message(string controlXML)
        {
            this.controlXML = controlXML;
        }
    }
}
