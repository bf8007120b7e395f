namespace MIVERIX.Web.TemplatesServer
{
    /// <summary>
    /// Renders the entity's legend XML through Print_HTML_Master.xsl straight into the response
    /// body.
    /// </summary>
    public class Print_HTML_Master : System.Web.UI.Page
    {
        private MIVERIX.Web.MIVERIXSession _MySession;
        private System.Xml.XmlDocument legend;
        private ScreenEntity se;

        protected void Page_Load(object sender, System.EventArgs e)
        {

            // Put user code to initialize the page here
            _MySession = MIVERIX.Web.MIVERIXSession.ValidateUser(Response, Request);

            string ET = Request.QueryString["ET"];
            string TT = Request.QueryString["TT"];

            // MapPathSecure("../../") gives ScreenEntity the physical folder two levels above this
            // page.
            se = new ScreenEntity(ET, TT, _MySession, MapPathSecure("../../"));
            legend = new System.Xml.XmlDocument();
            legend = se.getLegendMultiExtended(true);
        }

        public void transformHTMLData()
        {
            System.Xml.Xsl.XsltArgumentList xslArg = new System.Xml.Xsl.XsltArgumentList();
            // The style sheet gets the entity type as the parameter EntityType, with no namespace.
            xslArg.AddParam("EntityType", "", se.EntityType.ToString());

            System.Xml.Xsl.XslTransform MyXslTrans = new System.Xml.Xsl.XslTransform();
            MyXslTrans.Load(Server.MapPath("Print_HTML_Master.xsl"));
            // Writes to Response.OutputStream and needs se and legend, so it must run after
            // Page_Load.
            MyXslTrans.Transform(legend.CreateNavigator(), xslArg, Response.OutputStream, null);
        }

        public string ExcelName
        {
            get { return se.EntityType.ToString(); }
        }


        #region Web Form Designer generated code
        override protected void OnInit(System.EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }

        /// <summary>
        ///		Required method for Designer support - do not modify
        ///		the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
        }
        #endregion

    }
}
