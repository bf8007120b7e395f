/*
 * Sends OLAP requests as XML bodies to the interface pages and reads back XML: cube lists and
 * definitions, member navigation and search, criteria run into cellsets, scalars, cell actions and
 * drill-through. The sample cube gives fixed cell values: Bikes has 450 in 2023 and 250 in 2024,
 * Clothing has 30 and 62.5. So the column totals are 480 and 312.5, and the grand total is 792.5.
 * Criteria and Axes build the criteria XML that the viewers post, M wraps one member, and Cells
 * reads back every cell value.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml;
using MIVERIX.Operational.Authorisation;
using Xunit;

/// <summary>
/// The OLAP actions of HTTP_Interfaces.aspx and HTTP_ExternalInterfaces.aspx against the Analysis Services stand-in
/// (scripts/start-olap.sh; XMLA_PORT, XMLA_CATALOGS), on the stand-in's sample catalog stubs/AnalysisServices/sample/Sales.xml:
/// each test writes it into the served folder and adds its own data source (provider 102) pointing at it.
/// </summary>
public class OlapTests
{
    /// <summary>
    /// The '&amp;' of each key part is written as &amp;amp; because these names go straight into
    /// XML attribute text; the parsed attribute holds a plain '&amp;'.
    /// </summary>
    const string Bikes = "[Product].[Products].[Category].&amp;[1]", Clothing = "[Product].[Products].[Category].&amp;[2]";
    const string Y2023 = "[Time].[Calendar].[Year].&amp;[2023]", Y2024 = "[Time].[Calendar].[Year].&amp;[2024]", Amount = "[Measures].[Amount]";

    /// <summary>
    /// Copies the sample catalog into the served folder (/tmp/miverix-olap when XMLA_CATALOGS is
    /// unset) and adds a provider-102 data source whose address uses XMLA_PORT, 8081 when unset.
    /// Earlier olaptest rows are deleted first so they do not pile up. The new id is returned as a
    /// string for the XML attributes.
    /// </summary>
    static string NewDataSource()
    {
        string folder = Environment.GetEnvironmentVariable("XMLA_CATALOGS") ?? "/tmp/miverix-olap";
        Directory.CreateDirectory(folder);
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/AnalysisServices/sample/Sales.xml"), Path.Combine(folder, "Sales.xml"), true);
        string cs = "Data Source=http://127.0.0.1:" + (Environment.GetEnvironmentVariable("XMLA_PORT") ?? "8081")
            + "/olap/msmdpump.dll;Initial Catalog=Sales;User ID=x;Password=x";
        Site.Sql("delete from datasources where name like 'olaptest%'");
        return Convert.ToString(Site.Sql("insert into datasources (name, provider, connectionstring) values (@p0, 102, @p1) returning id",
            "olaptest" + Guid.NewGuid().ToString("N"), cs));
    }

    /// <summary>
    /// Each call makes a new worker. olapSecurity, empty by default, goes into the user's
    /// userolapsecurity column before login; the security test passes a category member there.
    /// </summary>
    static string Login(string olapSecurity = "")
    {
        Site.Register(true);
        string user = Site.NewUser((int)Account.enUserTypes.Worker);
        Site.Sql("update users set userolapsecurity = @p0 where username = @p1", olapSecurity, user);
        return Site.Login(user, "pw");
    }

    /// <summary>
    /// The action is pasted after "?Action=", so callers append further query parameters to it, as
    /// the external login does with U and P; a null body sends a GET.
    /// </summary>
    static XmlElement Post(string page, string action, string sid, string body)
    {
        XmlDocument doc = new XmlDocument();
        doc.LoadXml(Site.Text(Site.Get(page + "?Action=" + action, sid, body == null ? "GET" : "POST", body, "text/xml")));
        return doc.DocumentElement;
    }

    /// <summary>
    /// Columns and rows are each wrapped in one Set. A null rows leaves out the yAxis, and a null
    /// slicer leaves out the Slicers element, which the tests do when Amount is already on an axis.
    /// </summary>
    static string Criteria(string ds, string columns, string rows, string slicer = "[Measures].[Amount]") =>
        Axes(ds, "<Set>" + columns + "</Set>", rows == null ? null : "<Set>" + rows + "</Set>", slicer);

    // a criteria of the given xAxis and yAxis content (no yAxis when null)
    static string Axes(string ds, string xAxis, string yAxis, string slicer = "[Measures].[Amount]") =>
        "<Criteria DataSource='" + ds + "' Cube='Sales'><xAxis>" + xAxis + "</xAxis>" + (yAxis == null ? "" : "<yAxis>" + yAxis + "</yAxis>")
        + (slicer == null ? "" : "<Slicers><Slicer>" + M(slicer) + "</Slicer></Slicers>") + "</Criteria>";

    static string M(string uniqueName) => "<Member UniqueName='" + uniqueName + "'/>";

    /// <summary>
    /// Turns an XML-escaped unique name into the form it takes in MDX text, for comparing with the
    /// MDX the server sends back.
    /// </summary>
    static string Mdx(string uniqueName) => uniqueName.Replace("&amp;", "&");

    /// <summary>
    /// Every Cell in document order. With two axes this goes row by row, so Bikes 2023, Bikes 2024,
    /// Clothing 2023 and Clothing 2024 give 450, 250, 30, 62.5.
    /// </summary>
    static string[] Cells(XmlElement cellset) =>
        cellset.SelectNodes("//Cell").Cast<XmlElement>().Select(c => c.GetAttribute("Value")).ToArray();

    [Fact]
    public void CubeListShowsTheCubesOfEachOlapDataSource()
    {
        string ds = NewDataSource();
        XmlElement list = Post("HTTP_Interfaces.aspx", "GetCubes", Login(), null);
        // Cubes are grouped under their data source, found here by the id just added.
        XmlElement cube = (XmlElement)list.SelectSingleNode("DataSource[@Id='" + ds + "']/Cubes/Cube");
        Assert.Equal("Sales", cube.GetAttribute("Name"));
        Assert.Equal("Sales by product and month", cube.GetAttribute("Description"));
    }

    [Fact]
    public void CubeDefinitionHasTheDimensionsWithTheirHierarchiesAndLevels()
    {
        string ds = NewDataSource();
        XmlElement cube = Post("HTTP_Interfaces.aspx", "GetCubeDef", Login(), "<C DataSource='" + ds + "' Cube='Sales'/>");
        // Every hierarchy in document order, Measures first; Products has three levels, including
        // (All).
        Assert.Equal(new[] { "[Measures]", "[Product].[Products]", "[Product].[Category]", "[Time].[Calendar]" },
            cube.SelectNodes("Dimension/Hierarchy/@UniqueName").Cast<XmlNode>().Select(a => a.Value));
        Assert.Equal(new[] { "(All)", "Category", "Product" },
            cube.SelectNodes("Dimension[@Id='Products']/Hierarchy/Levels/Level/@Name").Cast<XmlNode>().Select(a => a.Value));
        // Color is a member property of the Product level.
        Assert.Equal("[Product].[Products].[Product].[Color]", ((XmlElement)cube.SelectSingleNode("//Level[@Name='Product']/Properties/Property")).GetAttribute("UniqueName"));
        Assert.Equal("Amount", ((XmlElement)cube.SelectSingleNode("Dimension[@Id='Measures']/Hierarchy/Members/Member")).GetAttribute("Name"));
    }

    [Fact]
    public void MemberChildrenAndParentFollowTheHierarchy()
    {
        string ds = NewDataSource(), sid = Login();
        XmlElement bikes = Post("HTTP_Interfaces.aspx", "GetMemberChildren", sid, "<C DataSource='" + ds + "' Cube='Sales' UID='" + Bikes + "'/>");
        // Bikes' children are its two products, in catalog order.
        Assert.Equal(new[] { "Road Bike", "Mountain Bike" }, bikes.SelectNodes("Member/@Name").Cast<XmlNode>().Select(a => a.Value));
        XmlElement parent = Post("HTTP_Interfaces.aspx", "GetMemberParent", sid,
            "<C DataSource='" + ds + "' Cube='Sales' UID='[Product].[Products].[Product].&amp;[21]'/>");
        // The UniqueName is read from a parsed attribute, so it shows a plain '&'.
        Assert.Equal("[Product].[Products].[Category].&[2]", parent.GetAttribute("UniqueName"));
    }

    [Fact]
    public void MemberSearchFindsTheMembersOfALevelByTheirNameAsLeaves()
    {
        string ds = NewDataSource();
        // FilterType 3 on Name with the value 'Bike' finds both products whose names include
        // "Bike"; start and count ask for up to ten members from the first.
        XmlElement found = Post("HTTP_Interfaces.aspx", "FindMember", Login(), "<F DataSource='" + ds + "'><S Cube='Sales' Level='[Product].[Products].[Product]'"
            + " start='0' count='10'><MemberFilter PropertyName='Name' FilterType='3' Value='Bike'/></S></F>");
        Assert.Equal(new[] { "Road Bike", "Mountain Bike" }, found.SelectNodes("Member/@Name").Cast<XmlNode>().Select(a => a.Value));
        // Members of the lowest level come back with Leaf 1.
        Assert.Equal(new[] { "1", "1" }, found.SelectNodes("Member/@Leaf").Cast<XmlNode>().Select(a => a.Value));
    }

    [Fact]
    public void CriteriaOfTwoDimensionsReturnsTheSumsOfTheFacts()
    {
        string ds = NewDataSource();
        // Years on columns, categories on rows and Amount as slicer give four cells, row by row.
        XmlElement cellset = Post("HTTP_Interfaces.aspx", "ExecCriteria", Login(), Criteria(ds, M(Y2023) + M(Y2024), M(Bikes) + M(Clothing)));
        Assert.Equal(new[] { "Bikes", "Clothing" }, cellset.SelectNodes("yAxis/Set/Member/@Name").Cast<XmlNode>().Select(a => a.Value));
        Assert.Equal(new[] { "450", "250", "30", "62.5" }, Cells(cellset));
    }

    [Fact]
    public void NestedSetsOfAnAxisAreCrossJoinedWithEachLevelNamedOnce()
    {
        string ds = NewDataSource(), sid = Login();
        // The nested Set is cross-joined with the categories before it, giving Bikes×2023,
        // Bikes×2024, Clothing×2023 and Clothing×2024. Each meets the one Amount column, so the
        // cells equal the grid above and each level is named once.
        XmlElement rows = Post("HTTP_Interfaces.aspx", "ExecCriteria", sid, Criteria(ds, M(Amount), M(Bikes) + M(Clothing) + "<Set>" + M(Y2023) + M(Y2024) + "</Set>", null));
        Assert.Equal(new[] { "Category", "Year" }, rows.SelectNodes("yAxis/Levels/Dimension/Level/@Name").Cast<XmlNode>().Select(a => a.Value));
        Assert.Equal(new[] { "450", "250", "30", "62.5" }, Cells(rows));
        // On columns, the years are cross-joined with the Set holding Amount, giving two columns
        // for the one Bikes row; the measures appear as a level named MeasuresLevel.
        XmlElement columns = Post("HTTP_Interfaces.aspx", "ExecCriteria", sid, Criteria(ds, M(Y2023) + M(Y2024) + "<Set>" + M(Amount) + "</Set>", M(Bikes), null));
        Assert.Equal(new[] { "Year", "MeasuresLevel" }, columns.SelectNodes("xAxis/Levels/Dimension/Level/@Name").Cast<XmlNode>().Select(a => a.Value));
        Assert.Equal(new[] { "450", "250" }, Cells(columns));
    }

    [Fact]
    public void ANestedSetAfterAFlatSetAndTheSetOfATupleAreCrossJoined()
    {
        string ds = NewDataSource(), sid = Login();
        // The first Set holds the tuple (Bikes, 2023), which is 450. After the ' + ' operand,
        // Clothing is cross-joined with the nested {2024}, which is 62.5. The rows are the union
        // of the two.
        XmlElement union = Post("HTTP_Interfaces.aspx", "ExecCriteria", sid, Axes(ds, "<Set>" + M(Amount) + "</Set>", "<Set><Tuple>" + M(Bikes) + M(Y2023)
            + "</Tuple></Set><Operand Value=' + '/><Set>" + M(Clothing) + "<Set>" + M(Y2024) + "</Set></Set>", null));
        Assert.Equal(new[] { "450", "62.5" }, Cells(union));
        // A Set inside a Tuple is cross-joined with the tuple's member: Bikes with 2023 and 2024
        // gives 450 and 250.
        XmlElement tuple = Post("HTTP_Interfaces.aspx", "ExecCriteria", sid, Axes(ds, "<Set>" + M(Amount) + "</Set>", "<Tuple>" + M(Bikes) + "<Set>" + M(Y2023) + M(Y2024) + "</Set></Tuple>", null));
        Assert.Equal(new[] { "450", "250" }, Cells(tuple));
    }

    [Fact]
    public void SumsOfASetAndOfATupleAreDefinedOverEachOfTheirMembersOnce()
    {
        string ds = NewDataSource(), sid = Login();
        // Sum='1' adds a member named Total to the Products hierarchy over the set. It comes
        // first: 480 = 450 + 30 for 2023, then Bikes and Clothing. The MDX has to define it with
        // aggregate over the set's members.
        XmlElement set = Post("HTTP_Interfaces.aspx", "ExecCriteria", sid, Axes(ds, "<Set>" + M(Y2023) + "</Set>",
            "<Set Sum='1' Dimension='[Product].[Products]' Name='Total'>" + M(Bikes) + M(Clothing) + "</Set>"));
        Assert.Equal(new[] { "480", "450", "30" }, Cells(set));
        Assert.Contains("'aggregate({" + Mdx(Bikes) + "," + Mdx(Clothing) + "})'", set.SelectSingleNode("MDX").InnerText);
        // A summed Tuple is defined with sum over its members instead; only the MDX is checked
        // here.
        XmlElement tuple = Post("HTTP_Interfaces.aspx", "ExecCriteria", sid, Axes(ds, "<Set>" + M(Amount) + "</Set>",
            "<Tuple Sum='1' Dimension='[Time].[Calendar]' Name='All years'>" + M(Bikes) + "</Tuple>", null));
        Assert.Contains("'sum({" + Mdx(Bikes) + "})'", tuple.SelectSingleNode("MDX").InnerText);
    }

    [Fact]
    public void AGridOfOnlyAColumnAxisReturnsItsCells()
    {
        string ds = NewDataSource(), sid = Login();
        // With no yAxis, each year's cell totals all categories: 480 and 312.5. The scalar of an
        // MDX query with only a column axis adds its cells: 700 for Bikes plus 92.5 for Clothing
        // is 792.5.
        Assert.Equal(new[] { "480", "312.5" }, Cells(Post("HTTP_Interfaces.aspx", "ExecCriteria", sid, Criteria(ds, M(Y2023) + M(Y2024), null))));
        XmlElement cell = Post("HTTP_Interfaces.aspx", "ExecMDXRetScalar", sid, "<M DataSource='" + ds
            + "' Source='select {" + Bikes + ", " + Clothing + "} on columns from [Sales]'/>");
        Assert.Equal("792.5", cell.GetAttribute("Value"));
    }

    [Fact]
    public void UsersOlapSecurityFiltersTheCriteria()
    {
        string ds = NewDataSource();
        // The user's security allows only the Clothing category, so the years give 30 and 62.5
        // instead of the totals 480 and 312.5.
        XmlElement cellset = Post("HTTP_Interfaces.aspx", "ExecCriteria", Login("[Product].[Products].[Category].&[2]"),
            Criteria(ds, M(Y2023) + M(Y2024), M("[Measures].[Amount]"), null));
        Assert.Equal(new[] { "30", "62.5" }, Cells(cellset));
    }

    [Fact]
    public void ExternalCallerRunsACriteriaWithTheSessionOfItsLogin()
    {
        string ds = NewDataSource();
        Site.Register(true);
        string user = Site.NewUser((int)Account.enUserTypes.Worker);
        // The external login answers with a SID, which later calls pass in the query rather than
        // as a session, so Post gets null for sid.
        string sid = Post("HTTP_ExternalInterfaces.aspx", "Login&U=" + user + "&P=pw", null, null).GetAttribute("SID");
        // Clothing in 2024 alone: 62.5.
        XmlElement cellset = Post("HTTP_ExternalInterfaces.aspx", "ExecCriteria2&SID=" + sid, null, Criteria(ds, M(Y2024), M(Clothing)));
        Assert.Equal(new[] { "62.5" }, Cells(cellset));
    }

    [Fact]
    public void MdxScalarAddsTheCells()
    {
        string ds = NewDataSource();
        // Amount on columns and both categories on rows: 700 + 92.5 = 792.5.
        XmlElement cell = Post("HTTP_Interfaces.aspx", "ExecMDXRetScalar", Login(), "<M DataSource='" + ds
            + "' Source='select {[Measures].[Amount]} on columns, {" + Bikes + ", " + Clothing + "} on rows from [Sales]'/>");
        Assert.Equal("792.5", cell.GetAttribute("Value"));
    }

    [Fact]
    public void CriteriaScalarOfACellsetWithoutCellsIsZeroWhenNullIsAllowed()
    {
        XmlDocument cellset = new XmlDocument();
        cellset.LoadXml("<Cellset><xAxis/><yAxis/></Cellset>");
        // The server is built directly with no data source. The scalar of a cellset with no cells
        // is "0" when null is allowed and "" when not.
        MIVERIX.SYVELIN.Analysis.AnalysisServer server = new MIVERIX.SYVELIN.Analysis.AnalysisServer(Guid.Empty);
        Assert.Equal("0", server.ExecCriteriaretScalar(cellset, true));
        Assert.Equal("", server.ExecCriteriaretScalar(cellset, false));
    }

    [Fact]
    public void CellActionsAreTheCubesUrlAndDrillthroughWhoseRunGivesTheCellsFacts()
    {
        string ds = NewDataSource(), sid = Login();
        // The cell is product 21 in 2024; the drill row below shows that product to be Jersey.
        XmlElement actions = Post("HTTP_Interfaces.aspx", "GetMatrixActions", sid, "<C DataSource='" + ds + "' Cube='Sales'><Cell>"
            + M("[Product].[Products].[Product].&amp;[21]") + M(Y2024) + "</Cell></C>");
        // Action type 1 is the cube's URL action, with the product's name filled in.
        Assert.Equal("http://127.0.0.1/products?name=Jersey", ((XmlElement)actions.SelectSingleNode("Action[@Type='1']")).GetAttribute("Content"));
        // Type 256 is drill-through, whose content is an MDX DRILLTHROUGH statement over the
        // cell's tuple.
        XmlElement drill = (XmlElement)actions.SelectSingleNode("Action[@Type='256']");
        Assert.Equal("DRILLTHROUGH SELECT ([Product].[Products].[Product].&[21],[Time].[Calendar].[Year].&[2024]) ON 0 FROM [Sales]", drill.GetAttribute("Content"));

        // The statement is re-escaped with &amp; because it goes into an XML attribute again.
        XmlElement table = Post("HTTP_Interfaces.aspx", "ExMatrixActions", sid, "<A DataSource='" + ds + "' Type='256' Content='"
            + drill.GetAttribute("Content").Replace("&", "&amp;") + "'/>");
        XmlElement row = (XmlElement)table.SelectSingleNode("Rows/Row");
        // One fact row of product, month and amount, in attribute order; its 35 is part of
        // Clothing's 62.5 for 2024.
        Assert.Equal(new[] { "Jersey", "February 2024", "35" }, row.Attributes.Cast<XmlAttribute>().Select(a => a.Value));
    }

    [Fact]
    public void DrillthroughOfACriteriaReturnsTheFactRowsOfItsCell()
    {
        string ds = NewDataSource();
        // The cell of Bikes in 2023 has three fact rows, 100 + 150 + 200 = 450: two for Road Bike
        // and one for Mountain Bike.
        XmlElement table = Post("HTTP_Interfaces.aspx", "DrillThrough", Login(), Criteria(ds, M(Y2023), M(Bikes)));
        Assert.Equal(new[] { "100", "150", "200" }, table.SelectNodes("Rows/Row/@_Fact_Sales_._Amount_").Cast<XmlNode>().Select(a => a.Value));
        Assert.Equal(new[] { "Road Bike", "Road Bike", "Mountain Bike" }, table.SelectNodes("Rows/Row/@__Product_._Product_").Cast<XmlNode>().Select(a => a.Value));
    }
}
