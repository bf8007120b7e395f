// Stand-in for System.Management.ManagementPath (WMI): an object path such as
// \\HOST\root\cimv2:Win32_UserAccount.Domain="HOST",Name="bob", split into class name and keys.
using System.Collections.Generic;
using System.Text;

namespace System.Management
{
    /// <summary>
    /// Splits an object path into a class name and quoted key values, dropping a
    /// \\server\namespace: prefix. Keys are kept sorted without regard to case, so RelativePath
    /// rebuilds them in key order, not input order.
    /// </summary>
    public class ManagementPath
    {
        private string m_className;
        private SortedDictionary<string, string> m_keys = new SortedDictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public ManagementPath(string path)
        {
            // The relative path follows the namespace part, which ends at the first ':'.
            string rel = path.StartsWith("\\\\") ? path.Substring(path.IndexOf(':') + 1) : path;
            int dot = rel.IndexOf('.');
            if (dot < 0)
            {
                m_className = rel;
                return;
            }
            m_className = rel.Substring(0, dot);
            int i = dot + 1;
            while (i < rel.Length)
            {
                int eq = rel.IndexOf('=', i);
                string key = rel.Substring(i, eq - i).Trim();
                char quote = rel[eq + 1];
                StringBuilder value = new StringBuilder();
                for (i = eq + 2; i < rel.Length && rel[i] != quote; i++)
                {
                    if (rel[i] == '\\')
                        i++;
                    value.Append(rel[i]);
                }
                m_keys[key] = value.ToString();
                i += 2; // closing quote and ','
            }
        }

        public string ClassName
        {
            get { return m_className; }
        }

        public string RelativePath
        {
            get
            {
                StringBuilder sb = new StringBuilder(m_className);
                string sep = ".";
                foreach (KeyValuePair<string, string> k in m_keys)
                {
                    sb.Append(sep).Append(k.Key).Append("=\"").Append(k.Value.Replace("\\", "\\\\").Replace("\"", "\\\"")).Append('"');
                    sep = ",";
                }
                return sb.ToString();
            }
        }
    }
}
