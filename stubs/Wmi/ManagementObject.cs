// Stand-in for System.Management.ManagementObject (WMI): one instance of a WMI class with its properties.
using System.Collections.Generic;

namespace System.Management
{
    public class ManagementObject
    {
        private Dictionary<string, object> m_properties = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        internal ManagementObject()
        {
        }

        public object this[string propertyName]
        {
            get
            {
                if (!m_properties.ContainsKey(propertyName))
                    throw new ManagementException("Not found");
                return m_properties[propertyName];
            }
            internal set { m_properties[propertyName] = value; }
        }
    }

    public class ManagementObjectCollection : System.Collections.IEnumerable
    {
        private List<ManagementObject> m_objects;

        internal ManagementObjectCollection(List<ManagementObject> objects)
        {
            m_objects = objects;
        }

        public System.Collections.IEnumerator GetEnumerator()
        {
            return m_objects.GetEnumerator();
        }
    }

    public class ManagementException : SystemException
    {
        public ManagementException(string message) : base(message)
        {
        }
    }
}
