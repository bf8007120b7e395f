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
}
