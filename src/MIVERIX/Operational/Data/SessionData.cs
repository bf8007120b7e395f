/*
 * Reads and writes per-session key/value strings through two stored procedures, passing the
 * session key and the key to each. getData returns the scalar the read procedure yields, and both
 * saveData overloads run the same write procedure. The object overload differs only in casting its
 * value to string first.
 */
using System;
using System.Data;
using System.Data.SqlClient;

using MIVERIX.Data;

namespace MIVERIX.Operational.Data
{
	public class SessionData
	{
		public SessionData()
		{
		}

		public static string getData(Guid sessionKey, string key)
		{
			string proc = "stp_getSessionData";

			SqlParameter[] sqlparams = new SqlParameter[2];

			sqlparams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			sqlparams[1] = SQLDal.makeParam("@key", SqlDbType.NVarChar, key);

			// A direct cast, not a conversion, so any scalar that is neither a string nor null
			// throws InvalidCastException.
			return (string)SQLDal.execSPRetScalar(proc, sqlparams);
		}

		public static void saveData(Guid sessionKey, string key, object value)
		{
			string proc = "stp_setSessionData";

			SqlParameter[] sqlparams = new SqlParameter[3];

			sqlparams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			sqlparams[1] = SQLDal.makeParam("@key", SqlDbType.NVarChar, key);
			// The cast lets null through but throws InvalidCastException for any non-string value,
			// such as a boxed int.
			sqlparams[2] = SQLDal.makeParam("@value", SqlDbType.NVarChar, (string)value);
			SQLDal.execSP(proc, sqlparams);
		}

		public static void saveData(Guid sessionKey, string key, string value)
		{
			string proc = "stp_setSessionData";

			SqlParameter[] sqlparams = new SqlParameter[3];

			sqlparams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			sqlparams[1] = SQLDal.makeParam("@key", SqlDbType.NVarChar, key);
			sqlparams[2] = SQLDal.makeParam("@value", SqlDbType.NVarChar, value);
			SQLDal.execSP(proc, sqlparams);
		}
	}
}
