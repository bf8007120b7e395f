/*
 * Contract for an entity service that passes data as streams or XML documents. It covers fetching,
 * saving, deleting by UID, checking named values against a site and filter, and supplying legend
 * documents. Implementations expose a read-only Simulated flag.
 */
using System;
using System.IO;
using System.Xml;

namespace MIVERIX.Operational.Common
{
    public interface IEntity
    {
        Stream getEntity();
        Stream getEntity(Guid sessionKey);
        Stream getEntity(Stream stream);
        Stream getEntity(Stream stream, Int32 SiteId);
        Stream getEntityExtended(Int32 entityId);
        String getEntityExtended2(Int32 entityId);
        Object save(Stream stream);
        Object save(XmlDocument saveDom);
        Object delete(Stream stream, Int32 UID);
        Stream validate(Int32 siteId, String Filter);
        Stream validate(String name, Int32 siteId, String value, String Filter);
        Stream validate(String name , Int32 siteId, String value);
        Stream validate(String name, String value);
        XmlDocument getLegendMulti();
        XmlDocument getLegendSingle();
        XmlDocument getDocFixed();
        Boolean Simulated { get;}
    }
}
