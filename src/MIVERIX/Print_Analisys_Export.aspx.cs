/*
 * Exports analysis reports to Excel, PDF and PowerPoint, or mails them as attachments or links,
 * from a criteria XmlDocument that Page_Load takes from the ASP.NET cache. The Key, Action and
 * Mode query values select the cache entry and the routine to run. Export methods stream the
 * result into the HTTP response, while Publish methods write a file under the Resources folder and
 * hand it to Publish for mailing. Charts are drawn by writing chart XML from cellset or dataset
 * nodes and rendering it to a bitmap stream, which goes into a PDF image paragraph or a PowerPoint
 * picture frame. Page_Load fills chartTemplates, colorArray and licenseFile before it dispatches,
 * and every generator depends on them.
 */
using System;
using System.Drawing;

namespace MIVERIX {
	using Misc = MIVERIX.Web.Misc;
	using MIVERIXSession = MIVERIX.Web.MIVERIXSession;
	using ChartParams = MIVERIX.Web.ChartParams;

	using System.IO;
	using System.Xml;
	using System.Xml.Xsl;
	using System.Web;
	using System.Web.UI;
	using System.Web.Caching;
	using System.Web.UI.WebControls;
	using System.Drawing.Imaging;
	using System.Net.Mail;

	using MIVERIX.SYVELIN.Analysis;
	using Aspose.Pdf;
	using Aspose.Pdf.Graphs;
	using Aspose.Slides;

	public class MIVERIXAnalysis_Print_Analisys_Export : System.Web.UI.Page {

		/// <summary>
		/// SMTP host handed to the SmtpClient in Publish; that method then takes the delivery
		/// method and pickup folder from the system.net mailSettings section.
		/// </summary>
		private string mailHostName="mailhost.example";

		/// <summary>
		/// Set by ValidateUser in Page_Load; its SessionKey is passed to AnalysisServer and to
		/// Misc.LocalizeLegend, and it is handed to the error writer.
		/// </summary>
		private MIVERIX.Web.MIVERIXSession _MySession;
		/// <summary>
		/// Supplies the Language used to localize chart legends before rendering.
		/// </summary>
		private MIVERIX.Operational.Authorisation.UserInfo userInfo ;
		/// <summary>
		/// Name of the cache entry holding the request's criteria; the finally block in Page_Load
		/// removes that entry even when export fails.
		/// </summary>
		private string cacheKey;
		/// <summary>
		/// ChartTemplates.xml, loaded once per request; getChartTemplate builds a ChartParams from
		/// it for each chart.
		/// </summary>
		private XmlDocument chartTemplates;
		/// <summary>
		/// Hex colour strings without a leading '#', taken from the chosen colour theme; chart code
		/// indexes it modulo its length, so it must hold at least one entry.
		/// </summary>
		private string[] colorArray;
		/// <summary>
		/// Mapped path of the license file, set at the start of Page_Load and reused by GetPfdObj
		/// and GetPowepointObj to license each new PDF or presentation object.
		/// </summary>
		private string licenseFile;

		protected System.Web.Profile.DefaultProfile Profile {
			// Typed view of the request's profile, cast from Context.Profile.
			get { return ((System.Web.Profile.DefaultProfile)(this.Context.Profile)); }
		}

		protected ASP.global_asax ApplicationInstance {
			// Typed view of the running application object, cast from Context.ApplicationInstance.
			get { return ((ASP.global_asax)(this.Context.ApplicationInstance)); }
		}

		protected void Page_Load(object sender, System.EventArgs e) {

			// A single try covers the whole request so that any failure is written back as XML by
			// Misc.ShowErrorAsXml, and the finally step always drops the cache entry.
			try {
				// Validates the caller first; everything below uses the returned session and its
				// user info.
				_MySession=MIVERIXSession.ValidateUser(Response,Request);
				userInfo = MIVERIXSession.GetUserInfo(_MySession);
				// License errors are swallowed, so a missing or invalid file does not stop the
				// export.
				try {
					licenseFile=MapPath("Aspose.Custom.lic") ;
					Aspose.Chart.License license3=new Aspose.Chart.License() ;
					license3.SetLicense(licenseFile) ;
				}
				catch(Exception) {
				}
				// If no cache entry exists under this key, criteria is null and the lookup of
				// Publish on the next line throws, which the outer catch reports as XML.
				cacheKey = Request.QueryString["Key"];
				string action = Request.QueryString["Action"];
				string mode = Request.QueryString["Mode"];
				XmlDocument criteria = (XmlDocument) Cache.Get(cacheKey); 
				// The presence of a Publish element decides, for each mode below, between mailing
				// a file (Publish*) and streaming a download (Export*).
				XmlElement xPublish = (XmlElement) criteria.DocumentElement.SelectSingleNode("Publish");
				chartTemplates = new XmlDocument();
				chartTemplates.Load(Server.MapPath("../Assets/ChartTemplates.xml"));

				// load color templates
				XmlDocument colorDoc = new XmlDocument();
				colorDoc.Load(Server.MapPath("../Assets/ColorThemes.xml"));
				// GetAttribute returns an empty string for a missing attribute, so a criteria
				// document without ColorTheme falls back to theme Id "1".
				string colorTheme = criteria.DocumentElement.GetAttribute("ColorTheme");
				if (colorTheme==null || colorTheme == string.Empty) {
					colorTheme = "1";
				}
				// Selects the child of ColorThemes whose Id matches; if none matches,
				// colorThemeNode is null and reading InnerText throws.
				XmlNode colorThemeNode = colorDoc.SelectSingleNode("ColorThemes/*[@Id = \""+colorTheme+"\"]");
				colorTheme = colorThemeNode.InnerText;
				// The theme text is a comma-separated list, so "X,Y,Z" gives three entries and
				// charts cycle through them.
				colorArray = Misc.SplitByString(colorTheme,",");

				string sName;
				// An Action or Mode value that no case matches does nothing and leaves the
				// response empty.
				switch(action) {
					case "Olap":
						// ReportName names the downloaded or mailed file and titles the slides; a
						// default is used when it is empty.
						sName = criteria.DocumentElement.GetAttribute("ReportName");
						if (sName==string.Empty) {
							sName = "Cyrefen Olap";
						}
						switch(mode) {
							case "Link":
								// Link mode passes xPublish without a null check, so the criteria
								// must contain a Publish element or getMailMessage throws.
								MailLink(xPublish,criteria.DocumentElement.GetAttribute("Link"));
								break;
							case "Excel":
								if (xPublish != null) {
									PublishOlapExcel(xPublish, criteria, sName);
								}
								else {
									ExportOlapExcel(criteria, sName);
								}
								break;
							case "Pdf":
								if (xPublish != null) {
									PublishOlapPdf(xPublish, criteria,sName);
								}
								else {
									ExportOlapPdf(criteria, sName);
								}
								break;
							case "PowerPoint":
								if (xPublish != null) {
									PublishOlapPowerPoint(xPublish, criteria,sName);
								}
								else {
									ExportOlapPowerPoint(criteria, sName);
								}
								break;
						}
						break;				
					// For OlapMDX the export path uses ExportOlapExcelMDX, which runs no query and
					// transforms the criteria as it stands; the publish path still uses
					// PublishOlapExcel, which does run the query.
					case "OlapMDX":
						sName = criteria.DocumentElement.GetAttribute("ReportName");
						if (sName==string.Empty) {
							sName = "Cyrefen Olap";
						}
						switch(mode) {
							case "Excel":
								if (xPublish != null) {
									PublishOlapExcel(xPublish, criteria, sName);
								}
								else {
									ExportOlapExcelMDX(criteria, sName);
								}
								break;
						}
						break;				
					case "Dashboard":
						sName = criteria.DocumentElement.GetAttribute("ReportName");
						if (sName==string.Empty) {
							sName = "Cyrefen Dashboard";
						}
						switch(mode) {
							case "Link":
								MailLink(xPublish,criteria.DocumentElement.GetAttribute("Link"));
								break;
							case "Pdf":
								if (xPublish != null) {
									PublishDashboardPDF(xPublish, criteria,sName);
								}
								else {
									ExportDashboardPDF(criteria, sName);
								}
								break;
							case "PowerPoint":
								if (xPublish != null) {
									PublishDashboardPowerpoint(xPublish, criteria,sName);
								}
								else {
									ExportDashboardPowerpoint(criteria, sName);
								}
								break;
						}
						break;
					// Presentation actions support only the Link mode; any other mode produces no
					// output.
					case "Presentation":
						sName = criteria.DocumentElement.GetAttribute("ReportName");
						if (sName==string.Empty) {
							sName = "Cyrefen Dashboard";
						}
						switch(mode) {
							case "Link":
								MailLink(xPublish,criteria.DocumentElement.GetAttribute("Link"));
								break;
						}
						break;
					case "DataSetPDF":
						// Dataset actions take the file name from the Name attribute with no
						// default, so an empty Name yields a bare extension as the file name.
						sName = criteria.DocumentElement.GetAttribute("Name");
						GenerateDatasetPdf(criteria, sName);
						break;
					case "DataSetPP":
						sName = criteria.DocumentElement.GetAttribute("Name");
						GenerateDatasetPowerPoint(criteria, sName);
						break;
					case "DrillThroughExcel":
						// Drill-through data is always exported under a fixed name and never
						// mailed.
						GenerateDataSetExcel(criteria, "Cyrefen Drill Through");
						break;
				}
			}
			catch(Exception ex) {
				// The content type is set to XML before the error is written, so the client gets
				// an XML error document, not a broken file.
				Response.ContentType = "text/xml";
				Misc.ShowErrorAsXml(Response,ex,_MySession);
			}
			finally {
				// Runs on success and on failure, so a retry needs a fresh cache entry.
				Cache.Remove(cacheKey);
			}
		}

