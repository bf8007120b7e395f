// Stand-in for System.Management.ManagementObjectSearcher (WMI, root\cimv2): answers Win32_Group,
// Win32_GroupUser and Win32_UserAccount from this machine's /etc/group and /etc/passwd. The domain is
// the machine name; a group's members are the users listed in its line plus the users whose primary
// group it is.
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace System.Management
{
    public class ManagementObjectSearcher
    {
        private SelectQuery m_query;

        public ManagementObjectSearcher(SelectQuery query)
        {
            m_query = query;
        }

        public ManagementObjectCollection Get()
        {
            string property = null, value = null;
            if (!string.IsNullOrEmpty(m_query.Condition))
                ParseCondition(m_query.Condition, out property, out value);
            List<ManagementObject> found = new List<ManagementObject>();
            foreach (ManagementObject o in Instances(m_query.ClassName))
            {
                if (property == null || Matches(Convert.ToString(o[property]), value))
                    found.Add(o);
            }
            return new ManagementObjectCollection(found);
        }

        // Object paths compare by class and keys, other values as case-insensitive text (as WQL does).
        private static bool Matches(string stored, string value)
        {
            if (stored.StartsWith("\\\\"))
                return string.Equals(new ManagementPath(stored).RelativePath, new ManagementPath(value).RelativePath, StringComparison.OrdinalIgnoreCase);
            return string.Equals(stored, value, StringComparison.OrdinalIgnoreCase);
        }

        // Property='value' (backslash escapes) or Property="value".
        private static void ParseCondition(string condition, out string property, out string value)
        {
            int eq = condition.IndexOf('=');
            property = condition.Substring(0, eq).Trim();
            string rest = condition.Substring(eq + 1).Trim();
            char quote = rest[0];
            StringBuilder sb = new StringBuilder();
            for (int i = 1; i < rest.Length && rest[i] != quote; i++)
            {
                if (rest[i] == '\\' && quote == '\'')
                    i++;
                sb.Append(rest[i]);
            }
            value = sb.ToString();
        }

        private static List<ManagementObject> Instances(string className)
        {
            string domain = Environment.MachineName;
            string prefix = "\\\\" + domain + "\\root\\cimv2:";
            List<ManagementObject> list = new List<ManagementObject>();
            List<string[]> passwd = ReadLines("/etc/passwd");
            if (className == "Win32_UserAccount")
            {
                foreach (string[] p in passwd)
                    list.Add(Make(className, domain, p[0]));
            }
            foreach (string[] g in ReadLines("/etc/group"))
            {
                if (className == "Win32_Group")
                    list.Add(Make(className, domain, g[0]));
                if (className != "Win32_GroupUser")
                    continue;
                List<string> members = new List<string>();
                if (g.Length > 3)
                    foreach (string m in g[3].Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                        if (!members.Contains(m))
                            members.Add(m);
                foreach (string[] p in passwd)
                    if (p.Length > 3 && p[3] == g[2] && !members.Contains(p[0]))
                        members.Add(p[0]);
                foreach (string m in members)
                {
                    ManagementObject o = new ManagementObject();
                    o["GroupComponent"] = prefix + "Win32_Group.Domain=\"" + domain + "\",Name=\"" + g[0] + "\"";
                    o["PartComponent"] = prefix + "Win32_UserAccount.Domain=\"" + domain + "\",Name=\"" + m + "\"";
                    list.Add(o);
                }
            }
            return list;
        }

        private static ManagementObject Make(string className, string domain, string name)
        {
            ManagementObject o = new ManagementObject();
            o["Domain"] = domain;
            o["Name"] = name;
            return o;
        }

        private static List<string[]> ReadLines(string file)
        {
            List<string[]> lines = new List<string[]>();
            foreach (string line in File.ReadAllLines(file))
                if (line.Length > 0 && !line.StartsWith("#"))
                    lines.Add(line.Split(':'));
            return lines;
        }
    }
}
