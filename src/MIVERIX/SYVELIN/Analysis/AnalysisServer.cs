/*
 * Handles cube-schema, MDX and SQL requests for one session. Most Stream overloads load an XML
 * request, read root attributes such as DataSource, Cube, UID or Source, and forward them with the
 * session key to MDal, DataBaseSchema, DataSource or DatabasePermissions. Results come back as XML
 * text or as an XmlDocument parsed from it. The data source id stays a string until int.Parse at
 * the last step, so a missing DataSource, which GetAttribute returns as an empty string, ends in
 * FormatException.
 */
using System;
using System.IO;
using MIVERIX.Data.Sources;
using System.Xml;
using MIVERIX.Data.AnalysisServices;


namespace MIVERIX.SYVELIN.Analysis
{
	public class AnalysisServer
	{
		/// <summary>
		/// The session given to the constructor. It is the first argument of the schema, query and
		/// permission calls, but the SQL data-source calls and the XMDXL-to-MDX conversion do not
		/// take it.
		/// </summary>
		private Guid sessionKey;
		/// <summary>
		/// When true, cube lists and member children and parents come from DataBaseSchema by id,
		/// and ValidateReport checks reports. When false, these requests go to MDal by data source
		/// and UID, and every report passes.
		/// </summary>
		private bool hasAccessibility = false;

		

		public AnalysisServer(Guid sk)
		{
			sessionKey = sk;
		}

		public XmlDocument getCubes(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			// The resolver is set to null so that no DTD or external entity named by the request
			// is fetched during Load. The other request-stream loads below do the same.
			doc.XmlResolver = null;
			doc.Load(stream);
			return getCubes(doc);
		}
		
		public XmlDocument getCubes(XmlDocument doc)
		{
			// The data source id comes from the root's Id attribute here, not from DataSource as
			// in the other requests.
			string ds = doc.DocumentElement.GetAttribute("Id");
			return getCubes(ds);
		}
		
		public XmlDocument getCubes(string ds)
		{
			XmlDocument doc = new XmlDocument();
			// With hasAccessibility, the list is loaded from DataBaseSchema. Otherwise MDal
			// returns it as text, which LoadXml parses.
			if (hasAccessibility)
				doc.Load(DataBaseSchema.getCubes(sessionKey, int.Parse(ds)));
			else
				doc.LoadXml(getCubesString(ds));
			return doc;
		}
		
		/// <summary>
		/// Returns the cube list as text: either the InnerXml of the DataBaseSchema document or
		/// MDal's text as it comes.
		/// </summary>
		public string getCubesString(string ds)
		{
			if (hasAccessibility)
			{
				XmlDocument doc = new XmlDocument();
				doc.Load(DataBaseSchema.getCubes(sessionKey, int.Parse(ds)));
				return doc.InnerXml;
			}
			else
				return MDal.getCubes(sessionKey, int.Parse(ds));
		}
		
		public XmlDocument GetDataSourceSCubeDef(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			return GetDataSourceSCubeDef(doc);
		}

		public XmlDocument GetDataSourceSCubeDef(XmlDocument doc)
		{
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			return GetDataSourceSCubeDef(ds);
		}

		public XmlDocument GetDataSourceSCubeDef(string ds)
		{
			if (ds == null)
				ds = string.Empty;
			XmlDocument doc = getCubes(ds);
			// Records the data source on the root so that the combined document names it.
			doc.DocumentElement.SetAttribute("DataSource", ds);
			XmlNodeList nodes = doc.SelectNodes("*/Cube");
			foreach (XmlElement e in nodes)
			{
				string cube = e.GetAttribute("Name");
				XmlDocument cubedef = GetCubeDef(ds, cube);
				e.ParentNode.ReplaceChild(doc.ImportNode(cubedef.DocumentElement, true), e);
			}
			return doc;
		}

		public string GetDimDef(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			return GetDimDef(doc);
		}
		
		public string GetDimDef(XmlDocument doc)
		{
			string sCube = doc.DocumentElement.GetAttribute("Cube");
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			string sDim = doc.DocumentElement.GetAttribute("DimId");
			return GetDimDefString(ds, sCube, sDim);
		}
		