		private void MailLink(XmlElement xPublish, string link) {
			// Sends the mail with the link in its body and no attachment.
			MailMessage mm = getMailMessage(xPublish,link);
			Publish(xPublish,mm);
		}

		private MailMessage getMailMessage(XmlElement xPublish, string link) {
			// Each child of Recipients becomes one To address, built from its Email and Name
			// attributes.
			XmlNodeList nRecipient=xPublish.SelectNodes("Recipients/*");
			MailAddressCollection colRecipients=new MailAddressCollection();
			MailMessage mm=new MailMessage();
			// Subject, Body and BodyFormat all come from attributes of the Publish element;
			// missing ones become empty strings.
			mm.Subject=xPublish.GetAttribute("Subject");
			mm.From=new System.Net.Mail.MailAddress("server@mail.example" ,"Cyrefen") ;
			// build recipients
			foreach(XmlElement xRecipient in nRecipient) {
				// The MailAddress constructor throws for an empty or malformed Email, which aborts
				// the whole publish through Page_Load's catch.
				mm.To.Add(new System.Net.Mail.MailAddress(xRecipient.GetAttribute("Email"),xRecipient.GetAttribute("Name"))) ;	
			}
			// Only the exact value "HTML" switches to an HTML body; anything else gives plain
			// text.
			if (xPublish.GetAttribute("BodyFormat")=="HTML") {
				mm.IsBodyHtml=true;
			}
			string sBody=xPublish.GetAttribute("Body");
			// The attachment publishers pass null, and turning it into an empty string makes both
			// branches below take the no-link form.
			if (link==null) {
				link = "";
			}
			if (mm.IsBodyHtml) {
				// In HTML form the body text is inserted as is into a paragraph, followed by an
				// anchor to the link when there is one.
				if (link != null && link != string.Empty){ mm.Body = string.Format("<HTML><HEAD></HEAD><BODY><P>{0}<P><A href=\"{1}\">Link To Report</A></P></BODY></HTML>",sBody,link); }
				else { mm.Body = string.Format("<HTML><HEAD></HEAD><BODY><P>{0}</P></BODY></HTML>",sBody); }
			}
			else {
				// In plain-text form the link is appended after the body, padded by three newlines
				// on each side.
				mm.Body = sBody;
				if (link != null && link != string.Empty) {
					mm.Body = mm.Body + "\n\n\n" + link + "\n\n\n";
				}
			}
			return mm ;
		}

		private void Publish(XmlElement xPublish, MailMessage mm) {
			// With OpenLocal set to "1" nothing is sent and nothing is written to the response;
			// the attachment file has already been saved by the caller.
			if (xPublish.GetAttribute("OpenLocal")=="1") {
				return;
			}
			SmtpClient client=new SmtpClient(mailHostName) ;
			// The smtp configuration section supplies the delivery method and pickup folder, so
			// with pickup delivery the message goes to disk, not to the host.
			System.Net.Configuration.SmtpSection smtp=(System.Net.Configuration.SmtpSection)System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp");
			client.DeliveryMethod=smtp.DeliveryMethod;
			client.PickupDirectoryLocation=smtp.SpecifiedPickupDirectory.PickupDirectoryLocation;
			client.Send(mm);

			// Clearing first discards anything already buffered, so this message is the only body
			// the client receives after a publish.
			Response.Clear();
			Response.Write("Email was queued to disk");
		}

		#region Dashboard
		/*		Dashboard Methods	*/
		public void PublishDashboardPDF(XmlElement xPublish, XmlDocument criteria, string sName) {
			// The file is written to disk first because System.Net.Mail.Attachment is built from a
			// file path here.
			Pdf pdf = GenerateDashboardPDF(criteria,sName);
			string filePath = getResourceFilePath(sName, ".pdf");
			// FileMode.Create overwrites an earlier file with the same report name; the stream is
			// closed before the Attachment opens the file.
			FileStream fs = new FileStream(filePath,FileMode.Create,FileAccess.Write);

			pdf.Save(fs);
			fs.Close();
			MailMessage mm = getMailMessage(xPublish,null);
			System.Net.Mail.Attachment a = new System.Net.Mail.Attachment(filePath);
			mm.Attachments.Add(a);
			Publish(xPublish,mm);
		}

		public void ExportDashboardPDF(XmlDocument criteria, string sName) {
			// Builds the same document as the publish path but streams it to the browser through
			// SavePDFObj.
			Pdf pdf = GenerateDashboardPDF(criteria,sName);
			SavePDFObj(pdf,sName);
		}

		/// <summary>
		/// Localizes legends, binds the criteria to the dashboard XSL layout, then fills in a chart
		/// image for each item flagged for printing. The layout has to define a section
		/// "Chart_&lt;Id&gt;" holding an image paragraph "ChartImage_&lt;Id&gt;" for each item;
		/// GeneratePDF*Chart silently skips items without them.
		/// </summary>
		public Pdf GenerateDashboardPDF(XmlDocument criteria, string sName){
			// Localize the Legend of the chart
			Misc.LocalizeLegend(criteria, userInfo.Language, _MySession.SessionKey);

			Pdf pdf =  GetPfdObj();
			pdf.BindXML(criteria,Server.MapPath("XSL/Pdf_Dashboard.xsl"));

			// Only items whose PrintChart attribute equals 1 get a chart; other items appear only
			// through what the XSL renders.
			XmlNodeList charts = criteria.SelectNodes("*/DashboardItems/*[@PrintChart = 1]");

			foreach (XmlElement chart in charts) {
				// chart ds id
				string sDsID = chart.GetAttribute("DataSourceId");
				// A Matrix item reads the Cellset cached for its DataSourceId; a Set item reads
				// its own Columns and the cached Rows. Items of any other type get no chart.
				switch (chart.GetAttribute("Type")) {
					case "Matrix":
						// The data source id is built into the XPath as text, so an id holding a
						// double quote would break the expression.
						XmlNode xCellset = criteria.SelectSingleNode("*/DataCache/*[@Id = \""+sDsID+"\"]/Cellset");
						XmlNode xChartParams = chart.SelectSingleNode("ChartParams");
						((XmlElement)xChartParams).SetAttribute("ChartTemplate",chart.GetAttribute("ChartTemplate"));
						this.GeneratePDFOlapChart(pdf, xCellset, xChartParams, chart.GetAttribute("Id"));	
						break;
					case "Set":
						XmlNode xCols = chart.SelectSingleNode("Columns");
						XmlNode xRows = criteria.SelectSingleNode("*/DataCache/*[@Id = \""+sDsID+"\"]/*/Rows");
						xChartParams = chart.SelectSingleNode("ChartParams");
						((XmlElement)xChartParams).SetAttribute("ChartTemplate",chart.GetAttribute("ChartTemplate"));
						this.GeneratePDFDatasetChart(pdf, xCols,xRows, xChartParams,chart.GetAttribute("Id"));	
						break;
				}
			}
			return pdf;
		}

		public void PublishDashboardPowerpoint(XmlElement xPublish, XmlDocument criteria, string sName) {
			// Builds the deck, then drops the slide at index 0, the same step SavePowepointObj
			// takes on the download path.
			Presentation pres = GenerateDashboardPowerpoint(criteria, sName);
			pres.Slides.RemoveAt(0);
			// The ".ppt" file goes through getResourceFilePath, which throws if sName would leave
			// the Resources folder.
			string filePath = getResourceFilePath(sName, ".ppt");
			FileStream fs = new FileStream(filePath,FileMode.Create,FileAccess.Write);
			
			pres.Write(fs);
			fs.Close();
			MailMessage mm = getMailMessage(xPublish,null);
			System.Net.Mail.Attachment a = new System.Net.Mail.Attachment(filePath);
			mm.Attachments.Add(a);
			Publish(xPublish,mm);
		}

		public void ExportDashboardPowerpoint(XmlDocument criteria, string sName) {
			// The leading slide is removed inside SavePowepointObj on this path.
			Presentation pres = GenerateDashboardPowerpoint(criteria, sName);
			SavePowepointObj(pres,sName);
		}

