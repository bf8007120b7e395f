using System;
using System.Web;
using System.Xml;
using MIVERIX.Operational.Authorisation;

namespace MIVERIX.Web
{
	/// <summary>
	/// Static helpers that localize legends and translate names and ids through a dictionary cached
	/// per language.
	/// </summary>
	public class MIVERIXDictionary
	{
		/// <summary>
		/// Value 2 is not used, so casting 2 to this type matches no case in getTranslateNode.
		/// </summary>
		public enum TranslateType{Presentations = 0, PresentationsData = 1, Data =3};

        private MIVERIXDictionary()
		{
		}

		/// <summary>
		/// LocalizeLegend
		/// from 
		/// 1) local file according chosen sLang
		/// 2) db if not found sLang, db user dictionary taken from "Special Users"
		/// Also appends to the legend, docuemnt nodes named "Fixed" containing translated node named "Label"
		/// </summary>
		/// <param name="legend"></param>
		/// <param name="sLang"></param>
		/// <returns>void</returns>
		public static void LocalizeLegend(XmlDocument legend, string sLang, Guid sessionKey) 
		{
			XmlDocument docLG = GetULanguage(sLang, sessionKey);

			LocalizeLegend(legend, docLG);
		}

		public static void LocalizeLegend(XmlDocument legend, XmlDocument docLG)
		{
			XmlNode node = legend.SelectSingleNode("*/Fixed");

			if(node == null)
				node = legend.DocumentElement.AppendChild(legend.CreateElement("Fixed"));

			// Import with deep set to false copies only the dictionary root element and its
			// attributes, not its child nodes.
			node.AppendChild(legend.ImportNode(docLG.DocumentElement, false));
		}

		/// <summary>
		/// TranslateCriteria
		/// sets sAtt either to "Name" or to "Caption"
		/// run through all the nodes in data having sAtt attribute and translate name into id
		/// into direction defined by isSave param.
		/// </summary>
		/// <param name="nodeDic"></param>
		/// <param name="nodeData"></param>
		/// <param name="isSave"></param>
		/// <returns>void</returns>
		public static void TranslateCriteria(XmlNode nodeDic, XmlElement nodeData, bool isSave)
		{
			XmlNodeList nodeDataList = nodeData.SelectNodes(".//*[@Name or @Caption]");
			
			foreach(XmlElement nodeSingleData in nodeDataList)
			{ 
				TranslateNodeAtt(nodeDic, nodeSingleData, "Name", isSave);
				TranslateNodeAtt(nodeDic, nodeSingleData, "Caption", isSave);
			}
		}

		public static XmlNode getTranslateNode(XmlDocument docDic, TranslateType tt)
		{
			string sName = "";

			// An undefined value leaves sName empty, and SelectSingleNode then throws on an empty
			// XPath.
			switch(tt)
			{
				case TranslateType.Presentations :sName = "Presentations";
					break;
				case TranslateType.PresentationsData : sName = "PresentationsData";
					break;
				case TranslateType.Data : sName = "Data";
					break;
			}
            return docDic.DocumentElement.SelectSingleNode(sName);
			
		}
		public static string getTranslateVal(XmlNode nodeDic, string sLabel, bool isSave)
		{
			// Double quotes are removed because the label is placed inside a double-quoted XPath
			// literal below.
			sLabel = sLabel.Replace("\"", "");

			XmlNode node;
			if(isSave)
			{
				// need to find @ID from Name
				node = nodeDic.SelectSingleNode(string.Format("*[@Name = \"{0}\"]/@Id", sLabel));
			}
			else
			{
				// need to find @Name from ID
				node = nodeDic.SelectSingleNode(string.Format("*[@Id = \"{0}\"]/@Name", sLabel));
			}

			// When no match is found the label, minus any quotes, is returned unchanged.
			if(node == null)
				return sLabel;

			return node.Value;
		}
		/// <summary>
		/// TranslateNodeAtt
		/// sAtt either "Name" or "Caption"
		/// in case id not found retruns the original
		/// </summary>
		/// <param name="nodeDic"></param>
		/// <param name="nodeData"></param>
		/// <param name="sAtt"></param>
		/// <param name="isSave"></param>
		/// <returns></returns>
		public static void TranslateNodeAtt(XmlNode nodeDic, XmlElement nodeData, string sAtt, bool isSave)
		{
			string sValue;

			sValue = nodeData.GetAttribute(sAtt);
			if(sValue == null || sValue == string.Empty)
				return;

			sValue = getTranslateVal(nodeDic, sValue, isSave);
			
			nodeData.SetAttribute(sAtt, sValue);
		}

		public static XmlDocument GetULanguage(string sLang, Guid sessionKey)
		{
			XmlDocument docLang = null;
   			// Both settings default to true when missing from web.config.
   			bool bCacheDictionary = MIVERIX.Web.Misc.GetBoolValueFromWebconfig("CacheDictionary", "true");
			try
			{
				string cacheKey = string.Format("Dictionary_{0}", sLang);

				if(bCacheDictionary)
					docLang = (XmlDocument)HttpRuntime.Cache.Get(cacheKey);

				if(docLang == null)
				{
	   				bool bDBDictionary = MIVERIX.Web.Misc.GetBoolValueFromWebconfig("DBDictionary", "true");    
	
					if(bDBDictionary)
					{
						// from db
						docLang = Account.getUserDictionary(sLang, sessionKey);
					}
					else 
					{
						// from file
						docLang = new XmlDocument();
						docLang.Load(AppDomain.CurrentDomain.BaseDirectory + "Localization\\Language\\L_" + sLang + ".xml");
					}
				}

				// The item is added again even when it was just read from the cache; Add leaves an
				// existing entry as it is, so the one-day expiry still counts from the first load.
				if(bCacheDictionary)
				{
					//Insert using cacheKey, always nonsliding.
						HttpRuntime.Cache.Add(cacheKey, docLang, null, DateTime.UtcNow.AddDays(1),
							System.Web.Caching.Cache.NoSlidingExpiration, System.Web.Caching.CacheItemPriority.Normal, null);
				}
				else
					HttpRuntime.Cache.Remove(cacheKey);
			}
	 		catch(Exception)
			{
				// from file
				docLang = new XmlDocument();
				docLang.Load(AppDomain.CurrentDomain.BaseDirectory + "Localization\\Language\\L_" + sLang + ".xml");
			}

			return docLang;
		}
	}
}