		public XmlDocument GetDimDef(string ds, string sCube, string sDim)
		{
			XmlDocument doc = new XmlDocument();
			doc.LoadXml(GetDimDefString(ds, sCube, sDim));
			return doc;

		}
		
		public string GetDimDefString(string ds, string sCube, string sDim)
		{
			if (ds == null)
				ds = string.Empty;
			// Fetches the schema of dimension sDim in cube sCube as text from MDal.
			return MDal.getDimSchema(sessionKey, int.Parse(ds), sCube, sDim);
		}

		public XmlDocument GetCubeDef(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			return GetCubeDef(doc);
		}

		public XmlDocument GetCubeDef(XmlDocument doc)
		{
			// Only the Cube name and DataSource select the definition, which comes from
			// MDal.getCubeSchemaOld.
			string sCube = doc.DocumentElement.GetAttribute("Cube");
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			string cubeId = doc.DocumentElement.GetAttribute("CubeId");
			return GetCubeDef(ds, sCube);
		}
		
		public XmlDocument GetCubeDef(string ds, string sCube)
		{
			if (ds == null)
				ds = string.Empty;
			XmlDocument doc = new XmlDocument();
			doc.LoadXml(GetCubeDefString(ds, sCube));
			return doc;
		}
		
		public XmlDocument GetCubeDef(string ds, int cubeId)
		{
			XmlDocument doc = new XmlDocument();
			doc.Load(DataBaseSchema.getCubeSchema(sessionKey,int.Parse(ds),cubeId));
			if (doc.DocumentElement.Name == "Cubes")
			{
				XmlDocument temp =new XmlDocument();
				temp.AppendChild(temp.ImportNode(doc.SelectSingleNode("*/Cube[@Id = " +cubeId +"]"), true));
				return temp;
			} 
			else 
				return doc;
		}
		
		public string GetCubeDefString(string ds, string sCube)
		{
			if (ds == null)
				ds = string.Empty;
			return MDal.getCubeSchemaOld(sessionKey, int.Parse(ds), sCube);
		}
		
		public string DrillThrough(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			if (ds == null)
				ds = string.Empty;
			// The whole request, root element included, is passed on as the XMDX text, not just
			// one attribute.
			return DrillThrough(doc.InnerXml, ds);
		}

		public string DrillThrough(string xMDX, string dataSource)
		{
			XmlDocument doc = new XmlDocument();
			// MDal is disposed after the call. Drill-through, query execution and conversion use
			// an MDal instance, while the schema and action calls are static.
			using (MDal mDal = new MDal())
			{
				string ret = mDal.drillThrough(sessionKey, int.Parse(dataSource), xMDX);
				// Parsing the answer makes malformed XML throw XmlException here. The text
				// returned is the re-serialized document, not the raw answer.
				doc.LoadXml(ret);
			}
			return doc.InnerXml;
		}

		public XmlDocument DrillThroughretDom(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			if (ds == null)
				ds = string.Empty;
			return DrillThroughretDom(doc.InnerXml, ds);
		}

		public XmlDocument DrillThroughretDom(string xMDX, string dataSource)
		{
			XmlDocument doc = new XmlDocument();
			using (MDal mDal = new MDal())
			{
				string retString = mDal.drillThrough(sessionKey, int.Parse(dataSource), xMDX);
				doc.LoadXml(retString);
			}
			return doc;
		}
		public string GetMatrixActions_old(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			if (ds == null)
				ds = string.Empty;
			return GetMatrixActions(doc.InnerXml, ds);
		}

		public string GetMatrixActions(string xMDX, string dataSource)
		{
			return MDal.getActions(sessionKey, int.Parse(dataSource), xMDX);
		}
		
		public string GetMatrixActions(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			XmlElement ele = doc.DocumentElement;
			string sCube = ele.GetAttribute("Cube");
			string ds = ele.GetAttribute("DataSource");
			if (ds == null)
				ds = string.Empty;
			string atyp = ele.GetAttribute("ActionType");
			int type;
			// ActionType "Member" asks for actions on a member coordinate. Any other value,
			// including a missing attribute, asks for cell actions.
			switch (atyp) 
			{
				case "Member":
					type = MDal.actionCoordinateMember;
					break;
				default:
					type = MDal.actionCoordinateCell;
					break;
			}
			// MDal builds the tuple from the root element of the request itself.
			return MDal.getActions(sessionKey, int.Parse(ds), sCube, MDal.getTupleFromXmdxl(ele), type, 0);

		}
		
