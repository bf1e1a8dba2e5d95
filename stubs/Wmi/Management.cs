// Stand-in for WMI: a System.Management replacement for Mono, whose own System.Management
// throws NotImplementedException for SelectQuery and ManagementObjectSearcher. It answers only
// the class Win32_ComputerSystem, with Manufacturer and Model read from the machine's DMI files
// (empty when absent), and holds only the members Pegasus.SchedulerInterface.Command calls.
// Load it ahead of Mono's own by putting its output folder on MONO_PATH at run time.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;

namespace System.Management
{
    public class ObjectQuery
    {
        internal string QueryString { get; }

        internal ObjectQuery(string queryString)
        {
            QueryString = queryString;
        }
    }

    public class SelectQuery : ObjectQuery
    {
        public SelectQuery(string queryOrClassName) : base(queryOrClassName)
        {
        }
    }

    public class ManagementObjectSearcher : IDisposable
    {
        private readonly ObjectQuery query;

        public ManagementObjectSearcher(ObjectQuery query)
        {
            this.query = query;
        }

        /// <summary>
        /// The instances of the class the query selects from (a plain class name also serves).
        /// </summary>
        public ManagementObjectCollection Get()
        {
            var match = Regex.Match(query.QueryString, @"^\s*(?:select\s+\*\s+from\s+)?(\w+)\s*$", RegexOptions.IgnoreCase);
            var className = match.Success ? match.Groups[1].Value : query.QueryString;
            if (!className.Equals("Win32_ComputerSystem", StringComparison.OrdinalIgnoreCase))
                throw new NotSupportedException("This stand-in answers Win32_ComputerSystem only, not: " + query.QueryString);

            var computer = new ManagementObject();
            computer.Get();
            return new ManagementObjectCollection(new[] { computer });
        }

        public void Dispose()
        {
        }
    }

    public class ManagementObjectCollection : IEnumerable
    {
        private readonly ManagementObject[] objects;

        internal ManagementObjectCollection(ManagementObject[] objects)
        {
            this.objects = objects;
        }

        public IEnumerator GetEnumerator()
        {
            return objects.GetEnumerator();
        }
    }

    public class ManagementBaseObject
    {
        internal readonly Dictionary<string, object> Properties = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public object this[string propertyName]
        {
            get { return Properties[propertyName]; }
        }
    }

    /// <summary>
    /// The machine's Win32_ComputerSystem instance.
    /// </summary>
    public class ManagementObject : ManagementBaseObject
    {
        internal ManagementObject()
        {
        }

        /// <summary>
        /// Reads the properties afresh from the DMI files.
        /// </summary>
        public void Get()
        {
            Properties["Manufacturer"] = ReadDmi("sys_vendor");
            Properties["Model"] = ReadDmi("product_name");
        }

        private static string ReadDmi(string name)
        {
            var path = Path.Combine("/sys/class/dmi/id", name);
            try
            {
                return File.Exists(path) ? File.ReadAllText(path).Trim() : string.Empty;
            }
            catch (IOException) { return string.Empty; }
            catch (UnauthorizedAccessException) { return string.Empty; }
        }
    }
}
