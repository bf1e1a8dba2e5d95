using System.Runtime.InteropServices;

namespace Pegasus.SchedulerInterface.Classes
{
    /// <summary>
    /// A scheduler task for an Opera variant and user, made by Tasks.NewTask.
    /// </summary>
    [ComVisible(true)]
    public class CustomTask
    {
        private readonly string operaVariant;
        private readonly string operaUser;

        public CustomTask(string operaVariant, string operaUser)
        {
            this.operaVariant = operaVariant;
            this.operaUser = operaUser;
        }
    }
}
