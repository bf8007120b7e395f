// Stand-in for Microsoft.Web.Administration (IIS 7 and later): ServerManager and the elements
// cIIS7 uses (sites, bindings, applications, virtual directories, application pools), working on
// the XML file of IisConfig; changes are kept in memory until CommitChanges saves them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;

namespace Microsoft.Web.Administration
{
    public enum ManagedPipelineMode
    {
        Integrated = 0,
        Classic = 1
    }

    public enum ProcessModelIdentityType
    {
        LocalSystem = 0,
        LocalService = 1,
        NetworkService = 2,
        SpecificUser = 3,
        ApplicationPoolIdentity = 4
    }

    public class ServerManager : IDisposable
    {
        private readonly XmlDocument _doc;

        /// <summary>
        /// Reads the file chosen by IisConfig, not the server's own applicationHost.config, and
        /// sees no other configuration level.
        /// </summary>
        public ServerManager()
        {
            _doc = IisConfig.Load();
            Sites = new SiteCollection(IisConfig.Section(_doc, "sites"));
            ApplicationPools = new ApplicationPoolCollection(IisConfig.Section(_doc, "applicationPools"));
        }

        public SiteCollection Sites { get; private set; }
        public ApplicationPoolCollection ApplicationPools { get; private set; }

        public void CommitChanges()
        {
            IisConfig.Save(_doc);
        }

        public void Dispose()
        {
        }
    }

    /// <summary>One element of the file: its attributes are the element's settings.</summary>
    public class ConfigurationElement
    {
        internal ConfigurationElement(XmlElement element) { Element = element; }
        internal XmlElement Element { get; private set; }

        /// <summary>
        /// Gives the stored text, or null when the attribute is not written.
        /// Microsoft.Web.Administration instead returns a typed value (bool, long, enum and so on)
        /// and, for an attribute that is not set, the schema default.
        /// </summary>
        public object GetAttributeValue(string attributeName)
        {
            return Element.HasAttribute(attributeName) ? Element.GetAttribute(attributeName) : null;
        }

        public void SetAttributeValue(string attributeName, object value)
        {
            Element.SetAttribute(attributeName, Convert.ToString(value, CultureInfo.InvariantCulture));
        }

        internal string Get(string name) { return Element.GetAttribute(name); }
        internal void Set(string name, object value) { SetAttributeValue(name, value); }
        internal bool GetBool(string name) { return string.Equals(Get(name), "true", StringComparison.OrdinalIgnoreCase); }
        internal void SetBool(string name, bool value) { Set(name, value ? "true" : "false"); }
    }

    /// <summary>The child elements of one tag under a parent element.</summary>
    public abstract class ConfigurationElementCollection<T> : IEnumerable<T> where T : ConfigurationElement
    {
        private readonly XmlElement _parent;
        private readonly string _tag;

        internal ConfigurationElementCollection(XmlElement parent, string tag)
        {
            _parent = parent;
            _tag = tag;
        }

        internal abstract T Wrap(XmlElement element);

        public T CreateElement()
        {
            return Wrap(_parent.OwnerDocument.CreateElement(_tag));
        }

        /// <summary>
        /// Appends the element with no check for an entry that has the same key. The real
        /// collection rejects a duplicate entry with an error.
        /// </summary>
        public T Add(T element)
        {
            _parent.AppendChild(element.Element);
            return element;
        }

        public void Remove(T element)
        {
            if (element.Element.ParentNode == _parent) _parent.RemoveChild(element.Element);
        }

        public void Clear()
        {
            foreach (T e in this) Remove(e);
        }

        public int Count { get { return List().Count; } }

        private List<T> List()
        {
            var list = new List<T>();
            foreach (XmlNode n in _parent.ChildNodes)
                if (n is XmlElement && n.Name == _tag) list.Add(Wrap((XmlElement)n));
            return list;
        }

