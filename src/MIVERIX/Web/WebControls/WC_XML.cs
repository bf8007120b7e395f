/*
 * Writes either the stored Text or the inner XML of DocData straight into the page, depending on
 * OutputFromDom.
 */
using System.ComponentModel;
using System.Web.UI;
using System.Xml;
using System.Web.UI.WebControls;

namespace MIVERIX.Web.WebControls
{
	[DefaultProperty("Text"),ToolboxData("<{0}:WC_XML runat=server></{0}:WC_XML>")]
	public class WC_XML : System.Web.UI.WebControls.WebControl
	{
		private System.Xml.XmlDocument docData;
		private string text;
		private bool outputFromDom;

		public string Text
		{
			get
			{
				return  this.text;
			}

			set
			{
				this.text = value;
			}
		}

		public System.Xml.XmlDocument DocData
		{
			get
			{
				return  this.docData;
			}

			set
			{
				this.docData = value;
			}
		}
        
		public bool OutputFromDom
		{
			get
			{
				return this.outputFromDom;
			}
			set
			{
				this.outputFromDom = value;
			}
		}
		protected override void Render(HtmlTextWriter output)
		{
			// When OutputFromDom is true, DocData must be set and Text is ignored. Otherwise Text
			// is written as it is, and a null Text writes nothing.
			if (outputFromDom)
			{
				output.Write(docData.InnerXml);
				return;
			}
			output.Write(text);			
		}
	}
}
