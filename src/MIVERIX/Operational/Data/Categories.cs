using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Xml;

using MIVERIX.Data;

namespace MIVERIX.Operational.Data
{
	/// <summary>
	/// The data access layer of category entity.
	/// </summary>
	public class Categories
	{
		protected Guid _SessionKey;

		// Stored procedure names
		protected static string stp_getEntity;
		protected static string stp_getEntityExt;
		protected static string stp_saveEntity;

		protected static string entityName;

		public static string _Path;

		/// <summary>
		/// Constructor of the data access layer.
		/// </summary>
		/// <param name="sessionKey"></param>
		public Categories(Guid sessionKey)
		{
			this._SessionKey = sessionKey;
		}

		private XmlDocument getStreamDom(Stream in_Stream) 
		{
			XmlDocument xdoc = new XmlDocument();
			// Null resolver keeps the loader from fetching external DTDs or entities named in the
			// incoming XML.
			xdoc.XmlResolver = null;

			xdoc.Load(in_Stream);

			return xdoc;
		}

		private string getStreamString(Stream in_Stream)
		{
			// Loads through a DOM rather than reading raw text, so the returned string is
			// re-serialised markup and malformed XML throws here.
			XmlDocument xdoc = new XmlDocument();
			xdoc.XmlResolver = null;

			xdoc.Load(in_Stream);

			return xdoc.InnerXml;
		}

		/// <overloads>
		/// Retrieve the entire universe set of this entity, in a stream.
		/// </overloads>
		/// <summary>
		/// Retrieve the entire universe set of this entity, in a stream.
		/// </summary>
		/// <returns>
		/// A stream containing the universe set.
		/// </returns>
		/// <remarks>
		/// The method is an overload of <see cref="getEntity(Stream)"/>.
		/// </remarks>
		public Stream getEntity()
		{
			return getEntity(null);
		}

		/// <summary>
		/// Retrieve the entire universe set of this entity, in a stream.
		/// </summary>
		/// <param name="stream"></param>
		/// <returns>
		/// A stream containing the universe set.
		/// </returns>
		/// <remarks>
		/// The method is an overload of <see cref="getEntity()"/>.
		/// </remarks>
		public Stream getEntity(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			XmlElement docElem, elem;
			int lastRecord;
			if (stream == null) 
			{
				SqlParameter[] sqlParamListS = new SqlParameter[3];
				sqlParamListS[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, this._SessionKey);
				sqlParamListS[1] = SQLDal.makeParam("@pageDirection", SqlDbType.Int, 0);
				sqlParamListS[2] = SQLDal.makeParam("@lastRecord", SqlDbType.Int, 0);
				// Both paging values are zero here, which the shared procedure receives as the
				// first-page request.
				return SQLDal.execSPRetStream(Categories.stp_getEntity, sqlParamListS);
			}
			doc.Load(stream);

			docElem = doc.DocumentElement;
			elem = (XmlElement) docElem.SelectSingleNode("FilterData");
			// A missing or empty lastRecord attribute becomes 0; any other non-numeric text throws
			// FormatException.
			lastRecord = docElem.GetAttribute("lastRecord") != string.Empty ? Convert.ToInt32(docElem.GetAttribute("lastRecord")) : 0;

			if (elem == null)
			{
				SqlParameter[] sqlParamList = new SqlParameter[5];
				sqlParamList[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, this._SessionKey);
				// Unlike lastRecord, pageDirection has no default: Convert.ToInt32 of an empty
				// attribute throws FormatException.
				sqlParamList[1] = SQLDal.makeParam("@pageDirection", SqlDbType.Int, Convert.ToInt32(docElem.GetAttribute("pageDirection")));
				sqlParamList[2] = SQLDal.makeParam("@lastRecord", SqlDbType.Int, lastRecord);
				// Absent sort attributes are sent as empty strings, not null.
				sqlParamList[3] = SQLDal.makeParam("@sortBy", SqlDbType.NVarChar, docElem.GetAttribute("sortFieldName"));
				sqlParamList[4] = SQLDal.makeParam("@direction", SqlDbType.NVarChar, docElem.GetAttribute("sortDirection"));
				return SQLDal.execSPRetStream(Categories.stp_getEntity, sqlParamList);
			}
			else
			{
				// Only this branch passes @xmlFilter, so the procedure must accept it as optional.
				// elem is never null here.
				SqlParameter[] sqlParamList = new SqlParameter[6];
				sqlParamList[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, _SessionKey);
				sqlParamList[1] = SQLDal.makeParam("@pageDirection", SqlDbType.Int, Convert.ToInt32(docElem.GetAttribute("pageDirection")));
				sqlParamList[2] = SQLDal.makeParam("@lastRecord", SqlDbType.Int, lastRecord);				
				sqlParamList[3] = SQLDal.makeParam("@sortBy", SqlDbType.NVarChar, docElem.GetAttribute("sortFieldName"));
				sqlParamList[4] = SQLDal.makeParam("@direction", SqlDbType.NVarChar, docElem.GetAttribute("sortDirection"));
				// The whole FilterData element, including its own tag, is sent as the filter.
				sqlParamList[5] = SQLDal.makeParam("@xmlFilter", SqlDbType.NText, (elem == null ? null : elem.OuterXml));
				return SQLDal.execSPRetStream(Categories.stp_getEntity, sqlParamList);
			}
		}

