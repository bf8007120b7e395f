// Stand-in for AMO's major objects below Database (Microsoft.AnalysisServices, SQL Server Analysis
// Services management objects): dimensions, attributes, translations, hierarchies, levels, data
// sources and data source views. Each object is a view over its element of the catalog file
// (../CATALOG.md); changes are kept in memory until Update() on the object or its database saves the file.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Text.RegularExpressions;
using System.Xml;

namespace Microsoft.AnalysisServices
{
    public abstract class ModelComponent
    {
        internal readonly XmlElement Element;
        readonly ModelComponent parent;

        internal ModelComponent(XmlElement element, ModelComponent parent)
        {
            Element = element;
            this.parent = parent;
        }

        internal virtual Database Owner { get { return parent == null ? null : parent.Owner; } }

        public string ID
        {
            get { return Element.GetAttribute("Id"); }
            set { Element.SetAttribute("Id", value); }
        }

        public string Name
        {
            get { return Element.GetAttribute("Name"); }
            set { Element.SetAttribute("Name", value); }
        }

        internal bool GetBool(string name, bool missing)
        {
            string v = Element.GetAttribute(name);
            return v == "" ? missing : XmlConvert.ToBoolean(v);
        }

        internal void SetBool(string name, bool value)
        {
            Element.SetAttribute(name, value ? "true" : "false");
        }

        internal void Save()
        {
            if (Owner == null) throw new InvalidOperationException(GetType().Name + " " + Name + " belongs to no database");
            Owner.Save();
        }
    }

    /// <summary>The child elements `tag` of the element `container` of the parent's element.</summary>
    public class ModelComponentCollection<T> : IEnumerable<T> where T : ModelComponent
    {
        readonly ModelComponent parent;
        readonly string container, tag;
        readonly Func<XmlElement, T> make;

        internal ModelComponentCollection(ModelComponent parent, string container, string tag, Func<XmlElement, T> make)
        {
            this.parent = parent;
            this.container = container;
            this.tag = tag;
            this.make = make;
        }

        XmlElement Container(bool create)
        {
            foreach (XmlNode n in parent.Element.ChildNodes)
                if (n is XmlElement && n.Name == container) return (XmlElement)n;
            if (!create) return null;
            XmlElement c = parent.Element.OwnerDocument.CreateElement(container);
            parent.Element.AppendChild(c);
            return c;
        }

        List<T> Items()
        {
            var list = new List<T>();
            XmlElement c = Container(false);
            if (c != null)
                foreach (XmlNode n in c.ChildNodes)
                    if (n is XmlElement && n.Name == tag) list.Add(make((XmlElement)n));
            return list;
        }

        public int Count { get { return Items().Count; } }
        public T this[int index] { get { return Items()[index]; } }

