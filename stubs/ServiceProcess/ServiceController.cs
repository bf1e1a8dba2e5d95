// Stand-in for the Windows service manager: a System.ServiceProcess replacement for Mono, whose
// own ServiceController.GetServices throws NotImplementedException. The services are records in
// the folder $WINROOT_SERVICES (default /tmp/winroot.services), one file per service named by its
// service name, holding two lines: the display name and the status. The installutil recorder in
// stubs/winroot adds and removes them; Start and Stop here rewrite the status. Only the members
// the 005_DMInstall installer calls are here. Load it ahead of Mono's own by putting its output
// folder on MONO_PATH at run time.
using System.IO;

namespace System.ServiceProcess
{
    public enum ServiceControllerStatus
    {
        Stopped = 1,
        StartPending = 2,
        StopPending = 3,
        Running = 4,
        ContinuePending = 5,
        PausePending = 6,
        Paused = 7
    }

    public class ServiceController
    {
        private readonly string recordPath;

        private ServiceController(string recordPath)
        {
            this.recordPath = recordPath;
        }

        private static string Folder =>
            Environment.GetEnvironmentVariable("WINROOT_SERVICES") is string folder && folder != "" ? folder : "/tmp/winroot.services";

        public static ServiceController[] GetServices()
        {
            if (!Directory.Exists(Folder)) return new ServiceController[0];
            string[] records = Directory.GetFiles(Folder);
            Array.Sort(records, StringComparer.Ordinal);
            return Array.ConvertAll(records, record => new ServiceController(record));
        }

        public string ServiceName => Path.GetFileName(recordPath);

        public string DisplayName => Line(0);

        public ServiceControllerStatus Status =>
            (ServiceControllerStatus)Enum.Parse(typeof(ServiceControllerStatus), Line(1));

        public void Start()
        {
            if (Status != ServiceControllerStatus.Stopped)
                throw new InvalidOperationException($"Cannot start service {ServiceName}: it is {Status}.");
            Write(ServiceControllerStatus.Running);
        }

        public void Stop()
        {
            if (Status != ServiceControllerStatus.Running)
                throw new InvalidOperationException($"Cannot stop service {ServiceName}: it is {Status}.");
            Write(ServiceControllerStatus.Stopped);
        }

        private string Line(int index)
        {
            if (!File.Exists(recordPath))
                throw new InvalidOperationException($"Service {ServiceName} was not found on computer '.'.");
            return File.ReadAllLines(recordPath)[index].Trim();
        }

        private void Write(ServiceControllerStatus status) =>
            File.WriteAllText(recordPath, DisplayName + "\n" + status + "\n");
    }
}
