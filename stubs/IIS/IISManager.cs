// Stand-in for the IISManager metabase library (IIS 6) that BISUP's cIIS uses: IIsService with
// its sites, virtual directories and application pools, kept in the same XML file as the
// Microsoft.Web.Administration stand-in (a site's virtual directories are its applications other
// than "/"). Like the metabase, every change is saved at once.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;
using Microsoft.Web.Administration;

namespace IISManager
{
    /// <summary>
    /// Each wrapper holds an XmlElement of one document that IIsService loads through IisConfig
    /// when built, so objects of one service share it, and another service sees only what was saved
    /// before it loaded. A site's settings are attributes of its application with path "/"; virtual
    /// directories are its other application elements, whose folder sits on a child
    /// virtualDirectory with path "/". Adds, removals and setters write the whole document back
    /// with Save, but reading Application or RootDirectory may append a missing element without
    /// saving. AddSite takes one above the highest id: ids 1 and 3 give 4.
    /// </summary>
    [Flags]
    public enum AuthenticationFlags
    {
        MD_AUTH_ANONYMOUS = 0x1,
        MD_AUTH_NT = 0x4
    }

    [Flags]
    public enum AccessPermissionFlags
    {
        MD_ACCESS_READ = 0x1,
        MD_ACCESS_SCRIPT = 0x200
    }

    public enum ASPNETVersions
    {
        MD_ASP_20
    }

    public class IIsService : IDisposable
    {
        private readonly XmlDocument _doc;
        private readonly bool _appPools;

        /// <param name="useAppPools">whether application pools are worked with (IIS 6 mode)</param>
        public IIsService(bool useAppPools)
        {
            _appPools = useAppPools;
            _doc = IisConfig.Load();
        }

        internal void Save() { IisConfig.Save(_doc); }

        private XmlElement SitesElement { get { return IisConfig.Section(_doc, "sites"); } }
        private XmlElement PoolsElement { get { return IisConfig.Section(_doc, "applicationPools"); } }

        public List<IIsSite> Sites
        {
            get
            {
                var list = new List<IIsSite>();
                foreach (XmlNode n in SitesElement.ChildNodes)
                    if (n is XmlElement && n.Name == "site") list.Add(new IIsSite(this, (XmlElement)n));
                return list;
            }
        }

        /// <summary>A new site with id one above the highest, bound to ip:port:hostHeader, root at path.</summary>
        public IIsSite AddSite(string description, string path, string hostHeader, int port, string ip)
        {
            int id = 0;
            foreach (IIsSite s in Sites) id = Math.Max(id, s.Id);
            XmlElement site = _doc.CreateElement("site");
            site.SetAttribute("name", description);
            site.SetAttribute("id", (id + 1).ToString(CultureInfo.InvariantCulture));
            XmlElement binding = (XmlElement)IisConfig.Child(site, "bindings").AppendChild(_doc.CreateElement("binding"));
            binding.SetAttribute("protocol", "http");
            binding.SetAttribute("bindingInformation", (string.IsNullOrEmpty(ip) ? "*" : ip) + ":" + port.ToString(CultureInfo.InvariantCulture) + ":" + hostHeader);
            SitesElement.AppendChild(site);
            IIsSite result = new IIsSite(this, site);
            result.AddApplication("/", path);
            Save();
            return result;
        }

        public void RemoveSite(int id)
        {
            foreach (IIsSite s in Sites)
                if (s.Id == id) SitesElement.RemoveChild(s.Element);
            Save();
        }

        public bool isAppPoolExists(string name, ref IIsApplicationPool pool)
        {
            foreach (XmlNode n in PoolsElement.ChildNodes)
            {
                var e = n as XmlElement;
                if (e != null && e.Name == "add" && string.Equals(e.GetAttribute("name"), name, StringComparison.OrdinalIgnoreCase))
                {
                    pool = new IIsApplicationPool(e.GetAttribute("name"));
                    return true;
                }
            }
            return false;
        }

        public IIsApplicationPool AddAppPool(string name)
        {
            if (!_appPools) throw new InvalidOperationException("Application pools are not used");
            XmlElement e = (XmlElement)PoolsElement.AppendChild(_doc.CreateElement("add"));
            e.SetAttribute("name", name);
            Save();
            return new IIsApplicationPool(name);
        }

        public void RemoveAppPool(string name)
        {
            foreach (XmlNode n in new List<XmlNode>(PoolsElement.ChildNodes.Cast()))
            {
                var e = n as XmlElement;
                if (e != null && e.Name == "add" && string.Equals(e.GetAttribute("name"), name, StringComparison.OrdinalIgnoreCase))
                    PoolsElement.RemoveChild(e);
            }
            Save();
        }

        public void Dispose()
        {
        }
    }

    internal static class XmlNodeListExtensions
    {
        internal static IEnumerable<XmlNode> Cast(this XmlNodeList list)
        {
            foreach (XmlNode n in list) yield return n;
        }
    }

    public class IIsApplicationPool
    {
        internal IIsApplicationPool(string id) { Id = id; }
        public string Id { get; private set; }
    }

    /// <summary>Settings kept as attributes of an application element (the site's root or a virtual directory).</summary>
    public abstract class IIsSettings
    {
        internal readonly IIsService Service;
        internal IIsSettings(IIsService service) { Service = service; }
        internal abstract XmlElement Application { get; }

        internal void Set(string name, string value)
        {
            Application.SetAttribute(name, value ?? "");
            Service.Save();
        }