		public string ExMatrixActions(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			XmlElement ele = doc.DocumentElement;
			string ds = ele.GetAttribute("DataSource");
			if (ds == null)
				ds = string.Empty;
			XmlDocument docResp = new XmlDocument();
			// Only Type "256" is run, as a drill-through from the MDX in Content. For any other
			// Type, docResp stays empty and an empty string is returned.
			switch (ele.GetAttribute("Type"))
			{
				case "256":
					docResp.LoadXml(MDal.executeDrillThroughActionFromMDX(sessionKey,int.Parse(ds), ele.GetAttribute("Content"), 100000));
					break; 
			}
			return docResp.InnerXml;

		}
		
		public bool[] ValidateMembers(string ds, string cubename, string[] members)
		{
			return null;
		}
		

		public string ExecCriteria(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			if (ds == null)
				ds = string.Empty;
			// The whole request goes to MDal as XMDX and runs there; the answer is XML text.
			return ExecCriteria(doc.InnerXml, ds);
		}

		public string ExecCriteria(string xMDX, string dataSource)
		{
			using (MDal mDal = new MDal())
				return mDal.execXMDXLRetXML(sessionKey, int.Parse(dataSource), xMDX);
		}

		public XmlDocument ExecCriteriaretDom(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			if (ds == null)
				ds = string.Empty;
			return ExecCriteriaretDom(doc.InnerXml, ds);
		}

		public XmlDocument ExecCriteriaretDom(string xMDX, string dataSource)
		{
			XmlDocument doc = new XmlDocument();
			using (MDal mDal = new MDal())
			{
				string retString = mDal.execXMDXLRetXML(sessionKey, int.Parse(dataSource), xMDX);
				doc.LoadXml(retString);
			}
			return doc;
		}

		public string ExecCriteriaretScalar(string sMDX, string dataSource, bool allowNull)
		{
			XmlDocument doc = ExecCriteriaretDom(sMDX, dataSource);
			if (allowNull) 
				doc.DocumentElement.SetAttribute("AllowNull", "1");
			return ExecMDXretScalar(doc);
		}

		public string ExecCriteriaretScalar(Stream stream)
		{
			XmlDocument doc = ExecCriteriaretDom(stream);
			return ExecMDXretScalar(doc);
		}

		public string ExecCriteriaretScalar(XmlDocument doc, bool allowNull)
		{
			// Reads only the first Cell in document order. With no Cell, allowNull chooses "0"
			// over an empty string.
			XmlElement ele = (XmlElement)doc.SelectSingleNode("//Cell");
			if (ele == null)
				return allowNull ? "0" : string.Empty;
			return ele.GetAttribute("Value");
		}

		public string ExecMDX(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			if (ds == null)
				ds = string.Empty;
			// The MDX text comes from the Source attribute, whereas the criteria requests send the
			// whole document.
			return ExecMDX(doc.DocumentElement.GetAttribute("Source"), ds);
		}

		public string ExecMDX(string sMDX, string dataSource)
		{
			using (MDal mDal = new MDal())
				return mDal.execMDXRetXML(sessionKey, int.Parse(dataSource), sMDX);
		}

		public XmlDocument ExecMDXretDom(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.LoadXml(ExecMDX(stream));
			return doc;
		}

		public XmlDocument ExecMDXretDom(string sMDX, string dataSource)
		{
			XmlDocument doc = new XmlDocument();
			doc.LoadXml(ExecMDX(sMDX, dataSource));
			return doc;
		}

		public string ExecMDXretScalar(string sMDX, string dataSource, bool allowNull)
		{
			XmlDocument doc = ExecMDXretDom(sMDX, dataSource);
			if (allowNull) 
				doc.DocumentElement.SetAttribute("AllowNull", "1");
			return ExecMDXretScalar(doc);
		}

		public string ExecMDXretScalar(Stream stream)
		{
			XmlDocument doc = ExecMDXretDom(stream);
			return ExecMDXretScalar(doc);
		}