		/// <summary>
		/// Same query as getEntityExtended, but the result is read into an XML string; the stream
		/// is not closed here.
		/// </summary>
		public virtual string getEntityExtended2(int entityId)
		{
			string stp = stp_getEntityExt;
			Stream stm;

			SqlParameter[] sqlParams = new SqlParameter[2];
			sqlParams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, _SessionKey);
			sqlParams[1] = SQLDal.makeParam("@id", SqlDbType.Int, entityId);

			stm = SQLDal.execSPRetStream(stp, sqlParams);
			return getStreamString(stm);

		}

		public virtual Stream getEntityExtended(int entityId)
		{
			string stp = stp_getEntityExt;

			SqlParameter[] sqlParams = new SqlParameter[2];
			sqlParams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, _SessionKey);
			sqlParams[1] = SQLDal.makeParam("@id", SqlDbType.Int, entityId);

			return SQLDal.execSPRetStream(stp, sqlParams);
		}

		/// <summary>
		/// Save this entity's information into the database by executing the save stored procedure.
		/// </summary>
		/// <param name="status"></param>
		/// <param name="elem"></param>
		protected void save(int status, XmlNode elem)
		{
			string stp = stp_saveEntity;

			SqlParameter[] sqlParams = new SqlParameter[2];
			sqlParams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, _SessionKey);
			sqlParams[1] = SQLDal.makeParam("@xml", SqlDbType.NText, elem.OuterXml);
			SQLDal.execSP(stp, sqlParams);
		}

		public virtual void save(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;

			string stp = stp_saveEntity;

			doc.Load(stream);
			// Status is read from the root and must parse as an integer or the load throws, yet
			// its value is not passed on.
			int status = System.Convert.ToInt32(doc.DocumentElement.GetAttribute("Status"));
			// Only the root's first child node is saved. If that child is not an element, such as
			// a comment or whitespace, the cast throws.
			XmlElement elem = (XmlElement)doc.DocumentElement.FirstChild;

			SqlParameter[] sqlParams = new SqlParameter[2];
			sqlParams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, _SessionKey);
			sqlParams[1] = SQLDal.makeParam("@xml", SqlDbType.NText, elem.OuterXml);
			SQLDal.execSP(stp, sqlParams);			
		}

		/// <summary>
		/// Returns null for every input here; derived classes override it to do real validation.
		/// </summary>
		public virtual Stream validate(string entityName, string name, int siteId)
		{
			return null;
		}
	}

}
