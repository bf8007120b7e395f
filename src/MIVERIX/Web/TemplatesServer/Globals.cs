/*
 * Exposes the reporting-services path, read once from the "ReportingServicesPath" app setting and
 * falling back to a built-in name when that setting is absent.
 */
using System;
using System.Configuration;

namespace MIVERIX.Web.TemplatesServer
{
	public class Globals
	{
		private static String m_ReportingServicesPath;
		
		static Globals()
		{
			if ( ConfigurationSettings.AppSettings["ReportingServicesPath"] != null)
			{
				m_ReportingServicesPath = ConfigurationSettings.AppSettings["ReportingServicesPath"];
			}
			else
			{
				m_ReportingServicesPath = "CyrefenReportCenter";
			}
		}

		public static String ReportingServicesPath
		{
			get
			{
				return m_ReportingServicesPath;
			}
		}
	}
}
