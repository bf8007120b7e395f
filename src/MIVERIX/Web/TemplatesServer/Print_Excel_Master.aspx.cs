namespace MIVERIX.Web.TemplatesServer
{
    public class Print_Excel_Master : System.Web.UI.Page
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

            se = new ScreenEntity(ET, TT, _MySession, MapPathSecure("../../"));
            legend = new System.Xml.XmlDocument();
            legend = se.getLegendMultiExtended(true);

            // These headers are set in Page_Load, before transformExcelData writes the body, so
            // the browser treats the output as a spreadsheet.
            Response.ContentType = "application/vnd.ms-excel";
            // The file name follows the entity type, so an EntityType of Customer gives
            // Customer.xls; inline asks the browser to open it rather than save it.
            Response.AddHeader("Content-Disposition", "inline; filename=\"" + se.EntityType.ToString() + ".xls\"");
        }

        public void transformExcelData()
        {
            System.Xml.Xsl.XsltArgumentList xslArg = new System.Xml.Xsl.XsltArgumentList();
            xslArg.AddParam("EntityType", "", se.EntityType.ToString());

            System.Xml.Xsl.XslTransform MyXslTrans = new System.Xml.Xsl.XslTransform();
            MyXslTrans.Load(Server.MapPath("Print_Excel_Master.xsl"));
            // Same legend XML as the HTML page, only run through Print_Excel_Master.xsl.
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
