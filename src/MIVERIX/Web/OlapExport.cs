/*
 * Renders an OLAP export. The legend in the criteria XML is localized in place for the session
 * user's language. The olap_excel.xsl stylesheet under the application base directory then
 * transforms the criteria into the caller's stream, which is returned as given.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Xsl;
using MIVERIX.SYVELIN.Analysis;
using MIVERIX.SYVELIN.Entities.DataSource;
using MIVERIX.SYVELIN.Entities.DataSource.Cube.DSStructures;
using MIVERIX.Operational.Authorisation;

namespace MIVERIX.Web
{
	public struct OlapExport
	{
		public static Stream ExportOlapExcel(XmlDocument criteria, Stream output, MIVERIXSession _MySession)
		{
			UserInfo userInfo = MIVERIXSession.GetUserInfo(_MySession);

			string name = criteria.DocumentElement.GetAttribute("Name");
			if (name == string.Empty) name = "New Excel";
			Misc.LocalizeLegend(criteria, userInfo.Language, _MySession.SessionKey);
			XsltArgumentList args = new XsltArgumentList();
			XslTransform report_trans = new XslTransform();
			// The stylesheet is loaded again on every call.
			report_trans.Load(AppDomain.CurrentDomain.BaseDirectory+"MIVERIXAnalysis\\Export\\XSL\\olap_excel.xsl");
			report_trans.Transform(criteria.CreateNavigator(), args, output, null);
			return output;
		}
	}
}
