/*
 * Resolves a numeric data source id to a connection string by calling the
 * [_stp_getConnectionString] stored procedure through SQLDal with an @id parameter.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace MIVERIX.Data
{
	/// <summary>
	/// Summary description for SourcesMgr.
	/// </summary>
	internal class SourcesMgr
	{
		public static string getConnectionString(int dataSourceId, ref int provider)
		{
			string	cs = null;
			string	spName = "[_stp_getConnectionString]";			
			SqlDataReader dr;
			SqlParameter[] sqlParams = new SqlParameter[1];
			sqlParams[0] = SQLDal.makeParam("@id",SqlDbType.Int,dataSourceId); 
			dr = SQLDal.execSPRetDR(spName, sqlParams);
			try
			{
				// The first row supplies the connection string in column 0 and the provider number
				// in column 1; the finally block disposes the reader even if reading fails.
				dr.Read();
				cs = Convert.ToString(dr[0]);
				provider = Convert.ToInt32(dr[1]);
				dr.Close();
			}
			finally
			{
				if(dr!=null) dr.Dispose();
			}	
			return cs;
		}
		public static string getConnectionString(int dataSourceId)
		{
			string	spName = "[_stp_getConnectionString]";
			SqlParameter[] sqlParams = new SqlParameter[1];
			sqlParams[0] = SQLDal.makeParam("@id",SqlDbType.Int,dataSourceId); 
			return (string)SQLDal.execSPRetScalar(spName, sqlParams);
		}
	}
}