        internal XmlElement RootDirectory
        {
            get
            {
                foreach (XmlNode n in Application.ChildNodes)
                {
                    var e = n as XmlElement;
                    if (e != null && e.Name == "virtualDirectory" && e.GetAttribute("path") == "/") return e;
                }
                var vd = (XmlElement)Application.AppendChild(Application.OwnerDocument.CreateElement("virtualDirectory"));
                vd.SetAttribute("path", "/");
                return vd;
            }
        }

        public AuthenticationFlags AuthenticationMethods
        {
            get { return (AuthenticationFlags)int.Parse("0" + Application.GetAttribute("authenticationMethods"), CultureInfo.InvariantCulture); }
            set { Set("authenticationMethods", ((int)value).ToString(CultureInfo.InvariantCulture)); }
        }

        public AccessPermissionFlags AccessPermissions
        {
            get { return (AccessPermissionFlags)int.Parse("0" + Application.GetAttribute("accessPermissions"), CultureInfo.InvariantCulture); }
            set { Set("accessPermissions", ((int)value).ToString(CultureInfo.InvariantCulture)); }
        }

        public ASPNETVersions ASPNETVersion
        {
            get { return ASPNETVersions.MD_ASP_20; }
            set { Set("managedRuntimeVersion", value == ASPNETVersions.MD_ASP_20 ? "v2.0" : ""); }
        }

        public string AnonymousUserName
        {
            get { return Application.GetAttribute("anonymousUserName"); }
            set { Set("anonymousUserName", value); }
        }

        public string AnonymousUserPass
        {
            get { return Application.GetAttribute("anonymousUserPass"); }
            set { Set("anonymousUserPass", value); }
        }
    }

    public class IIsSite : IIsSettings
    {
        internal readonly XmlElement Element;

        internal IIsSite(IIsService service, XmlElement element) : base(service) { Element = element; }

        public string Description { get { return Element.GetAttribute("name"); } }

        public int Id
        {
            get { int id; return int.TryParse(Element.GetAttribute("id"), out id) ? id : 0; }
        }

        private IEnumerable<XmlElement> Applications
        {
            get
            {
                foreach (XmlNode n in Element.ChildNodes)
                    if (n is XmlElement && n.Name == "application") yield return (XmlElement)n;
            }
        }

        /// <summary>The root application "/", made if missing.</summary>
        internal override XmlElement Application
        {
            get
            {
                foreach (XmlElement a in Applications)
                    if (a.GetAttribute("path") == "/") return a;
                var app = (XmlElement)Element.AppendChild(Element.OwnerDocument.CreateElement("application"));
                app.SetAttribute("path", "/");
                return app;
            }
        }

        internal XmlElement AddApplication(string path, string physicalPath)
        {
            var app = (XmlElement)Element.AppendChild(Element.OwnerDocument.CreateElement("application"));
            app.SetAttribute("path", path);
            var vd = (XmlElement)app.AppendChild(Element.OwnerDocument.CreateElement("virtualDirectory"));
            vd.SetAttribute("path", "/");
            vd.SetAttribute("physicalPath", physicalPath ?? "");
            return app;
        }

        public List<IIsVirtualDirectory> VirtualDirectories
        {
            get
            {
                var list = new List<IIsVirtualDirectory>();
                foreach (XmlElement a in Applications)
                    if (a.GetAttribute("path") != "/") list.Add(new IIsVirtualDirectory(Service, a));
                return list;
            }
        }

        public IIsVirtualDirectory AddVirtualDirectory(string name, string path)
        {
            XmlElement app = AddApplication("/" + name, path);
            Service.Save();
            return new IIsVirtualDirectory(Service, app);
        }

        public void DeleteVirtualDirectory(string name)
        {
            foreach (IIsVirtualDirectory vd in VirtualDirectories)
                if (string.Equals(vd.Name, name, StringComparison.OrdinalIgnoreCase)) Element.RemoveChild(vd.Element);
            Service.Save();
        }

        /// <summary>The physical folder of the site's root.</summary>
        public string Path
        {
            get { return RootDirectory.GetAttribute("physicalPath"); }
            set { RootDirectory.SetAttribute("physicalPath", value ?? ""); Service.Save(); }
        }

        public string ApplicationName
        {
            get { return Application.GetAttribute("applicationName"); }
            set { Set("applicationName", value); }
        }

        public string ApplicationPoolId
        {
            get { return Application.GetAttribute("applicationPool"); }
            set { Set("applicationPool", value); }
        }

        public void StartSite(bool wait)
        {
            Element.SetAttribute("serverAutoStart", "true");
            Service.Save();
        }
    }

    public class IIsVirtualDirectory : IIsSettings
    {
        internal readonly XmlElement Element;

        internal IIsVirtualDirectory(IIsService service, XmlElement application) : base(service) { Element = application; }

        internal override XmlElement Application { get { return Element; } }

        public string Name { get { return Element.GetAttribute("path").TrimStart('/'); } }

        public string Path
        {
            get { return RootDirectory.GetAttribute("physicalPath"); }
            set { RootDirectory.SetAttribute("physicalPath", value ?? ""); Service.Save(); }
        }

        /// <summary>Makes the directory an application of the given pool ("" for the default pool).</summary>
        public void CreateApplication(string name, string appPoolId)
        {
            Element.SetAttribute("applicationName", name ?? "");
            Element.SetAttribute("applicationPool", string.IsNullOrEmpty(appPoolId) ? "DefaultAppPool" : appPoolId);
            Service.Save();
        }
    }
}