		/// <summary>
		/// Adds slides for every dashboard item in document order: a chart slide when PrintChart is
		/// "1", then a grid slide when PrintGrid is "1". An item with neither flag adds no slide.
		/// </summary>
		public Presentation GenerateDashboardPowerpoint(XmlDocument criteria, string sName) {
			// Localize the Legend of the chart
			Misc.LocalizeLegend(criteria, userInfo.Language, _MySession.SessionKey);

			Presentation pres = GetPowepointObj();

			XmlNodeList dItems = criteria.SelectNodes("*/DashboardItems/*");
			// Counts dashboard items; the value is passed to the slide builders as their id
			// argument.
			int i = 0;
			foreach (XmlElement dItem in dItems) {
				// new slide
				i++;
				string sDsID = dItem.GetAttribute("DataSourceId");
				switch (dItem.GetAttribute("Type")) {
					case "Matrix":
						XmlNode xCells = criteria.SelectSingleNode("*/DataCache/*[@Id = \""+sDsID+"\"]/Cellset");
						// A Matrix grid needs its data source's Criteria, since the number of axis
						// dimensions there sets the count of header rows and columns.
						XmlNode xCriteria = criteria.SelectSingleNode("*/DashboardDataSources/*[@Id = \""+sDsID+"\"]/Criteria");
						// Print chart
						if (dItem.GetAttribute("PrintChart") == "1") {
							XmlElement xChartParams = (XmlElement)dItem.SelectSingleNode("ChartParams");
							xChartParams.SetAttribute("ChartTemplate",dItem.GetAttribute("ChartTemplate"));
							// Charts for slides are rendered at 1400 by 1050, which also makes
							// generateChartAreas pick the larger 17pt font.
							Bitmap bmp = GenerateOlapChartretBmp(xCells, xChartParams,1400,1050);
							this.GeneratePowerPointChartSlide(pres,i,dItem.GetAttribute("Name"), bmp);
						}
						// Print grid
						if (dItem.GetAttribute("PrintGrid") == "1") {
							this.GeneratePowerPointOlapTableSlide(pres,i,dItem.GetAttribute("Name"), xCriteria, xCells);
						}
						break;
					case "Set":
						XmlNode xCols = dItem.SelectSingleNode("Columns");
						// Set items read rows from the DataCache entry for their data source; the
						// Columns come from the item itself.
						XmlNode xRows = criteria.SelectSingleNode("*/DataCache/*[@Id = \""+sDsID+"\"]/*/Rows");
						// Print chart
						if (dItem.GetAttribute("PrintChart") == "1") {
							XmlElement xChartParams = (XmlElement)dItem.SelectSingleNode("ChartParams");
							xChartParams.SetAttribute("ChartTemplate",dItem.GetAttribute("ChartTemplate"));
							Bitmap bmp = GenerateDatasetChartretBmp(xCols, xRows, xChartParams, 1400,1050);
							this.GeneratePowerPointChartSlide(pres,1,dItem.GetAttribute("Name"), bmp);
						}
						// Print grid
						if (dItem.GetAttribute("PrintGrid") == "1") {
							this.GeneratePowerPointDSTableSlide(pres,1,dItem.GetAttribute("Name"), xCols, xRows);
						}
						break;
				}
			}
			return pres;
		}
		#endregion

		#region DataSetPrint
		/*		Dataset Prints	*/
		public void GenerateDatasetPdf(XmlDocument criteria, string sName) {
			// Localize the Legend of the chart
			Misc.LocalizeLegend(criteria, userInfo.Language, _MySession.SessionKey);
			// Binds the criteria to the dataset XSL layout; the chart slot must be named "Chart_1"
			// with image "ChartImage_1", since the uid passed below is "1".
			Pdf pdf =  GetPfdObj();
			pdf.BindXML(criteria,Server.MapPath("XSL/Pdf_Dataset.xsl"));

			// Columns, Rows and ChartParams are expected as direct children of the criteria root;
			// a missing ChartParams makes the cast on the next line throw.
			XmlNode xCols = criteria.SelectSingleNode("*/Columns");
			XmlNode xRows = criteria.SelectSingleNode("*/Rows");
			XmlNode xChartParams = criteria.SelectSingleNode("*/ChartParams");
			((XmlElement)xChartParams).SetAttribute("ChartTemplate",criteria.DocumentElement.GetAttribute("ChartTemplate"));
			this.GeneratePDFDatasetChart(pdf, xCols, xRows, xChartParams,"1");

			// Streams the finished PDF to the browser and ends the response.
			this.SavePDFObj(pdf,sName); 
		}

		/// <summary>
		/// Builds a deck of an optional chart slide and an always-present table slide for one
		/// dataset, then streams it.
		/// </summary>
		public void GenerateDatasetPowerPoint(XmlDocument criteria, string sName) {
			// Localize the Legend of the chart
			Misc.LocalizeLegend(criteria, userInfo.Language, _MySession.SessionKey);
			Pdf pdf =  GetPfdObj();
			pdf.BindXML(criteria,Server.MapPath("XSL/Pdf_Dataset.xsl"));

			XmlNode xCols = criteria.SelectSingleNode("*/Columns");
			XmlNode xRows = criteria.SelectSingleNode("*/Rows");
			Presentation pres = GetPowepointObj();

			// Any non-empty EnableCharting value, including "0", turns the chart slide on.
			if (criteria.DocumentElement.GetAttribute("EnableCharting") != string.Empty) {
				XmlElement xChartParams = (XmlElement)criteria.SelectSingleNode("*/ChartParams");
				xChartParams.SetAttribute("ChartTemplate",criteria.DocumentElement.GetAttribute("ChartTemplate"));
				System.Drawing.Bitmap bmp = this.GenerateDatasetChartretBmp(xCols, xRows, xChartParams,1400,1050);
				this.GeneratePowerPointChartSlide(pres,1,sName,bmp);
			}
		
			// The table slide is added whether or not a chart slide was added.
			this.GeneratePowerPointDSTableSlide(pres, 1, sName, xCols, xRows);
		
			this.SavePowepointObj(pres,sName);
		}

		/// <summary>
		/// PowerPoint printing of a Dataset table
		/// </summary>
		/// <param name="pres">Presentation Object</param>
		/// <param name="id">id of the current slide</param>
		/// <param name="sName">Name of the Dataset</param>
		/// <param name="Cols">Columns of the Dataset</param>
		/// <param name="Rows">Rows of the Dataset</param>
		private void GeneratePowerPointDSTableSlide(Presentation pres, int id, string sName, XmlNode Cols, XmlNode Rows) {
			// Generate Dataset Table Table
			XmlNodeList colFields = Cols.SelectNodes("*[not(@Hidden = 1)]");
			// Columns and rows whose Hidden attribute equals 1 are left out of the table.
			XmlNodeList rowFields = Rows.SelectNodes("*[not(@Hidden = 1)]");
			// Add new slide
			Slide sl = pres.AddEmptySlide();
			this.generatePowerPointSlideTitle(sl,sName);
			// The table gets one column per visible column and one header row plus one row per
			// visible data row.
			Aspose.Slides.Table tbl = sl.Shapes.AddTable(600,400,4700,3600,colFields.Count,rowFields.Count+1, 1, System.Drawing.Color.Black);
			
			string fld, val;
			int iRow = 0, iCol = 0;
			// Row height is 3000 divided among the rows and capped at 20: 50 rows give 60, so 20;
			// 200 rows give 15. Max keeps an empty row set from dividing by zero.
			int rowHeight = 3000/System.Math.Max(rowFields.Count,1);
			rowHeight = System.Math.Min(rowHeight,20);
			tbl.SetRowHeight(0,rowHeight);
			foreach(XmlElement colNode in colFields) {
				// The header row is row 0; it shows each column's Name, not its FieldName.
				Aspose.Slides.Cell cell = tbl.GetCell(iCol,iRow);
				this.generatePowerPointCellHeader(cell,colNode.GetAttribute("Name"), 1,1);
				iCol++;
			}
			foreach(XmlElement rNode in rowFields) {
				iRow++;
				iCol = 0;
				tbl.SetRowHeight(iRow,rowHeight);
				foreach(XmlElement colNode in colFields) {
					// A failing cell is swallowed so the rest of the table still renders.
					try {
						Aspose.Slides.Cell cell = tbl.GetCell(iCol,iRow);
						fld = colNode.GetAttribute("FieldName");
						// Each row stores its values as attributes named by the column's
						// FieldName; a missing attribute gives an empty cell.
						val = rNode.GetAttribute(fld);
						this.generatePowerPointCellValue(cell,val);
						iCol++;
					}
					catch(Exception) {}
				}
			}
		}
		#endregion

