using System;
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
/// XMLA_CATALOGS) on the sample catalog Olap/Sales.xml.
/// </summary>
public class PrintTests
{
    const string Page = "MIVERIXAnalysis/Export/Print_Analisys_Export.aspx";

    static string Login()
    {
        Site.Register(true);
        return Site.Login(Site.NewUser((int)Account.enUserTypes.Worker), "pw");
    }

    /// <summary>Caches the report and asks the page for it; the response body (Latin-1) and its Content-Disposition.</summary>
    static string Print(string sid, string query, string report, out string disposition)
    {
        XmlDocument key = new XmlDocument();
        key.LoadXml(Site.Text(Site.Get("HTTP_Interfaces.aspx?Action=ChacheData", sid, "POST", report, "text/xml")));
        using (HttpWebResponse r = Site.Get(Page + "?" + query + "&Key=" + key.DocumentElement.GetAttribute("Key"), sid))
        using (MemoryStream ms = new MemoryStream())
        {
            r.GetResponseStream().CopyTo(ms);
            disposition = r.Headers["Content-Disposition"];
            return Encoding.GetEncoding("ISO-8859-1").GetString(ms.ToArray());
        }
    }

    [Fact]
    public void OlapReportRunsItsCriteriaIntoPdfAndExcel()
    {
        string folder = Environment.GetEnvironmentVariable("XMLA_CATALOGS") ?? "/tmp/miverix-olap";
        Directory.CreateDirectory(folder);
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../Olap/Sales.xml"), Path.Combine(folder, "Sales.xml"), true);
        Site.Sql("delete from datasources where name like 'printtest%'");
        object ds = Site.Sql("insert into datasources (name, provider, connectionstring) values (@p0, 102, @p1) returning id", "printtest" + Guid.NewGuid().ToString("N"),
            "Data Source=http://127.0.0.1:" + (Environment.GetEnvironmentVariable("XMLA_PORT") ?? "8081") + "/olap/msmdpump.dll;Initial Catalog=Sales;User ID=x;Password=x");
        string report = "<Olap ReportName='Sales olap' DataSourceId='" + ds + "'><xmlCriteria Cube='Sales'>"
            + "<xAxis><Set><Member UniqueName='[Time].[Calendar].[Year].&amp;[2023]'/><Member UniqueName='[Time].[Calendar].[Year].&amp;[2024]'/></Set></xAxis>"
            + "<yAxis><Set><Member UniqueName='[Product].[Products].[Category].&amp;[1]'/><Member UniqueName='[Product].[Products].[Category].&amp;[2]'/></Set></yAxis>"
            + "<Slicers><Slicer><Member UniqueName='[Measures].[Amount]'/></Slicer></Slicers></xmlCriteria><ChartParams ChartTemplate='Column'/></Olap>";
        string sid = Login(), disposition;

        string pdf = Print(sid, "Action=Olap&Mode=Pdf", report, out disposition);
        Assert.StartsWith("%PDF-", pdf);
        Assert.Contains("(Clothing) Tj", pdf);
        Assert.Contains("(450.00) Tj", pdf);
        Assert.Contains("/Subtype /Image", pdf);
        Assert.Equal("attachment; filename=\"Sales olap.pdf\"", disposition);

        string xls = Print(sid, "Action=Olap&Mode=Excel", report, out disposition);
        Assert.Contains("<th>Clothing</th>", xls);
        Assert.Contains("<td>62.50</td>", xls);
        Assert.Equal("attachment; filename=\"Sales olap.xls\"", disposition);
    }

