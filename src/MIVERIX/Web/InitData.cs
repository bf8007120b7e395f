using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using MIVERIX.Operational.Data;
using MIVERIX.SYVELIN.Analysis;
using MIVERIX.SYVELIN.Entities;

namespace MIVERIX.Web
{
    /// <summary>
    /// Initialize the server connection to be copy to client view memory for next AJAX calls
    /// </summary>
    public struct InitData
    {
        /// <summary>
        /// The session identifier is copied to the client view memory so that it can be sent back
        /// with later AJAX calls.
        /// </summary>
        public string SessionId;
        
        
    }
}