		#region OlapPrints
		/*		Olap Printing Implementation	*/
		public void PublishOlapExcel(XmlElement xPublish, XmlDocument criteria, string sName) {
			// Localize the Legend of the chart
			Misc.LocalizeLegend(criteria, userInfo.Language, _MySession.SessionKey);

			// Runs the OLAP query, appends the result to the criteria, and transforms the combined
			// document into an .xls file that is then mailed.
			AnalysisServer olap = new AnalysisServer(_MySession.SessionKey);
		
			// execute criteria
			XmlDocument rawData=new XmlDocument();
			XmlNode xCriteria = criteria.DocumentElement.SelectSingleNode("xmlCriteria");
			string sDataSourceId = criteria.DocumentElement.GetAttribute("DataSourceId");
			// ExecCriteria returns XML text; LoadXml throws if it is not well formed, which aborts
			// the export.
			rawData.LoadXml(olap.ExecCriteria(
				xCriteria.OuterXml,
				sDataSourceId)
				); 
			// The result root is imported and appended under the criteria root, so the XSL sees
			// the request and its data in one document; this changes the cached criteria object in
			// place.
			criteria.DocumentElement.AppendChild(
				criteria.ImportNode(rawData.DocumentElement,true));

			XsltArgumentList xslArgs = new XsltArgumentList();	
			XslTransform xslt = new XslTransform();
			xslt.Load(Server.MapPath("XSL/Excel_Olap.xsl"));
			// generate transaformation into a file
			string filePath = getResourceFilePath(sName, ".xls");
			FileStream fs = new FileStream(filePath,FileMode.Create,FileAccess.Write);

			// The transform writes into the file stream, which is closed before the Attachment
			// opens the file.
			xslt.Transform(
				criteria.CreateNavigator(), 
				xslArgs, 
				fs,
				null );
			fs.Close();
			MailMessage mm = getMailMessage(xPublish,null);
			System.Net.Mail.Attachment a = new System.Net.Mail.Attachment(filePath);
			mm.Attachments.Add(a);
			Publish(xPublish,mm);
		}

		/// <summary>
		/// Same query and transform as PublishOlapExcel, but the output goes straight into the HTTP
		/// response as a download.
		/// </summary>
		public void ExportOlapExcel(XmlDocument criteria, string sName) {
			// Localize the Legend of the chart
			Misc.LocalizeLegend(criteria, userInfo.Language, _MySession.SessionKey);

			AnalysisServer olap = new AnalysisServer(_MySession.SessionKey);
		
			// execute criteria
			XmlDocument rawData=new XmlDocument();
			XmlNode xCriteria = criteria.DocumentElement.SelectSingleNode("xmlCriteria");
			string sDataSourceId = criteria.DocumentElement.GetAttribute("DataSourceId");
			rawData.LoadXml(olap.ExecCriteria(
				xCriteria.OuterXml,
				sDataSourceId)
				); 
			criteria.DocumentElement.AppendChild(
				criteria.ImportNode(rawData.DocumentElement,true));

			XsltArgumentList xslArgs = new XsltArgumentList();	
			XslTransform xslt = new XslTransform();
			xslt.Load(Server.MapPath("XSL/Excel_Olap.xsl"));
			// generate transaformation directly to Response object
			xslt.Transform(
				criteria.CreateNavigator(), 
				xslArgs, 
				Response.OutputStream,
				null);
			Response.ContentType = "application/vnd.ms-excel";
			// The file name is sName quoted in the Content-Disposition header.
			Response.AddHeader("Content-Disposition", "attachment; filename=\""+sName+".xls\"");
		}

		// MDX
		public void ExportOlapExcelMDX(XmlDocument criteria, string sName) {
			// Localize the Legend of the chart
			Misc.LocalizeLegend(criteria, userInfo.Language, _MySession.SessionKey);

			AnalysisServer olap = new AnalysisServer(_MySession.SessionKey);

			XsltArgumentList xslArgs = new XsltArgumentList();	
			XslTransform xslt = new XslTransform();
			xslt.Load(Server.MapPath("XSL/Excel_Olap.xsl"));
			// generate transaformation directly to Response object
			xslt.Transform(
				criteria.CreateNavigator(), 
				xslArgs, 
				Response.OutputStream,
				null);
			Response.ContentType = "application/vnd.ms-excel";
			Response.AddHeader("Content-Disposition", "attachment; filename=\""+sName+".xls\"");
		}

		public void PublishOlapPdf(XmlElement xPublish, XmlDocument criteria, string sName) {
			// Builds the OLAP PDF once, saves it under the Resources folder and mails it as an
			// attachment.
			Pdf pdf = GenerateOlapPdf(criteria,sName);
			string filePath = getResourceFilePath(sName, ".pdf");
			FileStream fs = new FileStream(filePath,FileMode.Create,FileAccess.Write);

			pdf.Save(fs);
			fs.Close();
			MailMessage mm = getMailMessage(xPublish,null);
			System.Net.Mail.Attachment a = new System.Net.Mail.Attachment(filePath);
			mm.Attachments.Add(a);
			Publish(xPublish,mm);
		}

		public void ExportOlapPdf(XmlDocument criteria, string sName) {
			// Streams the same PDF to the browser instead of mailing it.
			Pdf pdf = GenerateOlapPdf(criteria,sName);
			SavePDFObj(pdf,sName);
		}

		public Pdf GenerateOlapPdf(XmlDocument criteria, string sName) {
			// Localize the Legend of the chart
			Misc.LocalizeLegend(criteria, userInfo.Language, _MySession.SessionKey);
			AnalysisServer olap = new AnalysisServer(_MySession.SessionKey);
		
			// execute criteria
			XmlDocument rawData=new XmlDocument();
			XmlNode xCriteria = criteria.DocumentElement.SelectSingleNode("xmlCriteria");
			 string sDataSourceId = criteria.DocumentElement.GetAttribute("DataSourceId");
			rawData.LoadXml(olap.ExecCriteria(
				xCriteria.OuterXml,
				sDataSourceId)
				); 
			criteria.DocumentElement.AppendChild(
				criteria.ImportNode(rawData.DocumentElement,true));

			Pdf pdf =  GetPfdObj();
			pdf.BindXML(criteria,Server.MapPath("XSL/Pdf_Olap.xsl"));
			
			XmlNode xCellSet = criteria.SelectSingleNode("*/Cellset");
			XmlNode xChartParams = criteria.SelectSingleNode("*/ChartParams");
			this.GeneratePDFOlapChart(pdf,xCellSet,xChartParams,"1");

			return pdf;
		}
		
		public void PublishOlapPowerPoint(XmlElement xPublish, XmlDocument criteria, string sName) {
			// The slide at index 0 is dropped before the deck is written to disk.
			Presentation pres = GenerateOlapPowerPoint(criteria, sName);
			pres.Slides.RemoveAt(0);
			string filePath = getResourceFilePath(sName, ".ppt");
			FileStream fs = new FileStream(filePath,FileMode.Create,FileAccess.Write);
			pres.Write(fs);
			fs.Close();
			MailMessage mm = getMailMessage(xPublish,null);
			System.Net.Mail.Attachment a = new System.Net.Mail.Attachment(filePath);
			mm.Attachments.Add(a);
			Publish(xPublish,mm);
		}

		public void ExportOlapPowerPoint(XmlDocument criteria, string sName) {
			// SavePowepointObj drops the leading slide and streams the deck.
			Presentation pres = GenerateOlapPowerPoint(criteria, sName);
			SavePowepointObj(pres,sName);
		}

		/// <summary>
		/// Runs the query like GenerateOlapPdf, then always adds a chart slide and a table slide.
		/// The criteria root is passed as the axis criteria, so it must hold the xAxis and yAxis
		/// Dimension lists.
		/// </summary>
		public Presentation GenerateOlapPowerPoint(XmlDocument criteria, string sName) {
			// Localize the Legend of the chart
			Misc.LocalizeLegend(criteria, userInfo.Language, _MySession.SessionKey);
			AnalysisServer olap = new AnalysisServer(_MySession.SessionKey);
		
			// execute criteria
			XmlDocument rawData=new XmlDocument();
			XmlNode xCriteria = criteria.DocumentElement.SelectSingleNode("xmlCriteria");
			string sDataSourceId = criteria.DocumentElement.GetAttribute("DataSourceId");
			rawData.LoadXml(olap.ExecCriteria(
				xCriteria.OuterXml,
				sDataSourceId)
				); 
			criteria.DocumentElement.AppendChild(
				criteria.ImportNode(rawData.DocumentElement,true));

			XmlNode xCellSet = criteria.SelectSingleNode("*/Cellset");
			XmlNode xChartParams = criteria.SelectSingleNode("*/ChartParams");

			Presentation pres = GetPowepointObj();
				Bitmap bmp = this.GenerateOlapChartretBmp(xCellSet,(XmlElement)xChartParams,1400,1050);
				this.GeneratePowerPointChartSlide(pres,1,sName,bmp);
	
			this.GeneratePowerPointOlapTableSlide(pres,1,sName,criteria.DocumentElement, xCellSet);
			
			return pres;
		}