    [Fact]
    public void DashboardPrintsItsItemsAsSlidesOfChartsAndTables()
    {
        string report = "<Dashboard ReportName='Board'><DashboardDataSources><DashboardDataSource Id='8' DataSourceType='SQL'/></DashboardDataSources>"
            + "<DashboardItems><DashboardItem Id='1' Name='Regions' Type='Set' DataSourceId='8' PrintChart='1' PrintGrid='1' ChartTemplate='Pie'><ChartParams/>"
            + "<Columns><Column FieldName='region' Name='Region' ChartCaption='1'/><Column FieldName='amount' Name='Amount' Chart='1'/></Columns></DashboardItem></DashboardItems>"
            + "<DataCache><DashData Id='8' SG='1'><Table><Rows><Row region='East' amount='30'/><Row region='West' amount='45'/></Rows></Table></DashData></DataCache></Dashboard>";
        string disposition;
        XmlDocument pres = new XmlDocument();
        pres.LoadXml(Print(Login(), "Action=Dashboard&Mode=PowerPoint", report, out disposition).TrimStart('\u00EF', '\u00BB', '\u00BF'));

        Assert.Equal("attachment; filename=Board.ppt", disposition);
        Assert.Equal(2, pres.SelectNodes("Presentation/Slide").Count);
        Assert.Equal(new[] { "Region", "Amount", "East", "30", "West", "45" },
            pres.SelectNodes("Presentation/Slide[2]/Table/Row/Cell").Cast<XmlNode>().Select(c => c.InnerText));
        string picture = ((XmlElement)pres.SelectSingleNode("Presentation/Slide[1]/PictureFrame")).GetAttribute("Picture");
        byte[] png = Convert.FromBase64String(pres.SelectSingleNode("Presentation/Picture[@Id='" + picture + "']").InnerText);
        Assert.Equal("PNG", Encoding.ASCII.GetString(png, 1, 3));
    }

    [Fact]
    public void DatasetPrintsToPdfWithItsTableAndChart()
    {
        string report = "<Table Name='Sales by region' ChartTemplate='Column' EnableCharting='1'><Columns>"
            + "<Column FieldName='Region' Name='Region' ChartCaption='1'/><Column FieldName='Sales' Name='Sales' Chart='1'/></Columns>"
            + "<Rows><Row Region='North' Sales='120'/><Row Region='South' Sales='80'/></Rows><ChartParams/></Table>";
        string disposition;
        string pdf = Print(Login(), "Action=DataSetPDF", report, out disposition);
        Assert.StartsWith("%PDF-", pdf);
        Assert.Contains("(Sales by region) Tj", pdf);
        Assert.Contains("(South) Tj", pdf);
        Assert.Contains("/Subtype /Image", pdf);
        Assert.EndsWith("%%EOF\n", pdf);
    }

    [Fact]
    public void DrillthroughTableExportsToExcelByItsColumnIds()
    {
        string report = "<Table><Columns><Column Id='_Product_' Name='[Product]' DataType='String'/><Column Id='_Amount_' Name='[Amount]' DataType='Double'/></Columns>"
            + "<Rows><Row _Product_='Road Bike' _Amount_='100'/></Rows></Table>";
        string disposition;
        string xls = Print(Login(), "Action=DrillThroughExcel", report, out disposition);
        Assert.Contains("<th>[Product]</th>", xls);
        Assert.Contains("<td>Road Bike</td>", xls);
        Assert.Contains("<td>100</td>", xls);
        Assert.Equal("attachment; filename=\"Cyrefen Drill Through.xls\"", disposition);
    }

    [Fact]
    public void PublishedDashboardIsWrittenUnderResources()
    {
        string name = "print" + Guid.NewGuid().ToString("N");
        string file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../Web/Resources/" + name + ".pdf");
        string report = "<Dashboard ReportName='" + name + "'><Publish OpenLocal='1' Subject='Board'><Recipients><Recipient Email='a@b.example' Name='A'/></Recipients></Publish>"
            + "<DashboardItems><DashboardItem Id='1' Name='Regions' Type='Set' DataSourceId='8' PrintGrid='1'>"
            + "<Columns><Column FieldName='region' Name='Region'/></Columns></DashboardItem></DashboardItems>"
            + "<DataCache><DashData Id='8'><Table><Rows><Row region='East'/></Rows></Table></DashData></DataCache></Dashboard>";
        string disposition;
        try
        {
            Assert.Equal("", Print(Login(), "Action=Dashboard&Mode=Pdf", report, out disposition));
            string pdf = Encoding.GetEncoding("ISO-8859-1").GetString(File.ReadAllBytes(file));
            Assert.StartsWith("%PDF-", pdf);
            Assert.Contains("(East) Tj", pdf);
        }
        finally { File.Delete(file); }
    }
}
