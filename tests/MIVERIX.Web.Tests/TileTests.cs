using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Xunit;

/// <summary>The map tile cache page (006 TileCache_HTTP) of the started site, whose tile server is the tile stand-in.</summary>
public class TileTests
{
    const string Page = "GIS/Map/TileCache/TileCache_HTTP.aspx";

    static string CacheFolder()
    {
        string dir = AppDomain.CurrentDomain.BaseDirectory;
        while (!File.Exists(Path.Combine(dir, "Web", "web.config")))
            dir = Path.GetDirectoryName(dir.TrimEnd('/'));
        return Path.Combine(dir, "Web", "Resources", "TileCache");
    }

    static byte[] Bytes(HttpWebResponse response)
    {
        using (response)
        using (MemoryStream m = new MemoryStream())
        {
            response.GetResponseStream().CopyTo(m);
            return m.ToArray();
        }
    }

    [Fact]
    public void ATileIsFetchedAndCachedAndThenServedFromTheCache()
    {
        // a quadkey of zoom 16 that no earlier run has cached
        string quadkey = string.Concat(Guid.NewGuid().ToByteArray().Select(b => (char)('0' + b % 4)));
        string file = Path.Combine(CacheFolder(), "r0", "r" + quadkey + ".png");
        string query = Page + "?cms=r&al=0&mc=" + quadkey + "&dd=r&g=1";
        try
        {
            byte[] tile = Bytes(Site.Get(query));
            Assert.Equal(new byte[] { 137, 80, 78, 71 }, tile.Take(4));
            Assert.Equal(tile, File.ReadAllBytes(file));

            // what the cache holds comes back, and no new tile is fetched over it
            byte[] cached = Encoding.ASCII.GetBytes("cached copy");
            File.WriteAllBytes(file, cached);
            Assert.Equal(cached, Bytes(Site.Get(query)));
            Assert.Equal(cached, File.ReadAllBytes(file));
        }
        finally
        {
            File.Delete(file);
            if (!Directory.EnumerateFileSystemEntries(Path.GetDirectoryName(file)).Any())
                Directory.Delete(Path.GetDirectoryName(file));
        }
    }

    [Fact]
    public void ATileOfAnotherHostIsRefused()
    {
        // "#" ends the host early: http://r0.example.org#.ortho.tiles.virtualearth.net/tiles/r0.png
        Assert.Empty(Bytes(Site.Get(Page + "?cms=r&al=0.example.org%23&mc=0&dd=r&g=1")));
        Assert.False(Directory.Exists(Path.Combine(CacheFolder(), "r0.example.org#")));
    }
}