		/// <summary>
		/// PowerPoint printing of an Olap table
		/// </summary>
		/// <param name="pres">Presentation Object</param>
		/// <param name="id">id of the current slide</param>
		/// <param name="sName">Name of the Olap table</param>
		/// <param name="xCellSet">XmlNode of the Cell Set </param>
		private void GeneratePowerPointOlapTableSlide(Presentation pres, int id, string sName, 
			XmlNode xCriteria, XmlNode xCellSet) {
			// Generate Olap Table
			XmlNode xAxis = xCellSet.SelectSingleNode("xAxis");
			// Both axes are flattened in place before headers are counted, which changes the
			// shared cellset for later readers.
			XmlNode yAxis = xCellSet.SelectSingleNode("yAxis");
			// Member elements nested directly inside another Member are moved up into the
			// enclosing Set, so the queries below see them as separate headers.
			flattenCellSetAxis(xAxis.SelectSingleNode("Set"));
			flattenCellSetAxis(yAxis.SelectSingleNode("Set"));

			// Data columns are the x-axis leaf members, those with no Set child; data rows are the
			// y-axis members that carry Cell children.
			XmlNodeList colHeaders = xAxis.SelectNodes(".//Member[not(Set)]");
			XmlNodeList rowValues = yAxis.SelectNodes(".//Member[Cell]");
			XmlNodeList xyCaptions;
			// One header row per x-axis dimension and one header column per y-axis dimension; with
			// 2 x dimensions, 1 y dimension, 6 leaf columns and 4 data rows the table is 7 columns
			// by 6 rows.
			int iMaxRowSpan = xCriteria.SelectNodes("xAxis/Dimension").Count;
			int iMaxColSpan = xCriteria.SelectNodes("yAxis/Dimension").Count;
			// Add new slide
			Slide sl = pres.AddEmptySlide();
			this.generatePowerPointSlideTitle(sl,sName);
			Aspose.Slides.Table tbl = sl.Shapes.AddTable(200,400,5300,3600,colHeaders.Count+iMaxColSpan,rowValues.Count+iMaxRowSpan, 1, System.Drawing.Color.Black);
			Aspose.Slides.Cell cell, nCell;
			int iRow = 0;
			int iCol = iMaxColSpan;
			int span;
			// Same height rule as the dataset table, but based on the number of data rows.
			int rowHeight = 3000/System.Math.Max(rowValues.Count,1);
			rowHeight = System.Math.Min(rowHeight,20);
			string sPath = "";
			// Each pass goes one level deeper on the x axis, with the path growing from
			// "Set/Member" to "Set/Member/Set/Member", and fills that header row starting right of
			// the row-header columns.
			for (int i = 0 ; i < iMaxRowSpan; i++) {
				tbl.SetRowHeight(i,rowHeight);
				iCol = iMaxColSpan;
				if (sPath != "") sPath += "/";
				sPath += "Set/Member";
				xyCaptions = xAxis.SelectNodes(sPath);
				foreach(XmlElement node in xyCaptions) {
					// A member spans as many columns as it has leaf descendants; one with 3 leaves
					// merges its cell with the next 2, and the next member starts 3 columns on. A
					// leaf itself counts 0, so span is clamped to 0.
					span = Math.Max((node.SelectNodes(".//Member[not(Set)]").Count)-1,0);
					cell = tbl.GetCell(iCol,i);
					this.generatePowerPointCellHeader(cell,node.GetAttribute("Name"), 1,1);			
					for (int j = 0 ; j < span; j++){
						nCell = tbl.GetCell(iCol+j+1,i);
						tbl.MergeCells(cell,nCell);
					}
					iCol = iCol + span + 1;
				}
			}
			sPath = "";
			// Same process down the y axis: each level fills one header column, and a member's
			// cell is merged downward over its descendants that carry cells.
			for (int j = 0 ; j < iMaxColSpan; j++) {
				iRow = iMaxRowSpan;
				if (sPath != "") sPath += "/";
				sPath += "Set/Member";
				xyCaptions = yAxis.SelectNodes(sPath);
				foreach(XmlElement node in xyCaptions) {
					span = Math.Max((node.SelectNodes(".//Member[Cell]").Count)-1,0);
					cell = tbl.GetCell(j,iRow);
					this.generatePowerPointCellHeader(cell,node.GetAttribute("Name"), 1,1);
					for (int i = 0 ; i < span; i++){
						nCell = tbl.GetCell(j,iRow+i+1);
						tbl.MergeCells(cell,nCell);
					}
					iRow = iRow + span + 1;
				}
			}

			// Data rows start below the header rows, and each Cell's formatted value FV is placed
			// left to right from the first data column.
			iRow = iMaxRowSpan;
			foreach (XmlElement rowHeader in rowValues)  {
				tbl.SetRowHeight(iRow,rowHeight);
				iCol = iMaxColSpan;
				xyCaptions = rowHeader.SelectNodes("Cell");
				foreach (XmlElement cNode in xyCaptions) {
					cell = tbl.GetCell(iCol,iRow);
					this.generatePowerPointCellValue(cell,cNode.GetAttribute("FV"));
					iCol++;
				}
				iRow++;
			}
		}
		#endregion

		#region ChartDrawingMethods
		public void GeneratePDFDatasetChart(Pdf pdf, XmlNode xCols, XmlNode xRows, XmlNode xChartParams, string uid) {
			// All errors are swallowed, so a chart failure leaves the PDF without that chart
			// rather than failing the export.
			try {
				Section section= (Section) pdf.Sections["Chart_" + uid];
				// A layout without a "Chart_<uid>" section or "ChartImage_<uid>" paragraph gets no
				// chart, without any error.
				if (section == null) { return; }
				Aspose.Pdf.Paragraph chartObj = (Aspose.Pdf.Paragraph) section.Paragraphs["ChartImage_" + uid];
				if (chartObj == null) return;
				Aspose.Pdf.Image img = ((Aspose.Pdf.Image)chartObj);
				// The image type is Bmp because the chart routines save their output as a bitmap.
				img.ImageInfo.ImageFileType = ImageFileType.Bmp;
				PageSetup setup = section.PageInfo;
				// The chart is sized to the section's printable area: page width and height less
				// the margins.
				float pageWidth = setup.PageWidth - setup.Margin.Left - setup.Margin.Right;
				float pageHeight = setup.PageHeight - setup.Margin.Bottom - setup.Margin.Top;
				img.ImageInfo.ImageStream = this.GenerateDatasetChart(xCols, xRows, (XmlElement)xChartParams, pageWidth,pageHeight);
			}
			catch(Exception) {}
		}

		public void GeneratePDFOlapChart(Pdf pdf, XmlNode xCellSet, XmlNode xChartParams, string uid) {
			// Same slot lookup and sizing as GeneratePDFDatasetChart, but renders from an OLAP
			// cellset.
			try {
				Section section= (Section) pdf.Sections["Chart_" + uid];
				// no chart section at all
				if (section == null) { return; }
				Aspose.Pdf.Paragraph chartObj = (Aspose.Pdf.Paragraph) section.Paragraphs["ChartImage_" + uid];
				// no chart paragraph
				if (chartObj == null) return;
				Aspose.Pdf.Image img = ((Aspose.Pdf.Image)chartObj);
				img.ImageInfo.ImageFileType = ImageFileType.Bmp;
				PageSetup setup = section.PageInfo;
				float pageWidth = setup.PageWidth - setup.Margin.Left - setup.Margin.Right;
				float pageHeight = setup.PageHeight - setup.Margin.Bottom - setup.Margin.Top;
				img.ImageInfo.ImageStream = this.GenerateOlapChart(xCellSet,(XmlElement)xChartParams,pageWidth,pageHeight);
			}
			catch(Exception) {}
		}

		private Bitmap GenerateDatasetChartretBmp(XmlNode Cols, XmlNode Rows, XmlElement xChartParams, float width, float height) {
			// The stream is left open, since a Bitmap made from a stream needs that stream for its
			// lifetime.
			MemoryStream ms = this.GenerateDatasetChart(Cols, Rows, xChartParams,width,height);
			return new System.Drawing.Bitmap(ms);
		}

