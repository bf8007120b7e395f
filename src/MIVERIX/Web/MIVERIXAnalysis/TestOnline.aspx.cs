using System;
using System.ComponentModel;
using System.Xml;
using System.Data.SqlClient;

namespace MIVERIX.Web.MIVERIXAnalysis
{
	public partial class _TestOnline : System.Web.UI.Page
	{
		protected void Page_Load(object sender, System.EventArgs e)
		{
			Response.ContentType="text/xml";

            // Skips the first 8 characters of Sid and parses the rest as an int. A missing,
            // shorter or non-numeric value throws.
            sid = int.Parse(Request.QueryString["Sid"].Substring(8));
            XmlDocument doc = new XmlDocument();
            doc.Load(Server.MapPath("XML/Sample_Datasource_Set_Data.xml"));
            XmlNodeList rows=doc.SelectNodes("*/Rows/Row");
            int j=0;

            foreach (XmlElement row in rows)
            {
                // j rises once per attribute, giving every value its own seed.
                row.SetAttribute("Sales2000", getRandomNumber(++j, 0,100).ToString());
                row.SetAttribute("Sales2001", getRandomNumber(++j, 0, 100).ToString());
                row.SetAttribute("Sales2002", getRandomNumber(++j, 0, 100).ToString());
                row.SetAttribute("Status", getRandomNumber(++j,1,5).ToString());
            }
            Response.Write(doc.InnerXml);
        }
        int sid;
        int getRandomNumber(int n, int min, int max)
        {
            // Seeding with n * sid gives the same values for the same Sid on every request. A sid
            // of 0 seeds every call with 0, so values repeat.
            Random r = new Random(n * sid);
            // The upper bound is exclusive, so sales fall in 0..99 and status in 1..4.
            return r.Next(min, max);
        }
		#region Web Form Designer generated code
		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    
		}
		#endregion
	}
}