        public T FindByName(string name)
        {
            return Items().Find(x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>Appends a new element; a named one gets the name as Id, made an XML name.</summary>
        internal T AddElement(string name)
        {
            XmlElement e = parent.Element.OwnerDocument.CreateElement(tag);
            if (name != null)
            {
                e.SetAttribute("Id", Regex.Replace(name, "[^A-Za-z0-9_]", "_"));
                e.SetAttribute("Name", name);
            }
            Container(true).AppendChild(e);
            return make(e);
        }

        internal void RemoveElement(T item)
        {
            if (item.Element.ParentNode != null) item.Element.ParentNode.RemoveChild(item.Element);
        }

        public IEnumerator<T> GetEnumerator() { return Items().GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class DimensionCollection : ModelComponentCollection<Dimension>
    {
        internal DimensionCollection(Database db) : base(db, "Dimensions", "Dimension", e => new Dimension(e, db)) { }
    }

    public class Dimension : ModelComponent
    {
        internal Dimension(XmlElement e, Database db) : base(e, db) { }

        public DimensionAttributeCollection Attributes { get { return new DimensionAttributeCollection(this); } }
        public HierarchyCollection Hierarchies { get { return new HierarchyCollection(this); } }

        public void Update() { Save(); }
        /// <summary>
        /// The options are ignored here and the whole catalog file is saved. AMO sends only this
        /// object's changes to the server, and ExpandFull there also sends its dependent objects.
        /// </summary>
        public void Update(UpdateOptions options) { Save(); }
    }

    public class DimensionAttributeCollection : ModelComponentCollection<DimensionAttribute>
    {
        internal DimensionAttributeCollection(Dimension dim) : base(dim, "Attributes", "Attribute", e => new DimensionAttribute(e, dim)) { }
    }

    public class DimensionAttribute : ModelComponent
    {
        internal DimensionAttribute(XmlElement e, Dimension dim) : base(e, dim) { }

        public bool AttributeHierarchyVisible
        {
            get { return GetBool("AttributeHierarchyVisible", true); }
            set { SetBool("AttributeHierarchyVisible", value); }
        }

        public AttributeTranslationCollection Translations { get { return new AttributeTranslationCollection(this); } }
    }

    public class AttributeTranslationCollection : ModelComponentCollection<AttributeTranslation>
    {
        internal AttributeTranslationCollection(DimensionAttribute att) : base(att, "Translations", "Translation", e => new AttributeTranslation(e, att)) { }

        public AttributeTranslation FindByLanguage(int language)
        {
            foreach (AttributeTranslation t in this)
                if (t.Language == language) return t;
            return null;
        }

        public AttributeTranslation Add(int language)
        {
            AttributeTranslation t = AddElement(null);
            t.Language = language;
            return t;
        }
    }

    public class AttributeTranslation : ModelComponent
    {
        internal AttributeTranslation(XmlElement e, DimensionAttribute att) : base(e, att) { }

        public int Language
        {
            get { return XmlConvert.ToInt32(Element.GetAttribute("Language")); }
            set { Element.SetAttribute("Language", XmlConvert.ToString(value)); }
        }

        public string Caption
        {
            get { return Element.GetAttribute("Caption"); }
            set { Element.SetAttribute("Caption", value); }
        }

        /// <summary>Kept as the CaptionTable and CaptionColumn attributes.</summary>
        public DataItem CaptionColumn
        {
            get
            {
                if (Element.GetAttribute("CaptionColumn") == "") return null;
                return new DataItem(Element.GetAttribute("CaptionTable"), Element.GetAttribute("CaptionColumn"), OleDbType.WChar);
            }
            set
            {
                Element.RemoveAttribute("CaptionTable");
                Element.RemoveAttribute("CaptionColumn");
                if (value == null) return;
                Element.SetAttribute("CaptionTable", value.TableID);
                Element.SetAttribute("CaptionColumn", value.ColumnID);
            }
        }
    }

    public class HierarchyCollection : ModelComponentCollection<Hierarchy>
    {
        internal HierarchyCollection(Dimension dim) : base(dim, "Hierarchies", "Hierarchy", e => new Hierarchy(e, dim)) { }

        public Hierarchy Add(string name)
        {
            return AddElement(name);
        }

        public void Remove(Hierarchy item)
        {
            RemoveElement(item);
        }
    }

    public class Hierarchy : ModelComponent
    {
        /// <summary>A hierarchy that belongs to no dimension yet.</summary>
        public Hierarchy() : base(new XmlDocument().CreateElement("Hierarchy"), null) { }

        internal Hierarchy(XmlElement e, Dimension dim) : base(e, dim) { }

        public bool AllowDuplicateNames
        {
            get { return GetBool("AllowDuplicateNames", false); }
            set { SetBool("AllowDuplicateNames", value); }
        }

        public bool MemberNamesUnique
        {
            get { return GetBool("MemberNamesUnique", false); }
            set { SetBool("MemberNamesUnique", value); }
        }

        public LevelCollection Levels { get { return new LevelCollection(this); } }
    }

    public class LevelCollection : ModelComponentCollection<Level>
    {
        internal LevelCollection(Hierarchy h) : base(h, "Levels", "Level", e => new Level(e, h)) { }

        public Level Add(string name)
        {
            Level l = AddElement(null);
            l.Name = name;
            return l;
        }
    }

    public class Level : ModelComponent
    {
        internal Level(XmlElement e, Hierarchy h) : base(e, h) { }

        public string SourceAttributeID
        {
            get { return Element.GetAttribute("SourceAttributeID"); }
            set { Element.SetAttribute("SourceAttributeID", value); }
        }
    }

    public class DataSourceCollection : ModelComponentCollection<DataSource>
    {
        internal DataSourceCollection(Database db) : base(db, "DataSources", "DataSource", e => new DataSource(e, db)) { }
    }

    public class DataSource : ModelComponent
    {
        internal DataSource(XmlElement e, Database db) : base(e, db) { }

        public string ConnectionString
        {
            get { return Element.GetAttribute("ConnectionString"); }
            set { Element.SetAttribute("ConnectionString", value); }
        }

        /// <summary>
        /// Saving a data source writes the whole database's catalog file here. Unsaved changes to
        /// every other object in that database are saved with it.
        /// </summary>
        public void Update() { Save(); }
    }

    public class DataSourceViewCollection : ModelComponentCollection<DataSourceView>
    {
        internal DataSourceViewCollection(Database db) : base(db, "DataSourceViews", "DataSourceView", e => new DataSourceView(e, db)) { }
    }

    public class DataSourceView : ModelComponent
    {
        DataSet schema;

        internal DataSourceView(XmlElement e, Database db) : base(e, db) { }

        /// <summary>The view's tables and columns (Type: a .NET type name) as an empty DataSet.</summary>
        public DataSet Schema
        {
            get
            {
                if (schema != null) return schema;
                schema = new DataSet(Name);
                foreach (XmlNode t in Element.SelectNodes("Table"))
                {
                    DataTable table = schema.Tables.Add(((XmlElement)t).GetAttribute("Name"));
                    foreach (XmlNode c in t.SelectNodes("Column"))
                        table.Columns.Add(((XmlElement)c).GetAttribute("Name"), Type.GetType(((XmlElement)c).GetAttribute("Type"), true));
                }
                return schema;
            }
        }
    }

    public class DataItem
    {
        public DataItem(string tableID, string columnID, OleDbType dataType)
        {
            TableID = tableID;
            ColumnID = columnID;
            DataType = dataType;
        }

        public string TableID { get; set; }
        public string ColumnID { get; set; }
        public OleDbType DataType { get; set; }
    }

    public static class OleDbTypeConverter
    {
        /// <summary>The OLE DB type a column of this .NET type is bound with.</summary>
        public static OleDbType GetRestrictedOleDbType(Type type)
        {
            switch (Type.GetTypeCode(type))
            {
                case TypeCode.Boolean: return OleDbType.Boolean;
                case TypeCode.Byte: return OleDbType.UnsignedTinyInt;
                case TypeCode.SByte: return OleDbType.TinyInt;
                case TypeCode.Int16: return OleDbType.SmallInt;
                case TypeCode.UInt16: return OleDbType.UnsignedSmallInt;
                case TypeCode.Int32: return OleDbType.Integer;
                case TypeCode.UInt32: return OleDbType.UnsignedInt;
                case TypeCode.Int64: return OleDbType.BigInt;
                case TypeCode.UInt64: return OleDbType.UnsignedBigInt;
                case TypeCode.Single: return OleDbType.Single;
                case TypeCode.Double: return OleDbType.Double;
                case TypeCode.Decimal: return OleDbType.Currency;
                case TypeCode.DateTime: return OleDbType.Date;
                case TypeCode.String:
                case TypeCode.Char: return OleDbType.WChar;
            }
            throw new ArgumentException("No OLE DB type for " + type);
        }
    }
}