		/// <summary>
		/// Renders Dataset Chart as a bitmap stream so it can be inserted into any container.
		/// </summary>
		/// <param name="Cols">The Dataset columns.</param>
		/// <param name="Rows">The Dataset rows.</param>
		/// <param name="xChartParams">XmlElement cntaining the Charting Params.</param>
		/// <returns>Stream holding the bitmap of the Rendered chart.</returns>
		public MemoryStream GenerateDatasetChart(XmlNode Cols, XmlNode Rows, XmlElement xChartParams, float width, float height) {
			// The template named in ChartParams decides SeriesType, ChartType and the flags for
			// values, combo, stacking and 3D.
			ChartParams chartParam = this.getChartTemplate(xChartParams.GetAttribute("ChartTemplate"));
			// Init Chart object
			Aspose.Chart.Chart chart = new Aspose.Chart.Chart();
			chart.Width = width;
			chart.Height = height;
			if (xChartParams == null) {
				xChartParams = Cols.OwnerDocument.CreateElement("ChartParams");
			}
			// Only columns with Chart="1" are plotted; the column marked with a ChartCaption
			// attribute supplies each row's label, and without one the next lines throw.
			XmlNodeList colFields = Cols.SelectNodes("*[@Chart = \"1\"]");
			XmlNodeList rows = Rows.SelectNodes("*");
			XmlElement xChartCaption = (XmlElement)Cols.SelectSingleNode("*[@ChartCaption]");

			string clmn = xChartCaption.GetAttribute("FieldName");
			int iRow = -1, iCol = -1;
			string caption,cellClr;
			float xVal, yVal;

			// construct and build chart xml
			StringWriter sw=null;
			XmlTextWriter xw=null;
			
			sw=new StringWriter();
			xw=new XmlTextWriter(sw);
			// The root and SeriesCollection tags are written raw, with the writer producing the
			// escaped elements in between; every raw tag needs its matching raw close below.
			xw.WriteRaw("<Chart xmlns='Aspose.Chart' SmoothingMode='HighQuality'>");
			xw.WriteRaw("<SeriesCollection>");
			// "Series" draws a single series with one point per row, whose value is the sum of all
			// charted columns in that row.
			if (chartParam.SeriesType == "Series") {
				xw.WriteStartElement("Series");
				xw.WriteAttributeString("ChartType",chartParam.ChartType);
				if (chartParam.ShowValues) {
					xw.WriteAttributeString("IsLabelVisible","True");
				}
				xw.WriteStartElement("DataPoints");
				iRow = 0;
				foreach (XmlElement node in rows) {
					caption = node.GetAttribute(clmn);
					if (caption == null || caption == string.Empty) {
						caption="[missing]";
					}
					// iRow is incremented before use, so with 3 colours the rows take colours 1,
					// 2, 0, 1 and so on.
					iRow++;
					xw.WriteStartElement("DataPoint");
					cellClr = colorArray[iRow%colorArray.Length];
					xw.WriteAttributeString("Color","#"+cellClr);
					xw.WriteAttributeString("Name",caption);
					xw.WriteAttributeString("XValue",caption);
					xVal = 0;
					foreach (XmlElement colNode in colFields) {
						// check if parse error
						try {
							// A value that is empty or will not parse counts as 0, so a row with
							// "10" and "abc" in charted columns plots 10.
							yVal = float.Parse(node.GetAttribute(colNode.GetAttribute("FieldName")));
						}
						catch(Exception) {
							yVal = 0;
						}
						xVal += yVal;
					}
					// Sums are written with float.ToString in the current culture.
					xw.WriteAttributeString("YValues",xVal.ToString());
					xw.WriteEndElement();
				}
				xw.WriteEndElement();
				this.generateChartDataPointsCustomAttributes(xw,chartParam,xChartParams);
				xw.WriteEndElement();
			}
			else if (chartParam.SeriesType == "MultiSeries") {
				foreach (XmlElement iHeader in colFields) {
					iCol++;
					cellClr = colorArray[iCol%colorArray.Length];
					caption = iHeader.GetAttribute("Name");
					if (caption == null || caption == string.Empty) {
						caption="[missing]";
					}
					if (caption != null) {
						xw.WriteStartElement("Series");
						string primaryAxis = "true";
						string type = chartParam.ChartType;
						// A Display child can override the colour; for combo templates it can also
						// move the series to the secondary Y axis (ParentYAxis "S") or draw it as
						// Area or Line.
						XmlElement xDisplayN = (XmlElement)iHeader.SelectSingleNode("Display");
						// apply series settings
						if (xDisplayN != null) {
							// do not apply combo settings if is one series type chart
							if (chartParam.IsCombo) {
								if (xDisplayN.GetAttribute("ParentYAxis") == "S") { primaryAxis = "false" ; }
								if (xDisplayN.GetAttribute("renderAs") == "AREA") { type = "Area";
								} else if (xDisplayN.GetAttribute("renderAs") == "LINE") { type = "Line"; }

							}

							// apply color
							if (xDisplayN.GetAttribute("color") != null && xDisplayN.GetAttribute("color") != string.Empty) { cellClr = xDisplayN.GetAttribute("color"); }
						}
						xw.WriteAttributeString("ChartType",type);
						xw.WriteAttributeString("IsPrimaryAxisY",primaryAxis);
						xw.WriteAttributeString("Name",caption);
						xw.WriteAttributeString("Color","#"+cellClr);
						xw.WriteStartElement("DataPoints");
						foreach (XmlElement node in rows) {
							caption = node.GetAttribute(clmn);
							if (caption == null || caption == string.Empty) {
								caption="[missing]";
							}
							// write data point
							xw.WriteStartElement("DataPoint");
							xw.WriteAttributeString("Name",caption);
							xw.WriteAttributeString("XValue",caption);
							// check if parse error
							try {
								xVal = float.Parse(node.GetAttribute(iHeader.GetAttribute("FieldName")));
							}
							catch(Exception) {
								xVal = 0;
							}
							// write value
							xw.WriteAttributeString("YValues",xVal.ToString());
							xw.WriteEndElement();
						}
						xw.WriteEndElement();
						// Each series closes its DataPoints and then gets its CustomAttributes
						// element before the Series element is closed.
						this.generateChartDataPointsCustomAttributes(xw,chartParam,xChartParams);
						xw.WriteEndElement();
					}
				}
			}
			xw.WriteRaw("</SeriesCollection>");

			// The chart width is passed on so axis and legend fonts scale with it.
			this.generateChartAreas(xw,chartParam,xChartParams,width);
			
			xw.WriteRaw("</Chart>");
			chart.BindXML(sw.ToString());
			MemoryStream xMS = new MemoryStream();
			// Rendered at 150 by 150 resolution and saved as a bitmap into a new MemoryStream,
			// which is returned to the caller.
			chart.SetResolution(150,150);
			chart.Save(xMS,ImageFormat.Bmp);
			return xMS;
		}

		private Bitmap GenerateOlapChartretBmp(XmlNode xCellSet, XmlElement xChartParams, float width, float height) {
			// Wraps the rendered stream in a Bitmap for PowerPoint; the stream stays open for the
			// Bitmap's lifetime.
			MemoryStream ms = this.GenerateOlapChart(xCellSet, xChartParams,width,height);
			return new System.Drawing.Bitmap(ms);
		}

		/// <summary>
		/// Renders Olap Chart as a bitmap stream so it can be inserted into any container.
		/// </summary>
		/// <param name="xCellSet">The Olap Cell Set.</param>
		/// <param name="xChartParams">XmlElement cntaining the Charting Params.</param>
		/// <returns>Stream holding the bitmap of the Rendered chart.</returns>
		public MemoryStream GenerateOlapChart(XmlNode xCellSet, XmlElement xChartParams, float width, float height) {
			// The template is resolved from the ChartTemplate attribute, which the callers copy
			// into ChartParams beforehand.
			ChartParams chartParam = this.getChartTemplate(xChartParams.GetAttribute("ChartTemplate"));
			
			Aspose.Chart.Chart chart = new Aspose.Chart.Chart();
			chart.Width = width;
			chart.Height = height;
			if (xChartParams == null) {
				xChartParams = xCellSet.OwnerDocument.CreateElement("ChartParams");
			}
			// Hidden lists members to leave out, and Design holds per-member Display overrides;
			// both are matched by UniqueName.
			XmlNode Hidden = xChartParams.SelectSingleNode("Hidden");
			XmlNode Design = xChartParams.SelectSingleNode("Design");
			// x-axis leaf members are the categories, and y-axis members with cells are the series
			// candidates.
			XmlNodeList xHeaders = xCellSet.SelectNodes("xAxis//Member[not(Set)]");
			XmlNodeList xRows = xCellSet.SelectNodes("yAxis//Member[Cell]");
			XmlNodeList xCells;
			XmlElement colHeader,displayN;
			int iRow = -1, iCol = -1;
			string caption,cellClr,primaryAxis,type,format;
			float xVal, yVal;
			bool isPrcnt;

			// construct and build chart xml
			StringWriter sw=null;
			XmlTextWriter xw=null;
			
			sw=new StringWriter();
			xw=new XmlTextWriter(sw);
			xw.WriteRaw("<Chart xmlns='Aspose.Chart' SmoothingMode='HighQuality'>");
			xw.WriteRaw("<SeriesCollection>");
			// "Series" draws one point per x-axis leaf member, summing that column's cell across
			// every y-axis member.
			if (chartParam.SeriesType == "Series") {
				xw.WriteStartElement("Series");
				xw.WriteAttributeString("ChartType",chartParam.ChartType);
				if (chartParam.ShowValues) {
					xw.WriteAttributeString("IsLabelVisible","True");
				}
				xw.WriteStartElement("DataPoints");
				iRow = 0;
				foreach (XmlElement node in xHeaders) {
					iRow++;
					// A null caption (hidden or Total) skips the point, but iRow has already
					// advanced, so cell positions stay aligned with header positions.
					caption = this.GenrateOlapChartCaption(node,Hidden);
					if (caption != null) {
						xw.WriteStartElement("DataPoint");
						cellClr = colorArray[iRow%colorArray.Length];
						displayN = null;
						if (Design != null) {
							displayN = (XmlElement)Design.SelectSingleNode("*[@UniqueName = \""+node.GetAttribute("UniqueName")+"\"]/Display");
							if (displayN != null && displayN.GetAttribute("color") != null && displayN.GetAttribute("color") != string.Empty) { cellClr = displayN.GetAttribute("color"); }
						}
						xw.WriteAttributeString("Color","#"+cellClr);
						xw.WriteAttributeString("Name",caption);
						xw.WriteAttributeString("XValue",caption);
						// XPath positions are 1-based, matching iRow, which starts at 1: the
						// second header sums Cell[2] of every row member.
						xCells = xCellSet.SelectNodes("yAxis//Member/Cell["+iRow+"]");
						xVal = 0;
						foreach (XmlElement cNode in xCells) {
							// check if parse error
							try {
								yVal = float.Parse(cNode.GetAttribute("Value"));
							}
							catch(Exception) {
								yVal = 0;
							}
							xVal += yVal;
						}
						xw.WriteAttributeString("YValues",xVal.ToString());
						xw.WriteEndElement();
					}
				}
				xw.WriteEndElement();
				this.generateChartDataPointsCustomAttributes(xw,chartParam,xChartParams);
				xw.WriteEndElement();
			}
			else if (chartParam.SeriesType == "MultiSeries") {
				string[] captions = new string[xHeaders.Count];
				foreach (XmlElement header in xHeaders) {
					iRow++;
					caption = this.GenrateOlapChartCaption(header,Hidden);
					if (caption == null) {
						captions[iRow] = caption;						
					}
					else {
						captions[iRow] = caption;						
					}
				}
				
				foreach (XmlElement iHeader in xRows) {
					iCol++;
					cellClr = colorArray[iCol%colorArray.Length];
					caption = this.GenrateOlapChartCaption(iHeader,Hidden);
					if (caption != null) {
						xw.WriteStartElement("Series");
						// type
						displayN = null;
						primaryAxis = "true";
						type = chartParam.ChartType;
						if (Design != null) {
							displayN = (XmlElement)Design.SelectSingleNode("*[@UniqueName = \""+iHeader.GetAttribute("UniqueName")+"\"]/Display");
							if (displayN != null) {
								// do not apply combo settings if is one series type chart
								if (chartParam.IsCombo) {
									if (displayN.GetAttribute("ParentYAxis") == "S") { primaryAxis = "false" ; }
									if (displayN.GetAttribute("renderAs") == "AREA") { type = "Area";
									} else if (displayN.GetAttribute("renderAs") == "LINE") { type = "Line"; }
								}
								// apply color
								if (displayN.GetAttribute("color") != null && displayN.GetAttribute("color") != string.Empty) { cellClr = displayN.GetAttribute("color"); }
							}
						}
						xw.WriteAttributeString("Color","#"+cellClr);
						xw.WriteAttributeString("ChartType",type);
						xw.WriteAttributeString("IsPrimaryAxisY",primaryAxis);
						xw.WriteAttributeString("Name",caption);
						xw.WriteStartElement("DataPoints");
						xCells = iHeader.SelectNodes("Cell");
						// iRow is reused here as a 0-based index into the member's cells, so it
						// restarts at -1 for each series.
						iRow = -1;
						foreach (string sCaption in captions) {
							iRow++;
							if (sCaption != null) {
								colHeader = (XmlElement)xCells.Item(iRow);
								// write data point
								xw.WriteStartElement("DataPoint");
								xw.WriteAttributeString("Name",sCaption);
								xw.WriteAttributeString("XValue",sCaption);
								// check if parse error
								try {
									xVal = float.Parse(colHeader.GetAttribute("Value"));
								}
								catch(Exception) {
									xVal = 0;
								}
								format = colHeader.GetAttribute("FV");
								// Percent-formatted cells are scaled so the chart shows the
								// displayed figure: Value 0.25 with FV "25%" is plotted as 25. NaN
								// is plotted as 0.
								isPrcnt = (format.IndexOf("%") != -1) ;
								xVal = float.IsNaN(xVal) ? 0 : xVal;
								if (isPrcnt) { xVal = xVal*100; }       
								// write value
								xw.WriteAttributeString("YValues",xVal.ToString());
								xw.WriteEndElement();
							}
						}
						xw.WriteEndElement();
						this.generateChartDataPointsCustomAttributes(xw,chartParam,xChartParams);
						xw.WriteEndElement();
					}
				}
			}
			xw.WriteRaw("</SeriesCollection>");

			// Chart areas follow the series, matching the order in which the dataset chart writes
			// them.
			this.generateChartAreas(xw,chartParam,xChartParams, width);

			xw.WriteRaw("</Chart>");
			
			chart.BindXML(sw.ToString());
			
			MemoryStream xMS = new MemoryStream();
			chart.SetResolution(150,150);
			chart.Save(xMS,ImageFormat.Bmp);
			return xMS;
		}

