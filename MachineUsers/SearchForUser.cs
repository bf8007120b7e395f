/*
 * Lists the user accounts that belong to the groups of one WMI scope, which is a domain name or
 * the local machine name, together with the groups each account is in. GetUsers first queries
 * Win32_Group for the scope. For each group it then queries the Win32_GroupUser links whose
 * GroupComponent points at that group, keeps members whose path class is Win32_UserAccount, and
 * skips the groups named Domain Computers and Domain Controllers. An optional case-insensitive
 * substring filter narrows the accounts. The rows are then merged per account name through a
 * SortedList, so the result is sorted by name and each group list is comma-joined.
 */
using System;
using System.Collections.Generic;
using System.Management;
using System.Text;

namespace MachineUsers
{
    /// <summary>
    /// Holds one result row: an account name and one group name or several, comma-joined.
    /// </summary>
    public class UserData
    {
        private string m_user;
        private string m_group;

        public string User
        {
            get { return m_user; }
            set { m_user = value; }
        }

        public string Group
        {
            get { return m_group; }
            set { m_group = value; }
        }
    }

    //
    // This is the actual utility class that inquires as to the usrs within a domain group (or machine name).
    //
    class WMIClass
    {
        /// <summary>
        /// Holds the last DomainName passed to GetUsers; GetUsers itself never reads it.
        /// </summary>
        private string m_CurrentDomain;

        public string CurrentDomain
        {
            get { return m_CurrentDomain; }
            set { m_CurrentDomain = value; }
        }

        public List<string> GetDomainName()
        {
            List<string> sList = new List<string>();
            sList.Add(Environment.UserDomainName);
            sList.Add(Environment.MachineName);
            return sList;
        }

        /// <summary>
        /// Prepares a value for use inside a single-quoted WQL string by doubling backslashes and
        /// backslash-escaping quotes, so O'Brien becomes O\'Brien; null is returned unchanged.
        /// </summary>
        private static string EscapeWql(string value)
        {
            if (value == null)
                return value;
            return value.Replace("\\", "\\\\").Replace("'", "\\'");
        }

        public List<UserData> GetUsers(String DomainName, String findUser)
        {
            String name, user;
            bool add;
            List<UserData> result = new List<UserData>();
            m_CurrentDomain = DomainName;

            SelectQuery query1 = new SelectQuery("Win32_Group", "Domain='" + EscapeWql(DomainName) + "'");
            try
            {
                ManagementObjectSearcher searcher1 = new ManagementObjectSearcher(query1);
                foreach (ManagementObject groupObject in searcher1.Get())
                {
                    name = Convert.ToString(groupObject["Name"]);
                    // Builds a criterion such as
                    // GroupComponent="Win32_Group.Domain='CORP',Name='Users'", with the group's
                    // object path wrapped in double quotes.
                    StringBuilder criteria = new StringBuilder("GroupComponent=");
                    // Encode where criteria. Service objects are double quoted.
                    criteria.Append('"');
                    criteria.Append("Win32_Group.Domain=");
                    criteria.Append("'");
                    criteria.Append(DomainName);
                    criteria.Append("'");
                    criteria.Append(",Name=");
                    criteria.Append("'");
                    criteria.Append(name);
                    criteria.Append("'");
                    criteria.Append('"');
                    string critString = criteria.ToString();
                    SelectQuery query = new SelectQuery("Win32_GroupUser", critString);

                    try
                    {
                        ManagementObjectSearcher searcher = new ManagementObjectSearcher(query);
                        foreach (ManagementObject groupUserObject in searcher.Get())
                        {
                            // PartComponent is the member's object path; its class name tells user
                            // accounts apart from other members, such as nested groups.
                            ManagementPath mpath = new ManagementPath(groupUserObject["PartComponent"].ToString());
                            if (mpath.ClassName == "Win32_UserAccount")
                            {
                                add = true;
                                UserData thisUser = new UserData();
                                // A relative path like
                                // Win32_UserAccount.Domain="CORP",Name="svc01" splits into two
                                // parts at the comma, and parts[1] is Name="svc01".
                                string[] parts = mpath.RelativePath.Split(',');
                                // The text after '=' is "svc01" with quotes; each quote is
                                // replaced by a space and then trimmed, leaving svc01.
                                user = parts[1].Substring(parts[1].IndexOf("=") + 1).Replace('\"',' ').Trim();
                                // Comparing in upper case makes the group-name check
                                // case-insensitive.
                                if (name.ToUpper() == "DOMAIN COMPUTERS" || name.ToUpper() == "DOMAIN CONTROLLERS")
                                    add = false;
                                if (add)
                                {
                                    // Only filtered searches prefix the domain and join a repeat's
                                    // group to its first entry here; unfiltered results keep bare
                                    // names and rely on the merge below.
                                    if (findUser != "")
                                    {
                                        // A filter of "adm" matches Administrator, because both
                                        // sides are upper-cased before Contains.
                                        if (user.ToUpper().Contains(findUser.ToUpper()))
                                        {
                                            add = true;
                                            // For the machine scope the bare name is kept; for a
                                            // domain scope svc01 becomes CORP\svc01.
                                            if (Environment.MachineName == DomainName) {
                                                // A local account keeps its bare name.
                                            } else {
                                                user = DomainName + "\\" + user;
                                            }
                                            // If svc01 was already listed under Administrators,
                                            // finding it in Users turns that entry into
                                            // "Administrators, Users" and adds no new row.
                                            foreach (UserData listed in result)
                                            {
                                                if (listed.User == user)
                                                {
                                                    listed.Group = listed.Group + ", " + name;
                                                    add = false;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            add = false;
                                        }
                                    }
                                }
                                if (add)
                                {
                                    thisUser.User = user;
                                    thisUser.Group = name;
                                    result.Add(thisUser);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        throw ex;
                    }
                }
                // The merge combines the repeated rows that unfiltered searches produce: two rows
                // for svc01, in Users and then Guests, become one entry reading "Users, Guests".
                // The first row's UserData object is kept and its Group is extended.
                SortedList<string, UserData> byUser = new SortedList<string, UserData>();
                foreach (UserData entry in result)
                {
                    if (byUser.ContainsKey(entry.User))
                        byUser[entry.User].Group = byUser[entry.User].Group + ", " + entry.Group;
                    else
                        byUser.Add(entry.User, entry);
                }
                // The result is rebuilt from byUser.Values, so it comes back in key order, one
                // entry per account.
                result.Clear();
                foreach (UserData merged in byUser.Values)
                {
                    result.Add(merged);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return result;
        }

    }
}