		public string ExecMDXretScalar(XmlDocument doc)
		{
			//Use XPath to get the element Cell.
			XmlNodeList cells = doc.SelectNodes("//Cell");
			if (cells.Count == 0)
			{
				// With no cells, the answer is "0" when the root carries AllowNull="1" and an
				// empty string otherwise.
				if (doc.DocumentElement.GetAttribute("AllowNull") == "1")
					return "0";
				else
					return string.Empty;
			}
			string sVal;
			string f;
			float value;
			float total = 0;
			// Sums every Cell, not just the first. Each Value is parsed with float.Parse in the
			// current culture, and "NaN" counts as 0. A Value that is empty or not a number throws
			// FormatException.
			foreach (XmlElement cell in cells)
			{
				sVal = cell.GetAttribute("Value");
				if (sVal == "NaN")
					sVal = "0";
				value = float.Parse(sVal);
 				f = cell.GetAttribute("FV");
				// A cell of Type 5 whose FV contains a percent sign is scaled by 100 before
				// adding. For example, Value 0.25 with FV "25%" adds 25; with a plain cell of
				// Value 10 the total is 35.
				if (f != null && f != string.Empty && f.IndexOf("%") != -1 &&
					cell.GetAttribute("Type") == "5")
					value *= 100;
				total += value;
			}
			// The sum is returned as float text in the current culture, so it carries only float
			// precision, about seven digits.
			return total.ToString();
		}

		public XmlDocument ExecSQLretRSDom(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			if (ds == null)
				ds = string.Empty;
			return ExecSQLretRSDom(doc.DocumentElement.GetAttribute("Source"), ds);
		}

		public XmlDocument ExecSQLretRSDom(string sql, string dataSource)
		{
			XmlDocument doc = new XmlDocument();
			doc.LoadXml(ExecSQLretRSString(sql, dataSource));
			return doc;
		}

		public string ExecSQLretRSString(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			if (ds == null)
				ds = string.Empty;
			return ExecSQLretRSString(doc.DocumentElement.GetAttribute("Source"), ds);
		}

		public string ExecSQLretRSString(string sql, string dataSource)
		{
			// Runs the SQL on the data source with this id and returns the rows as XML text from
			// DataSource.execSQLRetRecsAsXml.
			return DataSource.execSQLRetRecsAsXml(int.Parse(dataSource), sql);
		}

		public XmlDocument ExecSQLretScalarasDom(Stream stream)
		{
			// Wraps the scalar in a one-element document through GetDocScalar.
			return GetDocScalar(ExecSQLretScalar(stream));
		}

		public double ExecSQLretScalar(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			return ExecSQLretScalar(doc, true);
		}

		public double ExecSQLretScalar(XmlDocument doc, bool allowNull)
		{
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			if (ds == null)
				ds = string.Empty;
			// Source holds the SQL, and DataSource holds the id that DataSource.execFSQL receives.
			return ExecSQLretScalar(doc.DocumentElement.GetAttribute("Source"), ds, true);
		}

		public double ExecSQLretScalar(string sql, string dataSource, bool allowNull)
		{
			return DataSource.execFSQL(int.Parse(dataSource), sql, string.Empty);
		}

		public XmlDocument GetDocScalar(double val)
		{
			XmlDocument doc = new XmlDocument();
			doc.AppendChild(doc.CreateElement("Value"));
			// The result has the shape <Value Value="..."/>, with the double formatted in the
			// current culture.
			doc.DocumentElement.SetAttribute("Value", val.ToString());
			return doc;
		}


		public string FindMember(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			if (ds == null)
				ds = string.Empty;
			// The first child of the root must be an element. It supplies Cube and Level and is
			// passed whole to MDal.searchLevel. A comment there makes the cast throw, and a root
			// without children gives a null element.
			XmlElement ele = (XmlElement)doc.DocumentElement.FirstChild;
			return MDal.searchLevel(sessionKey, int.Parse(ds), ele.GetAttribute("Cube"), ele.GetAttribute("Level"), ele);
		}
		