		/// <summary>
		/// Returns null when the member or any member above it is hidden or named "Total";
		/// otherwise it prefixes ancestor names with " , ", so "North" inside a Set under member
		/// "East" becomes "East , North".
		/// </summary>
		public string GenrateOlapChartCaption(XmlElement node, XmlNode xHidden) {
			string caption = node.GetAttribute("Name");
			if (xHidden != null && xHidden.SelectSingleNode("*[@UniqueName = \""+node.GetAttribute("UniqueName")+"\"]") != null) { return null; }
			if (caption == "Total") { return null; }
			XmlElement pNode = (XmlElement)node.ParentNode;
			// Climbs through alternating Set and Member parents; a parent name is added only when
			// a Set's parent is a Member, and the loop stops at the first element that is neither.
			while (pNode.Name == "Member" || pNode.Name == "Set") {
				if (pNode.Name == "Set") {
					pNode = (XmlElement) pNode.ParentNode;			
					if (pNode.Name == "Member") {
						string sParentCaption = pNode.GetAttribute("Name");
						if (sParentCaption == "Total") { return null; }
						if (xHidden != null && xHidden.SelectSingleNode("*[@UniqueName = \""+pNode.GetAttribute("UniqueName")+"\"]") != null) { return null; }
						caption = sParentCaption + " , " + caption;
					}
				}
				pNode = (XmlElement) pNode.ParentNode;
			}
			return caption;
		}

		#endregion

		#region ExcelDataOps
		/// <summary>
		/// Transforms the cached document with Excel_Dataset.xsl straight into the response; no
		/// query is run.
		/// </summary>
		private void GenerateDataSetExcel(XmlDocument data , string sName) {
			XsltArgumentList xslArgs = new XsltArgumentList();	
			XslTransform xslt = new XslTransform();
			xslt.Load(Server.MapPath("XSL/Excel_Dataset.xsl"));
			// generate transaformation directly to Response object
			xslt.Transform(
				data.CreateNavigator(), 
				xslArgs, 
				Response.OutputStream,
				null );
			Response.ContentType = "application/vnd.ms-excel";
			Response.AddHeader("Content-Disposition", "attachment; filename=\""+sName+".xls\"");
		}
		#endregion

		#region ChartXmlHelperMethods

		private void generateChartDataPointsCustomAttributes(XmlTextWriter xw, ChartParams cp, XmlElement xChartParams) {
			// Written inside every Series after its DataPoints; the attributes depend only on the
			// template flags and chart type.
			xw.WriteStartElement("CustomAttributes");
			if (cp.IsStacked) {
				xw.WriteAttributeString("IsBarStacked","true");
			}
			if (cp.ChartType == "Pyramid") {
				xw.WriteAttributeString("IsPyramidRounded","True");
			}
			else if (cp.ChartType == "Line" || cp.ChartType == "Curve") {
				// Line and Curve charts get star markers of size 15; pyramids are drawn rounded.
				xw.WriteAttributeString("PointMarker","Star");
				xw.WriteAttributeString("PointSize","15");
			}
			if (!cp.Is3D) {
				// The cylinder flag is set only for charts that are not 3D.
				xw.WriteAttributeString("IsBarCylinder","True");
			}
			xw.WriteEndElement();
		}

		private void generateChartAreas(XmlTextWriter xw, ChartParams cp, XmlElement xChartParams, float width) {
			// Charts wider than 1000 get 17pt text, such as the 1400-wide slide bitmaps; narrower
			// charts get 8pt.
			int fontSize = (width > 1000)?17:8;
			xw.WriteStartElement("ChartAreas");
			xw.WriteStartElement("ChartArea");
			// 3D charts are drawn at 25 degrees on both axes with depth 55; stacked 3D charts also
			// get the Transparence attribute.
			if (cp.Is3D) {
				xw.WriteAttributeString("IsThreeD","True");
				xw.WriteAttributeString("AngleX","25");
				xw.WriteAttributeString("AngleY","25");
				// bar chart only
				xw.WriteAttributeString("ThreeDDepth","55");
				// stacked bar chart transperency
				if (cp.IsStacked) {
					xw.WriteAttributeString("Transparence","255");
				}
			}
			
			xw.WriteRaw("<LegendBox Font='Arial, "+fontSize+"pt' FontColor='Black' />");
			
			// axis X
			xw.WriteRaw("<AxisX IsMinorGridVisible='false' IsMajorGridVisible='false' IsAutoCalc='true'>");
			// X-axis labels are rotated -90 degrees so long member captions fit under each column.
			xw.WriteRaw("<DefaultLabel FontAngle='-90' Font='Arial, "+fontSize+"pt'/>");
			xw.WriteRaw("<AxisLabels IsDataPointNameVisible='True'/>");
			xw.WriteRaw("<MajorGrid Style='Dash' Width='2'><DefaultLine Style='Dash' Width='1'/></MajorGrid>");
			xw.WriteRaw("<MinorTickMark IsVisible='False' Length='2'/>");
			xw.WriteRaw("</AxisX>");
			
			// axis Y
			xw.WriteRaw("<AxisY IsMinorGridVisible='false' IsMajorGridVisible='true' IsAutoCalc='true'>");
			xw.WriteRaw("<DefaultLabel Font='Arial, "+fontSize+"pt'/>");
			xw.WriteRaw("</AxisY>");

			// axis Y 2
			xw.WriteRaw("<AxisY2 IsMinorGridVisible='false' IsMajorGridVisible='false' IsAutoCalc='true'>");
			xw.WriteRaw("<DefaultLabel Font='Arial, "+fontSize+"pt'/>");
			xw.WriteRaw("</AxisY2>");
	
			xw.WriteEndElement();
			xw.WriteEndElement();
		}

