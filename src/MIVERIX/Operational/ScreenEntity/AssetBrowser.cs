/*
 * Lists the files in a folder as an XML string and builds backslash-separated resource folder
 * paths under a fixed root. Each file becomes a File element carrying its bare name and a URL made
 * by prefixing the caller's relative path.
 */
using System;
using System.IO;
using System.Xml;

namespace MIVERIX.Operational.ScreenEntity
{
	public class AssetBrowser
	{
		public AssetBrowser()
		{
		}
		public static string getFolderFiles(string path, string relPath)
		{
			// A missing folder yields an empty string, not an empty Root document.
			if (!Directory.Exists(path))
				return string.Empty;

			string[] files = Directory.GetFiles(path);

			StringWriter sw = null;
			XmlTextWriter xWriter = null;
			try
			{
				sw = new System.IO.StringWriter();

				xWriter = new XmlTextWriter (sw);

				xWriter.WriteStartElement("Root");

				foreach(string file in files)
				{
					xWriter.WriteStartElement("File");
					
					string name = Path.GetFileName(file);
					// relPath is joined without a separator, so it must end in one: "img/" +
					// "a.png" gives "img/a.png".
					xWriter.WriteAttributeString("URL", relPath + name);

					xWriter.WriteAttributeString("FN", name);

					xWriter.WriteEndElement();
				}
				
				xWriter.WriteEndElement();
				
				return sw.ToString();

			}
			catch(Exception ex)
			{
				throw ex;
			}
			finally
			{
				if (xWriter != null)
					xWriter.Close();
				if (sw != null)
					sw.Close();
			}

		}
		public static string getResourcesPath(string sEntityType, int entityId)
		{
			// For example ("Screen", 7) gives "\Resources\Screen\ent_7\".
			return getBasePath() + sEntityType + @"\ent_" + entityId.ToString() + @"\";
		}
	
		public static string getBasePath()
		{
			return @"\Resources\";
		}
	}
}