		public string GetMemberChildren(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			string sCube = doc.DocumentElement.GetAttribute("Cube");
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			if (ds == null)
				ds =string.Empty;
			string uid = doc.DocumentElement.GetAttribute("UID");
			string memberId = doc.DocumentElement.GetAttribute("MemberId");
			// With hasAccessibility and a MemberId, the children are found by that numeric id in
			// DataBaseSchema. Otherwise MDal finds them by UID within Cube, and DataSource must
			// then be numeric.
			if (hasAccessibility && memberId != null && memberId != string.Empty)
			{
				XmlElement e = DataBaseSchema.getMemberChildren(sessionKey, int.Parse(memberId));
				return e.OuterXml;
			}
			else
				return MDal.getMemberChildren(sessionKey, int.Parse(ds), sCube, uid);
		}
		
		public string GetMemberParent(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			string sCube = doc.DocumentElement.GetAttribute("Cube");
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			if (ds == null)
				ds =string.Empty;
			string uid = doc.DocumentElement.GetAttribute("UID");
			string memberId = doc.DocumentElement.GetAttribute("MemberId");
			// Makes the same choice as GetMemberChildren, here for the member's parent.
			if (hasAccessibility && memberId != null && memberId != string.Empty)
			{
				XmlDocument parent = new XmlDocument();
				parent.Load(DataBaseSchema.getMemberParent(sessionKey, int.Parse(memberId)));
				return parent.InnerXml;
			}		
			else
				return MDal.getMemberParent(sessionKey, int.Parse(ds), sCube, uid);
		}
		
		public string GetMemberProps(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			string sCube = doc.DocumentElement.GetAttribute("Cube");
			string ds = doc.DocumentElement.GetAttribute("DataSource");
			if (ds == null)
				ds =string.Empty;
			string uid = doc.DocumentElement.GetAttribute("UID");
			string memberId = doc.DocumentElement.GetAttribute("MemberId");

			// Member properties always come from MDal by UID, whatever hasAccessibility is.
			return MDal.GetMemberProps(sessionKey, int.Parse(ds), sCube, uid);
		}
		

		public string ConvertXMDXLToMDX(Stream stream)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			XmlDocument retDoc = new XmlDocument();
			retDoc.AppendChild(retDoc.CreateElement("MDX"));
			using (MDal mDal = new MDal()) 
			{
				string mdx = mDal.convertXmdxl2Mdx(doc.InnerXml);
				// Setting InnerText escapes the MDX, so the answer is <MDX>...</MDX> with markup
				// characters written as entities.
				retDoc.DocumentElement.InnerText = mdx;
			}
			return retDoc.InnerXml;
		}
		
		public void ClearCache()
		{
		}

		public bool ValidateReport(XmlDocument docReport)
		{
			// Without hasAccessibility, every report passes.
			if(!hasAccessibility)
				return true;
			return DataBaseSchema.validate(sessionKey, docReport);
		} 

		public XmlDocument getDataSourceAccess(int ids, int ipr)
		{
			XmlDocument ret = new XmlDocument();
			// ipr is passed before ids in the DatabasePermissions call.
			ret.Load(DatabasePermissions.getCubeSchema(sessionKey, ipr, ids));
			return ret;
		}

		public XmlDocument getAccessMemberChildren(int ids, int ipr, int memberId)
		{
			XmlDocument ret = new XmlDocument();
			ret.LoadXml(DatabasePermissions.getMemberChildren(sessionKey, ipr, memberId).OuterXml);
			return ret;
		}

		public XmlDocument getAccessMemberParent(int ids, int ipr, int memberId)
		{
			XmlDocument ret = new XmlDocument();
			ret.Load(DatabasePermissions.getMemberParent(sessionKey, ipr, memberId));
			return ret;
		}

		public string saveDataSourceAccess(int ids, int ipr, Stream strm)
		{
			XmlDocument docTemplate = new XmlDocument();
			docTemplate.XmlResolver = null;
			// The template is parsed first, so XML that is not well formed fails before anything
			// is saved. Its OuterXml is what gets stored.
			docTemplate.Load(strm);
			DatabasePermissions.save(sessionKey, ipr, ids, docTemplate.OuterXml);
			// Every save returns the same fixed message; a failure comes out as an exception
			// instead.
			return string.Format("<Message Description='Saved Successfully' Number='1'/>");
		}

	}
}