        public IEnumerator<T> GetEnumerator() { return List().GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class SiteCollection : ConfigurationElementCollection<Site>
    {
        internal SiteCollection(XmlElement parent) : base(parent, "site") { }
        internal override Site Wrap(XmlElement element) { return new Site(element); }
    }

    public class Site : ConfigurationElement
    {
        internal Site(XmlElement element) : base(element)
        {
            Applications = new ApplicationCollection(element);
            Bindings = new BindingCollection(IisConfig.Child(element, "bindings"));
        }

        public string Name { get { return Get("name"); } set { Set("name", value); } }

        public long Id
        {
            get { long id; return long.TryParse(Get("id"), out id) ? id : 0; }
            set { Set("id", value); }
        }

        public ApplicationCollection Applications { get; private set; }
        public BindingCollection Bindings { get; private set; }
    }

    public class BindingCollection : ConfigurationElementCollection<Binding>
    {
        internal BindingCollection(XmlElement parent) : base(parent, "binding") { }
        internal override Binding Wrap(XmlElement element) { return new Binding(element); }
    }

    public class Binding : ConfigurationElement
    {
        internal Binding(XmlElement element) : base(element) { }
        public string Protocol { get { return Get("protocol"); } set { Set("protocol", value); } }
        public string BindingInformation { get { return Get("bindingInformation"); } set { Set("bindingInformation", value); } }
    }

    public class ApplicationCollection : ConfigurationElementCollection<Application>
    {
        internal ApplicationCollection(XmlElement parent) : base(parent, "application") { }
        internal override Application Wrap(XmlElement element) { return new Application(element); }
    }

    public class Application : ConfigurationElement
    {
        internal Application(XmlElement element) : base(element)
        {
            VirtualDirectories = new VirtualDirectoryCollection(element);
        }

        public string Path { get { return Get("path"); } set { Set("path", value); } }
        public string ApplicationPoolName { get { return Get("applicationPool"); } set { Set("applicationPool", value); } }
        public VirtualDirectoryCollection VirtualDirectories { get; private set; }
    }

    public class VirtualDirectoryCollection : ConfigurationElementCollection<VirtualDirectory>
    {
        internal VirtualDirectoryCollection(XmlElement parent) : base(parent, "virtualDirectory") { }
        internal override VirtualDirectory Wrap(XmlElement element) { return new VirtualDirectory(element); }
    }

    public class VirtualDirectory : ConfigurationElement
    {
        internal VirtualDirectory(XmlElement element) : base(element) { }
        public string Path { get { return Get("path"); } set { Set("path", value); } }
        public string PhysicalPath { get { return Get("physicalPath"); } set { Set("physicalPath", value); } }
        public string UserName { get { return Get("userName"); } set { Set("userName", value); } }
        public string Password { get { return Get("password"); } set { Set("password", value); } }
    }

    public class ApplicationPoolCollection : ConfigurationElementCollection<ApplicationPool>
    {
        internal ApplicationPoolCollection(XmlElement parent) : base(parent, "add") { }
        internal override ApplicationPool Wrap(XmlElement element) { return new ApplicationPool(element); }
    }

    public class ApplicationPool : ConfigurationElement
    {
        /// <summary>
        /// Wrapping a pool adds an empty processModel element if none exists, so even reading a
        /// pool changes what CommitChanges writes. The real library leaves the file alone when
        /// values are only read.
        /// </summary>
        internal ApplicationPool(XmlElement element) : base(element)
        {
            ProcessModel = new ApplicationPoolProcessModel(IisConfig.Child(element, "processModel"));
        }

        public string Name { get { return Get("name"); } set { Set("name", value); } }
        public string ManagedRuntimeVersion { get { return Get("managedRuntimeVersion"); } set { Set("managedRuntimeVersion", value); } }
        public bool Enable32BitAppOnWin64 { get { return GetBool("enable32BitAppOnWin64"); } set { SetBool("enable32BitAppOnWin64", value); } }
        /// <summary>
        /// A missing autoStart attribute reads as false here. The real ApplicationPool returns
        /// IIS's schema default for it, which is true.
        /// </summary>
        public bool AutoStart { get { return GetBool("autoStart"); } set { SetBool("autoStart", value); } }

        public ManagedPipelineMode ManagedPipelineMode
        {
            get { return Get("managedPipelineMode") == "Classic" ? ManagedPipelineMode.Classic : ManagedPipelineMode.Integrated; }
            set { Set("managedPipelineMode", value.ToString()); }
        }

        public ApplicationPoolProcessModel ProcessModel { get; private set; }
    }

    public class ApplicationPoolProcessModel : ConfigurationElement
    {
        internal ApplicationPoolProcessModel(XmlElement element) : base(element) { }

        public ProcessModelIdentityType IdentityType
        {
            get
            {
                ProcessModelIdentityType t;
                return Enum.TryParse(Get("identityType"), out t) ? t : ProcessModelIdentityType.ApplicationPoolIdentity;
            }
            set { Set("identityType", value.ToString()); }
        }

        public string UserName { get { return Get("userName"); } set { Set("userName", value); } }
        public string Password { get { return Get("password"); } set { Set("password", value); } }
    }
}
