/*
 * Caches a report through HTTP_Interfaces.aspx, then asks the export page for it by the returned
 * key and inspects the raw output. The checks cover PDF text operators, the HTML table of the
 * Excel export, the presentation XML and the pixels of an embedded chart. For a published
 * dashboard they cover the written file and the mail in the pickup folder. Print does both steps
 * for each test and returns the body with its headers.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml;
using MIVERIX.Operational.Authorisation;
using Xunit;

/// <summary>
/// Print_Analisys_Export.aspx: a report put into the cache as the viewers put it (HTTP_Interfaces.aspx Action=ChacheData),
/// then printed or exported by its key. The OLAP report runs against the Analysis Services stand-in (XMLA_PORT,
/// XMLA_CATALOGS) on the stand-in's sample catalog stubs/AnalysisServices/sample/Sales.xml.
/// </summary>
public class PrintTests
{
    const string Page = "MIVERIXAnalysis/Export/Print_Analisys_Export.aspx";

    /// <summary>
    /// Logs in a new worker user, whose session every print call needs.
    /// </summary>
    static string Login()
    {
        Site.Register(true);
        return Site.Login(Site.NewUser((int)Account.enUserTypes.Worker), "pw");
    }

    /// <summary>Caches the report and asks the page for it; the response body (Latin-1) and its headers.</summary>
    static string Print(string sid, string query, string report, out WebHeaderCollection headers)
    {
        XmlDocument key = new XmlDocument();
        // ChacheData answers with the Key the page is then asked for; the same session goes with
        // both requests.
        key.LoadXml(Site.Text(Site.Get("HTTP_Interfaces.aspx?Action=ChacheData", sid, "POST", report, "text/xml")));
        using (HttpWebResponse r = Site.Get(Page + "?" + query + "&Key=" + key.DocumentElement.GetAttribute("Key"), sid))
        using (MemoryStream ms = new MemoryStream())
        {
            // The body is copied out and the headers kept before the using blocks dispose the
            // response.
            r.GetResponseStream().CopyTo(ms);
            headers = r.Headers;
            // Latin-1 maps each byte to the character of the same code, so binary content survives
            // and can be encoded back exactly.
            return Encoding.GetEncoding("ISO-8859-1").GetString(ms.ToArray());
        }
    }

    [Fact]
    public void OlapReportRunsItsCriteriaIntoPdfAndExcel()
    {
        // The same setup as OlapTests.NewDataSource, with printtest names: the sample catalog in
        // the served folder and a provider-102 data source on the XMLA address.
        string folder = Environment.GetEnvironmentVariable("XMLA_CATALOGS") ?? "/tmp/miverix-olap";
        Directory.CreateDirectory(folder);
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/AnalysisServices/sample/Sales.xml"), Path.Combine(folder, "Sales.xml"), true);
        Site.Sql("delete from datasources where name like 'printtest%'");
        object ds = Site.Sql("insert into datasources (name, provider, connectionstring) values (@p0, 102, @p1) returning id", "printtest" + Guid.NewGuid().ToString("N"),
            "Data Source=http://127.0.0.1:" + (Environment.GetEnvironmentVariable("XMLA_PORT") ?? "8081") + "/olap/msmdpump.dll;Initial Catalog=Sales;User ID=x;Password=x");
        // Years on columns, categories on rows and Amount as slicer give Bikes 450 in 2023 and
        // Clothing 62.5 in 2024.
        string report = "<Olap ReportName='Sales olap' DataSourceId='" + ds + "'><xmlCriteria Cube='Sales'>"
            + "<xAxis><Set><Member UniqueName='[Time].[Calendar].[Year].&amp;[2023]'/><Member UniqueName='[Time].[Calendar].[Year].&amp;[2024]'/></Set></xAxis>"
            + "<yAxis><Set><Member UniqueName='[Product].[Products].[Category].&amp;[1]'/><Member UniqueName='[Product].[Products].[Category].&amp;[2]'/></Set></yAxis>"
            + "<Slicers><Slicer><Member UniqueName='[Measures].[Amount]'/></Slicer></Slicers></xmlCriteria><ChartParams ChartTemplate='Column'/></Olap>";
        string sid = Login();
        WebHeaderCollection headers;

        string pdf = Print(sid, "Action=Olap&Mode=Pdf", report, out headers);
        Assert.StartsWith("%PDF-", pdf);
        // Tj is the PDF operator that shows a text string, so labels and numbers appear in
        // parentheses in the content; numbers carry two decimals, 450 as 450.00.
        Assert.Contains("(Clothing) Tj", pdf);
        Assert.Contains("(450.00) Tj", pdf);
        // The download name is the report name plus the extension, in quotes.
        Assert.Equal("attachment; filename=\"Sales olap.pdf\"", headers["Content-Disposition"]);

        string xls = Print(sid, "Action=Olap&Mode=Excel", report, out headers);
        Assert.Contains("<th>Clothing</th>", xls);
        // The Excel export is an HTML table, with 62.5 written as 62.50.
        Assert.Contains("<td>62.50</td>", xls);
        Assert.Equal("attachment; filename=\"Sales olap.xls\"", headers["Content-Disposition"]);
    }

    [Fact]
    public void DashboardPrintsItsItemsAsSlidesOfChartsAndTables()
    {
        string report = "<Dashboard ReportName='Board'><DashboardDataSources><DashboardDataSource Id='8' DataSourceType='SQL'/></DashboardDataSources>"
            + "<DashboardItems><DashboardItem Id='1' Name='Regions' Type='Set' DataSourceId='8' PrintChart='1' PrintGrid='1' ChartTemplate='Pie'><ChartParams/>"
            + "<Columns><Column FieldName='region' Name='Region' ChartCaption='1'/><Column FieldName='amount' Name='Amount' Chart='1'/></Columns></DashboardItem></DashboardItems>"
            + "<DataCache><DashData Id='8' SG='1'><Table><Rows><Row region='East' amount='30'/><Row region='West' amount='45'/></Rows></Table></DashData></DataCache></Dashboard>";
        WebHeaderCollection headers;
        XmlDocument pres = new XmlDocument();
        // A UTF-8 byte order mark decoded as Latin-1 becomes these three characters; they are
        // trimmed so the XML parses.
        pres.LoadXml(Print(Login(), "Action=Dashboard&Mode=PowerPoint", report, out headers).TrimStart('\u00EF', '\u00BB', '\u00BF'));

        // Here the file name is not quoted, unlike the PDF and Excel downloads.
        Assert.Equal("attachment; filename=Board.ppt", headers["Content-Disposition"]);
        // With PrintChart and PrintGrid set, the one item gives two slides; the second holds the
        // table, header row first, then one row per data row.
        Assert.Equal(2, pres.SelectNodes("Presentation/Slide").Count);
        Assert.Equal(new[] { "Region", "Amount", "East", "30", "West", "45" },
            pres.SelectNodes("Presentation/Slide[2]/Table/Row/Cell").Cast<XmlNode>().Select(c => c.InnerText));
    }

    [Fact]
    public void DatasetPrintsToPdfWithItsTableAndItsPieOfTheRowsValues()
    {
        string report = "<Table Name='Sales by region' ChartTemplate='Pie' EnableCharting='1'><Columns>"
            + "<Column FieldName='Region' Name='Region' ChartCaption='1'/><Column FieldName='Sales' Name='Sales' Chart='1'/></Columns>"
            + "<Rows><Row Region='North' Sales='120'/><Row Region='South' Sales='30'/></Rows><ChartParams/></Table>";
        WebHeaderCollection headers;
        string pdf = Print(Login(), "Action=DataSetPDF", report, out headers);
        Assert.Equal("application/pdf", headers["Content-Type"]);
        Assert.StartsWith("%PDF-", pdf);
        Assert.Contains("(Sales by region) Tj", pdf);
        Assert.Contains("(South) Tj", pdf);
        // the chart, a JPEG: North's slice (theme colour 2E75B6) four times South's (9DC3E6)
        Bitmap chart = new Bitmap(new MemoryStream(Encoding.GetEncoding("ISO-8859-1").GetBytes(pdf.Substring(pdf.IndexOf("\u00FF\u00D8")))));
        // Counts the pixels whose colour lies within 48 of the given RGB, summed over the three
        // channels; the shifts and masks take its red, green and blue bytes.
        Func<int, int> area = rgb => Enumerable.Range(0, chart.Width * chart.Height).Select(i => chart.GetPixel(i % chart.Width, i / chart.Width))
            .Count(c => Math.Abs(c.R - (rgb >> 16)) + Math.Abs(c.G - (rgb >> 8 & 255)) + Math.Abs(c.B - (rgb & 255)) < 48);
        // North's 120 against South's 30 is 4 to 1; the range allows for JPEG noise and slice
        // edges.
        Assert.InRange(area(0x2E75B6) / (double)area(0x9DC3E6), 3.5, 4.5);
    }

    [Fact]
    public void DrillthroughTableExportsToExcelByItsColumnIds()
    {
        // Row values are keyed by the column Id, while the headers show the Name.
        string report = "<Table><Columns><Column Id='_Product_' Name='[Product]' DataType='String'/><Column Id='_Amount_' Name='[Amount]' DataType='Double'/></Columns>"
            + "<Rows><Row _Product_='Road Bike' _Amount_='100'/></Rows></Table>";
        WebHeaderCollection headers;
        string xls = Print(Login(), "Action=DrillThroughExcel", report, out headers);
        Assert.Contains("<th>[Product]</th>", xls);
        Assert.Contains("<td>Road Bike</td>", xls);
        Assert.Contains("<td>100</td>", xls);
        // The download name is fixed, whatever the table.
        Assert.Equal("attachment; filename=\"Cyrefen Drill Through.xls\"", headers["Content-Disposition"]);
    }

    [Fact]
    public void PublishedDashboardIsWrittenUnderResourcesAndMailedIntoThePickupFolder()
    {
        // A unique report name gives this run its own PDF file and attachment name.
        string name = "print" + Guid.NewGuid().ToString("N");
        string file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../Web/Resources/" + name + ".pdf");
        string report = "<Dashboard ReportName='" + name + "'><Publish Subject='Board'><Recipients><Recipient Email='a@b.example' Name='A'/></Recipients></Publish>"
            + "<DashboardItems><DashboardItem Id='1' Name='Regions' Type='Set' DataSourceId='8' PrintGrid='1'>"
            + "<Columns><Column FieldName='region' Name='Region'/></Columns></DashboardItem></DashboardItems>"
            + "<DataCache><DashData Id='8'><Table><Rows><Row region='East'/></Rows></Table></DashData></DataCache></Dashboard>";
        WebHeaderCollection headers;
        // Starts empty so the finally block has nothing to delete if an assertion fails before the
        // search.
        string[] mails = new string[0];
        try
        {
            // With a Publish element, the page mails the PDF rather than returning it, and the
            // body is only the queue message.
            Assert.Equal("Email was queued to disk", Print(Login(), "Action=Dashboard&Mode=Pdf", report, out headers));
            byte[] pdf = File.ReadAllBytes(file);
            Assert.Contains("(East) Tj", Encoding.GetEncoding("ISO-8859-1").GetString(pdf));
            // the mail in the pickup folder of Web/web.config's mail settings, with the PDF attached
            mails = Directory.GetFiles("/tmp/miverix-mail").Where(m => File.ReadAllText(m).Contains("filename=" + name + ".pdf")).ToArray();
            string mail = File.ReadAllText(Assert.Single(mails));
            Assert.Contains("To: \"A\" <a@b.example>", mail);
            Assert.Contains("Subject: Board", mail);
            // 48 bytes make exactly 64 Base64 characters with no padding, so they match the start
            // of the attachment's encoding in the mail.
            Assert.Contains(Convert.ToBase64String(pdf, 0, 48), mail);
        }
        finally
        {
            // File.Delete does nothing for a missing file, so this also works when the PDF was
            // never written.
            File.Delete(file);
            foreach (string m in mails) File.Delete(m);
        }
    }
}
