/*
 * Wraps the user data stored procedures, passing the session key on every call. Reads come in two
 * shapes over the same read procedure: the getData overloads return its result as a stream, and
 * the getData2 overloads return a single scalar cast to string. Each overload can look up by key
 * or by group id. The three-argument save overloads funnel into the five-parameter save with group
 * 0 and default false, and delete removes by key through its own procedure.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;

using MIVERIX.Data;

namespace MIVERIX.Operational.Data
{
	public class UserData
	{
		/// <summary>
		/// Returns the header procedure's result for one group id as a stream, without reading or
		/// parsing it here.
		/// </summary>
		public static Stream getGroupHeaders(Guid sessionKey, int groupId)
		{
			string proc = "stp_getUserDataGroupHeaders";

			SqlParameter[] sqlparams = new SqlParameter[2];

			sqlparams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			sqlparams[1] = SQLDal.makeParam("@groupId", SqlDbType.Int, groupId);

			return SQLDal.execSPRetStream(proc, sqlparams);			
		}

		public static Stream getData(Guid sessionKey, string key)
		{
			string proc = "stp_getUserData";

			SqlParameter[] sqlparams = new SqlParameter[2];

			sqlparams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			sqlparams[1] = SQLDal.makeParam("@key", SqlDbType.NVarChar, key);

			return SQLDal.execSPRetStream(proc, sqlparams);
		}

		public static Stream getData(Guid sessionKey, int groupId)
		{
			string proc = "stp_getUserData";

			SqlParameter[] sqlparams = new SqlParameter[3];

			sqlparams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			// The key is sent explicitly as null beside the group id, while the key overload sends
			// only two parameters to the same procedure.
			sqlparams[1] = SQLDal.makeParam("@key", SqlDbType.NVarChar, null);
			sqlparams[2] = SQLDal.makeParam("@groupId", SqlDbType.Int, groupId);

			return SQLDal.execSPRetStream(proc, sqlparams);
		}


		/// <summary>
		/// Same call as getData with a key, but returns the first scalar cast to string, so a
		/// non-string result throws InvalidCastException.
		/// </summary>
		public static string getData2(Guid sessionKey, string key)
		{
			string proc = "stp_getUserData";

			SqlParameter[] sqlparams = new SqlParameter[2];

			sqlparams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			sqlparams[1] = SQLDal.makeParam("@key", SqlDbType.NVarChar, key);

			return (string)SQLDal.execSPRetScalar(proc, sqlparams);
		}

		public static string getData2(Guid sessionKey, int groupId)
		{
			string proc = "stp_getUserData";

			SqlParameter[] sqlparams = new SqlParameter[3];

			sqlparams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			// As in the stream overload, the null key and the group id are the only differences
			// from the key lookup.
			sqlparams[1] = SQLDal.makeParam("@key", SqlDbType.NVarChar, null);
			sqlparams[2] = SQLDal.makeParam("@groupId", SqlDbType.Int, groupId);

			return (string)SQLDal.execSPRetScalar(proc, sqlparams);
		}

		/// <summary>
		/// The cast passes null but throws InvalidCastException for a non-string object before
		/// anything reaches the database.
		/// </summary>
		public static void save(Guid sessionKey, string key, object value )
		{
			save(sessionKey, 0, key, false, (string)value);
		}

		public static void save(Guid sessionKey, string key, string value)
		{
			save(sessionKey, 0, key, false, value);
		}

		/// <summary>
		/// Every save ends here. For example, save(k, "theme", "dark") arrives as groupId 0,
		/// default_ false, key "theme", value "dark".
		/// </summary>
		public static void save(Guid sessionKey, int groupId, string key, bool default_, string value)
		{
			string proc = "stp_setUserData";

			SqlParameter[] sqlparams = new SqlParameter[5];

			sqlparams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			sqlparams[1] = SQLDal.makeParam("@groupId", SqlDbType.Int, groupId);
			sqlparams[2] = SQLDal.makeParam("@key", SqlDbType.NVarChar, key);
			// The bool goes out as a SQL bit: true is sent as 1, false as 0.
			sqlparams[3] = SQLDal.makeParam("@default", SqlDbType.Bit, default_);
			sqlparams[4] = SQLDal.makeParam("@value", SqlDbType.NVarChar, value);
			SQLDal.execSP(proc, sqlparams);
		}

		public static void delete(Guid sessionKey, string key)
		{
			string proc = "stp_deleteUserData";

			SqlParameter[] sqlparams = new SqlParameter[2];

			sqlparams[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			sqlparams[1] = SQLDal.makeParam("@key", SqlDbType.NVarChar, key);
			SQLDal.execSP(proc, sqlparams);
		}

	}
}
