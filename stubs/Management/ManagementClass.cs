// Stand-in for WMI (System.Management): the classes RPA Central reads, answered from this machine's
// own figures. Win32_OperatingSystem has one instance with Version (the OS version), Caption (the OS
// description) and CSName (the machine name); any other class is not found, as WMI answers.
using System.Collections;
using System.Runtime.InteropServices;

namespace System.Management
{
    public class ManagementException : Exception
    {
        public ManagementException(string message) : base(message)
        {
        }
    }

    public class ManagementObject
    {
        private readonly Dictionary<string, object> properties;

        internal ManagementObject(Dictionary<string, object> properties)
        {
            this.properties = properties;
        }

        public object this[string propertyName] =>
            properties.TryGetValue(propertyName, out var value) ? value : throw new ManagementException("Not found");
    }

    public class ManagementObjectCollection : IEnumerable
    {
        private readonly List<ManagementObject> instances;

        internal ManagementObjectCollection(List<ManagementObject> instances)
        {
            this.instances = instances;
        }

        public int Count => instances.Count;

        public IEnumerator GetEnumerator() => instances.GetEnumerator();
    }

    public class ManagementClass
    {
        private readonly string className;

        public ManagementClass(string path)
        {
            className = path;
        }

        public ManagementObjectCollection GetInstances()
        {
            if (string.Equals(className, "Win32_OperatingSystem", StringComparison.OrdinalIgnoreCase))
            {
                return new ManagementObjectCollection(new List<ManagementObject>
                {
                    new ManagementObject(new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
                    {
                        ["Version"] = Environment.OSVersion.Version.ToString(),
                        ["Caption"] = RuntimeInformation.OSDescription,
                        ["CSName"] = Environment.MachineName
                    })
                });
            }
            throw new ManagementException("Invalid class");
        }
    }
}