		private void generateChartTitle(XmlTextWriter xw, string sName) {
			// sName goes into a single-quoted attribute without escaping, so a name holding a
			// quote breaks the chart XML.
			xw.WriteStartElement("Titles");
			xw.WriteRaw("<Title Font='Arial,12,style=Bold' Text='"+sName+"'/>");
			xw.WriteEndElement();
		}

		#endregion ChartDrawingMethods
		#region GeneralMethods
		/*		Misc		*/
		public MIVERIX.Web.ChartParams getChartTemplate(string sChartTemplate) {
			// Builds a new ChartParams from the loaded templates for each call; the result depends
			// only on the template name.
			return new MIVERIX.Web.ChartParams(this.chartTemplates,sChartTemplate);
		}

		private string getResourceFilePath(string sName, string sExtension) {
			// Resources is mapped two folders up from this page and normalized, and a trailing
			// separator is added so the prefix test below matches whole folder names, not
			// "ResourcesX".
			string baseDir = Path.GetFullPath(Server.MapPath("../../Resources/"));
			if (!baseDir.EndsWith(Path.DirectorySeparatorChar.ToString())) {
				baseDir += Path.DirectorySeparatorChar;
			}
			// sName is combined and normalized; a name such as "..\x" or a rooted path resolves
			// outside the folder, and ArgumentException is thrown.
			string filePath = Path.GetFullPath(Path.Combine(baseDir, sName + sExtension));
			if (!filePath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)) {
				throw new ArgumentException("Invalid report name: " + sName);
			}
			return filePath;
		}

		public string GetColorFromHexValue(string s) {
			// Converts a colour string through ColorConverter and returns the text of the result.
			System.Drawing.ColorConverter converter = new System.Drawing.ColorConverter();
			Aspose.Pdf.Color col =  (Aspose.Pdf.Color)converter.ConvertFrom(s);
			return col.ToString();
		}

		#endregion	GenerallMethods

		#region PrintSpecifcMethods

		public void SavePowepointObj(Aspose.Slides.Presentation pres, string sName) {
			// Removes the slide at index 0 before writing, as the publish paths also do.
			pres.Slides.RemoveAt(0);
			Response.ContentType = "application/vnd.ms-powerpoint";
			// The file name is not quoted here, unlike in the Excel exports.
			Response.AppendHeader("Content-Disposition", "attachment; filename="+sName + ".ppt");
			pres.Write(Response.OutputStream);
			Response.Flush();
			// Response.End stops page processing after the deck has been flushed.
			Response.End();
		}

		public Presentation GetPowepointObj() {
			// The Slides license is applied each time a presentation is created, using the path
			// from Page_Load.
			Presentation pres = new Presentation();
			Aspose.Slides.License license3=new Aspose.Slides.License() ;
			license3.SetLicense(licenseFile) ;	
			return pres;
		}

		/// <summary>
		/// Generates Chart Slide in an existing Presentation object.
		/// </summary>
		/// <param name="pres">Presentation Object.</param>
		/// <param name="id">Current Slide Id.</param>
		/// <param name="sName">Current Slide Name, follows Olap Cube name\dataset name.</param>
		/// <param name="bmp">Bitmap of the chart object.</param>
		public void GeneratePowerPointChartSlide(Presentation pres, int id, string sName, Bitmap bmp) {
			Slide sl = pres.AddEmptySlide();
			this.generatePowerPointSlideTitle(sl,sName);
			// The bitmap is registered in the presentation's picture collection, and the frame
			// refers to it through the returned index.
			Aspose.Slides.Picture pic = new Picture(pres,bmp);
			int iPic = pres.Pictures.Add(pic);
			// The picture frame sits at the same position and size as the table shapes, below the
			// title rectangle.
			PictureFrame pf = sl.Shapes.AddPictureFrame(1,600,400,4700,3600);
			pf.PictureId = iPic;
		}

		public Pdf GetPfdObj() {
			// Font map caching is switched off before the license is applied and the object is
			// returned.
			Pdf pdf =  new Pdf();
			pdf.IsTruetypeFontMapCached = false;   
			Aspose.Pdf.License license3=new Aspose.Pdf.License() ;
			license3.SetLicense(licenseFile);	
			return pdf  ;
		}


		private void SavePDFObj(Pdf pdf, string sName) {
			// Saving with OpenInAcrobat writes the PDF into the response under sName; Flush and
			// End then finish the request.
			pdf.Save(sName + ".pdf",SaveType.OpenInAcrobat, Response);
			Response.Flush();
			Response.End();
		}

		#endregion PrintSpecifcMethods

		#region ErrorHandling
		public string getXmlTransform(string sPath, XmlDocument doc) {
			// Maps sPath relative to this page, transforms doc with it, and returns the output as
			// one string.
			XsltArgumentList xslArgs = new XsltArgumentList();	
			XslTransform xslt = new XslTransform();
			xslt.Load(Server.MapPath(sPath));
			// generate transaformation into string writer
			System.IO.StringWriter xsw = new System.IO.StringWriter();
			xslt.Transform(
				doc.CreateNavigator(), 
				xslArgs, 
			    xsw );
			return xsw.ToString();
		}
		#endregion

		private void flattenCellSetAxis(System.Xml.XmlNode xSource) {
			// A null node is ignored, so callers may pass an axis whose Set is absent.
			if (xSource == null) { return ; }
			// The child list is taken before any move, so children moved up to the parent Set are
			// still visited and recursed into from here.
			XmlNodeList children = xSource.SelectNodes("*");
			foreach(XmlElement child in children) {
				if (child.Name != "Cell") {
					// Only a Member that sits directly inside another Member is moved; Cell
					// children are never moved or descended into.
					if (xSource.Name == "Member" && child.Name == "Member") {
						xSource.ParentNode.AppendChild(child);			
					}
					flattenCellSetAxis(child);
				}
			}
		}

		#region PowerPoint generation methods
		/// <summary>
		/// Generates a cell in table with grey backround and bold text - used for attribute headers.
		/// </summary>
		/// <param name="sCell">Cell in table</param>
		/// <param name="sName">string to be set as contents of the cell.</param>
		/// <param name="colSpan">merged cell, currently unused.</param>
		/// <param name="rowSpan">merged cell, currently unused.</param>
		private void generatePowerPointCellHeader(Aspose.Slides.Cell sCell, string sName, int colSpan, int rowSpan) {
				// Header cells get a solid light grey fill with bold 8pt text and 2-unit margins
				// on all sides.
				sCell.FillFormat.Type = Aspose.Slides.FillType.Solid;
				sCell.FillFormat.ForeColor = System.Drawing.Color.LightGray;
			Aspose.Slides.TextFrame tx = sCell.TextFrame;
			Aspose.Slides.Paragraph p = tx.Paragraphs[0];
			p.Text = sName;
			Aspose.Slides.Portion portion = p.Portions[0];
			portion.RawFontHeight = 8;
			portion.RawFontBold = true;
			tx.MarginLeft = 2;
			tx.MarginRight = 2;
			tx.MarginTop = 2;
			tx.MarginBottom = 2;
		}

		/// <summary>
		/// Generates a cell with white backround and normal text - used for values.
		/// </summary>
		/// <param name="sCell">Cell in table</param>
		/// <param name="sVal">string to be set as contents of the cell.</param>
		private void generatePowerPointCellValue(Aspose.Slides.Cell sCell , string sVal) {
			// Value cells get a white fill with plain 8pt text and the same 2-unit margins as
			// header cells.
			sCell.FillFormat.Type = Aspose.Slides.FillType.Solid;
			sCell.FillFormat.ForeColor = System.Drawing.Color.White;
			Aspose.Slides.TextFrame tx = sCell.TextFrame;
			Aspose.Slides.Paragraph p = tx.Paragraphs[0];
			p.Text = sVal;
			Aspose.Slides.Portion portion = p.Portions[0];
			portion.RawFontHeight = 8;
			tx.MarginLeft = 2;
			tx.MarginRight = 2;
			tx.MarginTop = 2;
			tx.MarginBottom = 2;
		}

		private void generatePowerPointSlideTitle(Slide slide, string sName) {
			// Each slide title is a borderless rectangle across the top of the slide, with centred
			// bold text and a shadow.
			Aspose.Slides.Rectangle sTitle = slide.Shapes.AddRectangle(600, 100, 4700, 300);
			sTitle.LineFormat.ShowLines = false;
			sTitle.AddTextFrame(sName);
			Aspose.Slides.TextFrame tx = sTitle.TextFrame;
			Aspose.Slides.Paragraph p = tx.Paragraphs[0];
			p.Alignment = Aspose.Slides.TextAlignment.Center;
			Aspose.Slides.Portion portion = p.Portions[0];
			portion.RawFontBold = true;
			portion.RawFontShadow = 20;
		}

		#endregion
	}
}
