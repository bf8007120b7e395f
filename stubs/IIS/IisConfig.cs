// Part of the IIS stand-in (stands in for IIS's configuration store, applicationHost.config):
// loads and saves the XML file that the IISManager and Microsoft.Web.Administration stand-ins
// work on. The file is $IIS_CONFIG, by default ~/.local/share/IIS/applicationHost.config; a
// missing file is an IIS with no sites and no pools.
using System;
using System.IO;
using System.Xml;

namespace Microsoft.Web.Administration
{
    internal static class IisConfig
    {
        internal static string FilePath
        {
            get
            {
                string path = Environment.GetEnvironmentVariable("IIS_CONFIG");
                if (string.IsNullOrEmpty(path))
                    path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                        "IIS", "applicationHost.config");
                return path;
            }
        }

        internal static XmlDocument Load()
        {
            var doc = new XmlDocument();
            if (File.Exists(FilePath))
                doc.Load(FilePath);
            else
                doc.LoadXml("<configuration/>");
            Section(doc, "sites");
            Section(doc, "applicationPools");
            return doc;
        }

        internal static void Save(XmlDocument doc)
        {
            string dir = Path.GetDirectoryName(FilePath);
            if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
            doc.Save(FilePath);
        }

        /// <summary>configuration/system.applicationHost/name, made if missing.</summary>
        internal static XmlElement Section(XmlDocument doc, string name)
        {
            XmlElement host = Child(doc.DocumentElement, "system.applicationHost");
            return Child(host, name);
        }

        internal static XmlElement Child(XmlElement parent, string name)
        {
            XmlElement e = parent[name];
            if (e == null) e = (XmlElement)parent.AppendChild(parent.OwnerDocument.CreateElement(name));
            return e;
        }
    }
}
