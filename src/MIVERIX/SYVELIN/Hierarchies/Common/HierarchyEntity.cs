/*
 * Turns flat XML from stored procedures into category or tag trees, and passes client XML to other
 * procedures. The get methods load elements carrying a Level attribute, and appendChild nests them
 * under a temporary root, from which the first top-level node is returned. The other methods parse
 * the incoming stream, then send its XML with the session key from the shared HierarchyParams.
 * This class never assigns the procedure-name fields, so they must be set before any call.
 */
using System;
using System.Data;
using System.IO;
using System.Xml;
using System.Data.SqlClient;
using System.Xml.XPath;
using MIVERIX.Data;

namespace MIVERIX.SYVELIN.Hierarchies.Common {

	/// <summary>
	/// Provides category and/or tag services
	/// </summary>
	public class HierarchyEntity { //class HierarchyEntity
		protected HierarchyParams hierarchyParams;
		/// <summary>
		/// Stored procedure names; each public method runs exactly one of them.
		/// </summary>
		protected string stp_getHierarchy;
		protected string stp_getBranch;
		protected string stp_saveHierarchy;
		protected string stp_getLinkedItems;
		protected string stp_linkItems;

		public HierarchyEntity(HierarchyParams hp) {
			hierarchyParams = hp;
		}

		/// <summary>
		/// AppendChild moves each node out of list, so ChildNodes[0] is always the next unplaced
		/// node, and null once list is empty. A node with a Level below level ends this call, so an
		/// outer call places it.
		/// </summary>
		private static void appendChild(XmlElement parent, XmlElement list, int level) {

			XmlElement XmlchildNode = (XmlElement) list.ChildNodes[0];

			while (XmlchildNode != null) {

				if (Convert.ToInt32(XmlchildNode.GetAttribute("Level")) < level) {

					break;
				}

				// A skipped depth is accepted: levels 0 then 2 still nest the second node under
				// the first.
				if (Convert.ToInt32(XmlchildNode.GetAttribute("Level")) > level) {

					level = Convert.ToInt32(XmlchildNode.GetAttribute("Level"));
				}
				// Recursing with level + 1 nests the following deeper nodes under the node just
				// placed. For levels 0,1,1,0 starting from -1, both 1s go under the first 0, and
				// the second 0 becomes its sibling.
				appendChild((XmlElement) parent.AppendChild(XmlchildNode), list, level + 1);
				XmlchildNode = (XmlElement) list.ChildNodes[0];
			}

			return;
		}

		//needed when hierarchy module
		public XmlElement getHierarchy(int entityId, int viewId, int depth) {

			XmlDocument XmlDoc = new XmlDocument();
			XmlDoc.Load(SQLDal.execSPRetStream(stp_getHierarchy,
				new SqlParameter[]{
				    SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, hierarchyParams.SessionKey),
					SQLDal.makeParam("@entityId", SqlDbType.Int, entityId),
					SQLDal.makeParam("@viewId", SqlDbType.Int, viewId),
					SQLDal.makeParam("@depth", SqlDbType.Int, depth)}));
			// Temporary root at Level -1, so nodes of Level 0 or more attach below it.
			XmlElement rv = XmlDoc.CreateElement("Hierarchy");
			rv.SetAttribute("Level", Convert.ToString(-1));
			appendChild(rv, XmlDoc.DocumentElement, -1);
			return (XmlElement) rv.FirstChild;
		}

		//needed when hierarchy module
		public XmlElement getHierarchy(int depth) {

			// Same tree building as above, but the procedure receives only depth and no session
			// key.
			XmlDocument XmlDoc = new XmlDocument();
			XmlDoc.Load(SQLDal.execSPRetStream(stp_getHierarchy,
				new SqlParameter[]{
					SQLDal.makeParam("@depth", SqlDbType.Int, depth)}));
			XmlElement rv = XmlDoc.CreateElement("Hierarchy");
			rv.SetAttribute("Level", Convert.ToString(-1));
			appendChild(rv, XmlDoc.DocumentElement, -1);
			return (XmlElement) rv.FirstChild;
		}

		//needed when browsing tree and hierarchy module
		public XmlElement getBranch(int id, int depth) {

			XmlDocument XmlDoc = new XmlDocument();
			XmlDoc.Load(SQLDal.execSPRetStream(stp_getBranch,
				new SqlParameter[]{
				    SQLDal.makeParam("@id", SqlDbType.Int, id),
					SQLDal.makeParam("@depth", SqlDbType.Int, depth)}));
			XmlElement rv = XmlDoc.CreateElement("Hierarchy");
			rv.SetAttribute("Level", Convert.ToString(-1));
			appendChild(rv, XmlDoc.DocumentElement, -1);
			return (XmlElement) rv.FirstChild;
		}

		//needed when hierarchy form modif
		public object save(Stream stream) {

			XmlDocument XmlDoc = new XmlDocument();
			// No resolver, so external entities are not fetched while parsing.
			XmlDoc.XmlResolver = null;
			XmlDoc.Load(stream);
			return SQLDal.execSPRetScalar(stp_saveHierarchy, new SqlParameter[] {
				SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, hierarchyParams.SessionKey),
				SQLDal.makeParam("@xml", SqlDbType.NText, XmlDoc.OuterXml)});
		}

		//Needed when getting node products
		public Stream getLinkedItems(Stream stream) {

			XmlDocument XmlDoc = new XmlDocument();
			XmlDoc.XmlResolver = null;
			XmlDoc.Load(stream);
			return SQLDal.execSPRetStream(stp_getLinkedItems,
				new SqlParameter[] {
					SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, hierarchyParams.SessionKey),
					SQLDal.makeParam("@xml", SqlDbType.NText, XmlDoc.OuterXml)});
		}

		//Used when modif form menu re mneu link products 
		public void linkItems(Stream stream) {

			XmlDocument XmlDoc = new XmlDocument();
			XmlDoc.XmlResolver = null;
			XmlDoc.Load(stream);
			SQLDal.execSP(stp_linkItems,
				new SqlParameter[] {
					SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, hierarchyParams.SessionKey),
					SQLDal.makeParam("@xml", SqlDbType.NText, XmlDoc.OuterXml)});
		}
	}
}
