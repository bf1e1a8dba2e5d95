/*
 * Declares four recipient kinds, MAPI_ORIG through MAPI_BCC, numbered 0 to 3.
 */
namespace Pegasus.SchedulerInterface.Classes
{
    internal enum HowTo
    {
        MAPI_ORIG,
        MAPI_TO,
        MAPI_CC,
        MAPI_BCC

    }
}
