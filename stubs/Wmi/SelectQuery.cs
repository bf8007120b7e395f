// Stand-in for System.Management.SelectQuery (WMI): a WQL "SELECT * FROM class WHERE condition" query,
// of which the searcher understands a condition of the form Property='value' or Property="value".
namespace System.Management
{
    public class SelectQuery
    {
        private string m_className;
        private string m_condition;

        public SelectQuery(string className, string condition)
        {
            m_className = className;
            m_condition = condition;
        }

        internal string ClassName
        {
            get { return m_className; }
        }

        internal string Condition
        {
            get { return m_condition; }
        }
    }
}
