/*
 * Upgrades a presentation document in place to the current presentation version, using the same
 * step loop as the other validators. Version 1 turns each Presentation element, at any depth, into
 * a Module under a new Structure element. It then replaces the root's content with that Structure
 * and records Version="1".
 */
using System;
using System.Xml;
using MIVERIX.SYVELIN.Analysis;
using MIVERIX.SYVELIN.Entities.Common;
using MIVERIX.SYVELIN.Entities.Document;
using MIVERIX.SYVELIN.Entities.Presentation;
using MIVERIX.SYVELIN.Entities.DataSource;
using MIVERIX.SYVELIN.Entities.DataSource.Cube.DSServices;
using MIVERIX.SYVELIN.Exceptions;
using MIVERIX.Operational.Authorisation;



namespace MIVERIX.Web
{
	public struct PresentationValidator
	{
		public static void Validate(XmlDocument docData)
		{
			int presVersion = UIVersions.getReportVersion(docData);
			try
			{
				for (; presVersion < UIVersions.PresentationVersion; presVersion++)
				{
					switch (presVersion)
					{
						case 0: genrate_V1(docData); break;
					}
				}
			}
			catch (Exception e) { }
		}

		public static void genrate_V1(XmlDocument docData)
		{
			XmlElement structureNode = (XmlElement)docData.DocumentElement.SelectSingleNode("Structure");
			// A document that already has a Structure only gets its Version set.
			if (structureNode == null)
			{
				structureNode = docData.CreateElement("Structure");
				structureNode.SetAttribute("Tabs", "Tabs");

				XmlElement moduleElemnt;
				XmlNodeList lst = docData.DocumentElement.SelectNodes(".//Presentation");
				int countPres = 0;
				foreach (XmlElement presElement in lst)
				{
					moduleElemnt = docData.CreateElement("Module");
					// Ids are numbered in document order from 1, so three presentations give
					// modules 1, 2 and 3.
					moduleElemnt.SetAttribute("Id", (++countPres).ToString());
					moduleElemnt.SetAttribute("Name", presElement.GetAttribute("Name"));
					moduleElemnt.SetAttribute("Type", presElement.GetAttribute("Type"));
					if (presElement.GetAttribute("Type") == "Link")
					{
						moduleElemnt.SetAttribute("URL", presElement.GetAttribute("URL"));
					}
					else
					{
						moduleElemnt.SetAttribute("ReportId", presElement.GetAttribute("Id"));
					}
					structureNode.AppendChild(moduleElemnt);
				}
				// This runs after every module is built, because it removes all child nodes of the
				// root, including the old Presentation elements. Root attributes are not children,
				// so they stay.
				while ((docData.DocumentElement.FirstChild != null))
				{
					docData.DocumentElement.RemoveChild(docData.DocumentElement.FirstChild);
				}

				docData.DocumentElement.AppendChild(structureNode);
			}
			docData.DocumentElement.SetAttribute("Version", "1");
		}
	}
}
