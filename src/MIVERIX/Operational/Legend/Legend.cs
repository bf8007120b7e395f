/*
 * Passes a session key and entity id, under the name stp_getLegend, to SQLDal.execSPRetStream and
 * returns the stream it gives back.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;

using MIVERIX.Data;

namespace MIVERIX.Operational.Legend
{
    public class Legend
    {
        private static string stp_getLegend = "stp_getLegend";

        public static Stream getLegend(Guid sessionKey, int entity)
        {
            string sql = Legend.stp_getLegend;
            SqlParameter[] parms = new SqlParameter[2];
            parms[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
            // The parameter name is kept exactly as written here; renaming it changes what SQLDal
            // is given.
            parms[1] = SQLDal.makeParam("@entitiyId", SqlDbType.Int, entity);

            return SQLDal.execSPRetStream(sql, parms);
        }
    }
}
