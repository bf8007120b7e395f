/*
 * Serves map tile images through a disk cache. Query-string parts name a tile host and file, which
 * map to a folder under Resources/TileCache. On a cache miss the tile is downloaded into that
 * folder with WebClient, and in both cases Server.Transfer hands the stored file to the response.
 * IsInsideFolder and a host check must pass before any disk write or download. CreateProxy
 * separately installs a process-wide default proxy built from appSettings.
 */
using System;
using System.IO;
using System.Net;
using System.Configuration;

namespace MIVERIX.Web.GIS
{
    /// <summary>
    /// Сервис предзагрузки тайлов через HTTP
    /// </summary>
    public partial class GIS_TileCache_HTTP : System.Web.UI.Page
    {
        /// <summary>
        /// Загрузка страницы
        /// </summary>
        /// 
        protected void Page_Load(object sender, EventArgs e)
        {
            // cms and al together form both the host prefix and the cache subfolder, while cms and
            // mc form the file name.
            String params_cms = Request.QueryString["cms"];
            String params_al = Request.QueryString["al"];
            String params_mc = Request.QueryString["mc"];
            String params_dd = Request.QueryString["dd"];
            String params_g = Request.QueryString["g"];

            String url_fld = params_cms + params_al;
            // With cms="a", mc="0123" and dd="a" the name is "a0123.png", but with dd="b" it is
            // "a0123.jpeg".
            String url_file = params_cms + params_mc +
                ((params_cms == params_dd) ? ".png" : ".jpeg");
            
            // With al="1" the host becomes "a1.ortho.tiles.virtualearth.net", and g is passed
            // through unchanged.
            String url_value = string.Format("http://{0}.ortho.tiles.virtualearth.net/tiles/{1}?g={2}",
            url_fld, url_file, params_g);

            // The path is relative to this page's folder, and MapPath turns it into a physical
            // path.
            String url_path = "../../../Resources/TileCache";
            String cache_physical_path = Server.MapPath(url_path);

            if (!Directory.Exists(cache_physical_path))
            {
                //Указанный каталог кэширования плитки не найден
                Directory.CreateDirectory(cache_physical_path);
            }

            // file_path serves twice, joined to the physical cache root here and to url_path for
            // Server.Transfer.
            String file_path = string.Format("\\{0}\\{1}", url_fld, url_file);
            String file_physical_path = cache_physical_path + file_path;

            Response.ContentType = "image/jpeg";

            try
            {
                String directory_fld = cache_physical_path + string.Format("\\{0}", url_fld);

                // Parts containing ".." or rooted paths that leave the cache are dropped with an
                // empty response.
                if (!IsInsideFolder(cache_physical_path, directory_fld) ||
                    !IsInsideFolder(directory_fld, file_physical_path))
                {
                    return;
                }

                Uri tile_uri;
                // A folder name containing characters such as "/" or "@" can change the parsed
                // host, so it must still end in the tile domain.
                if (!Uri.TryCreate(url_value, UriKind.Absolute, out tile_uri) ||
                    !tile_uri.Host.EndsWith(".ortho.tiles.virtualearth.net", StringComparison.OrdinalIgnoreCase))
                {
                    return;
                }

                if (File.Exists(file_physical_path))
                {
                    //Файл уже есть
                    Server.Transfer(url_path + file_path);
                }
                else
                {
                    if (!Directory.Exists(directory_fld))
                    {
                        // Each host prefix gets its own subfolder, created on first use.
                        Directory.CreateDirectory(directory_fld);
                    }
                    using (WebClient webClient = new WebClient())
                    {
                        // The download writes straight to the final cache path, and any network or
                        // file error goes to the catch below.
                        webClient.DownloadFile(url_value, file_physical_path);
                    }

                    // Server.Transfer ends the request by throwing ThreadAbortException, which is
                    // why the catch leaves that case alone.
                    Server.Transfer(url_path + file_path);
                }
            }
            catch(Exception ex)
            {
                // a tile that could not be fetched or written is answered with an error status, not an empty image
                if (!(ex is System.Threading.ThreadAbortException))
                    Response.StatusCode = 500;
            }
        }

        private static bool IsInsideFolder(string baseFolder, string path)
        {
            // A separator is appended to the base, so "C:\cache" does not accept "C:\cache2\x",
            // and the comparison ignores case.
            string root = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return Path.GetFullPath(path).StartsWith(root, StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// Параметры подключения прокси-сервера
        /// </summary>
        internal static void CreateProxy()
        {
            // Any failure here, including an unparsable port, is swallowed, and the previous
            // global proxy stays in effect.
            try
            {
                string address = "203.0.113.21";
                string port = "8080";
                // the proxy account is web.config's (appSettings ProxyUserName, ProxyPassword, ProxyDomain)
                string user_name = ConfigurationManager.AppSettings["ProxyUserName"];
                string user_pwd = ConfigurationManager.AppSettings["ProxyPassword"];
                string user_domain = ConfigurationManager.AppSettings["ProxyDomain"];

                WebProxy proxy = new WebProxy(address, Int32.Parse(port));
                NetworkCredential credential = new NetworkCredential(user_name, user_pwd, user_domain);
                proxy.Credentials = credential;
                // This sets the default proxy for later web requests across the application,
                // WebClient downloads included.
                System.Net.GlobalProxySelection.Select = proxy;
            }
            catch (Exception) { }
        }
        #region Web Form Designer generated code
        protected override void OnInit(EventArgs e)
        {
            //	
            // CODEGEN_WEB_FORM_REQUIRED_METHOD_INVOCATION - This method call is required 
            //  by the ASP.NET Web Form Designer.
            //  Do not modify it using the code editor.
            //
            InitializeComponent();
            // InitializeComponent is empty, so base.OnInit holds the page's only initialization.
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
