using System.Web;
using MIVERIX.Web;
using Xunit;

public class MiscTests
{
    [Fact]
    public void WebconfigReadersFallBackToTheirDefaults()
    {
        Assert.Equal("MIVERIX", Misc.GetStringValueFromWebconfig("ApplicationName", "Intellisys"));
        Assert.Equal("Intellisys", Misc.GetStringValueFromWebconfig("NoSuchKey", "Intellisys"));
        Assert.False(Misc.GetBoolValueFromWebconfig("TranslatePresentations", "true"));
        Assert.True(Misc.GetBoolValueFromWebconfig("CacheDictionary", "true"));
        Assert.True(Misc.GetBoolValueFromWebconfig("NoSuchKey", "true"));
    }

    [Fact]
    public void QueryStringReaderFallsBackToItsDefault()
    {
        HttpRequest request = new HttpRequest("", "http://localhost/ScreenEntityPage.aspx", "UID=12&WM=new");
        Assert.Equal(12, Misc.GetIntValueFromRequestQueryString(request, "UID", 0));
        Assert.Equal(0, Misc.GetIntValueFromRequestQueryString(request, "WM", 0));
        Assert.Equal(-1, Misc.GetIntValueFromRequestQueryString(request, "SI", -1));
    }
}
