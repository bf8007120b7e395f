/*
 * Reads and saves the cube, dimension and member permissions of one profile by passing a session
 * key and profile Id to stored procedures through SQLDal, returning their XML as streams.
 * getBranch and getMemberChildren rebuild the flat, Level-tagged member list into a nested tree
 * with the recursive appendChild, which moves nodes out of the loaded list as it places them. save
 * writes a permissions XML string back and reads nothing in return.
 */
using System;
using System.Data;
using System.Xml;
using System.Data.SqlClient;
using System.IO;

namespace MIVERIX.Data.AnalysisServices
{
	public class DatabasePermissions
	{
		public DatabasePermissions()
		{
		}
		public static Stream getCubes(Guid sessionKey, int profileId, int dataSourceId)
		{
			string procName = "stp_getProfileCubesPermissions_";
			SqlParameter[] param = new SqlParameter[3];
			param[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			param[1] = SQLDal.makeParam("@profileId", SqlDbType.Int, profileId);
			param[2] = SQLDal.makeParam("@dataSourceId", SqlDbType.Int, dataSourceId);

			return SQLDal.execSPRetStream(procName,param);
		}
		public static Stream getCubeSchema(Guid sessionKey, int profileId, int dataSourceId, int cubeId)
		{
			string procName = "stp_getProfileCubesPermissions";
			SqlParameter[] param = new SqlParameter[4];
			param[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			param[1] = SQLDal.makeParam("@profileId", SqlDbType.Int, profileId);
			param[2] = SQLDal.makeParam("@dataSourceId", SqlDbType.Int, dataSourceId);
			param[3] = SQLDal.makeParam("@cubeId", SqlDbType.Int, cubeId);

			return SQLDal.execSPRetStream(procName,param);
		}
		/// <summary>
		/// The cubeId of -1 is passed through unchanged; the getCubeSchema2 overload below does the
		/// same with its own procedure.
		/// </summary>
		public static Stream getCubeSchema(Guid sessionKey, int profileId, int dataSourceId)
		{
			return getCubeSchema(sessionKey, profileId, dataSourceId, -1);
		}
		/// <summary>
		/// Takes the same four parameters as getCubeSchema but calls a different procedure.
		/// </summary>
		public static Stream getCubeSchema2(Guid sessionKey, int profileId, int dataSourceId, int cubeId)
		{
			string procName = "stp_getProfileCubesPermissions2";
			SqlParameter[] param = new SqlParameter[4];
			param[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			param[1] = SQLDal.makeParam("@profileId", SqlDbType.Int, profileId);
			param[2] = SQLDal.makeParam("@dataSourceId", SqlDbType.Int, dataSourceId);
			param[3] = SQLDal.makeParam("@cubeId", SqlDbType.Int, cubeId);

			return SQLDal.execSPRetStream(procName,param);
		}
		public static Stream getCubeSchema2(Guid sessionKey, int profileId, int dataSourceId)
		{
			return getCubeSchema2(sessionKey, profileId, dataSourceId, -1);
		}
		
		/// <summary>
		/// The Hierarchy root is never attached to treeDom, and only its first child is returned.
		/// Any further top-level nodes are left behind, and an empty result gives null.
		/// </summary>
		public static XmlElement getBranch(Guid sessionKey, int profileId, int memberId, int depth)
		{
			XmlDocument treeDom = new XmlDocument();
			treeDom.Load(SQLDal.execSPRetStream("stp_getProfileMemberBranchPermissions",SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey),SQLDal.makeParam("@profileId", SqlDbType.Int, profileId),SQLDal.makeParam("@memberId", SqlDbType.Int, memberId),SQLDal.makeParam("@depth", SqlDbType.Int, depth)));
			XmlElement root = treeDom.CreateElement("Hierarchy");
			root.SetAttribute("Level",Convert.ToString(-1));

			appendChild(root, treeDom.DocumentElement, -1);
			
			return (XmlElement)root.FirstChild;
		}
		public static XmlElement getBranch(Guid sessionKey, int profileId, int memberId)
		{
			return getBranch(sessionKey, profileId, memberId, -1);
		}
		public static XmlElement getMemberChildren(Guid sessionKey, int profileId, int memberId)
		{
			// Depth 1 is passed to the branch procedure in place of the default -1.
			return getBranch(sessionKey, profileId, memberId, 1);
		}
		public static Stream getMemberParent(Guid sessionKey, int profileId, int memberId)
		{
			// The square brackets are T-SQL identifier quoting around the procedure name.
			string procName = "[stp_getProfileMemberParentPermissions]";
			SqlParameter[] param = new SqlParameter[3];
			param[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			param[1] = SQLDal.makeParam("@profileId", SqlDbType.Int, profileId);
			param[2] = SQLDal.makeParam("@memberId", SqlDbType.Int, memberId);

			return SQLDal.execSPRetStream(procName,param);
		}

		public static void save(Guid sessionKey, int profileId, int dataSourceId, string xml)
		{
			// Forwards to the ref overload, and the shown code never assigns xml, so the caller's
			// string is unchanged either way.
			save(sessionKey, profileId, dataSourceId, ref xml);
		}
		public static void save(Guid sessionKey, int profileId, int dataSourceId, ref string xml)
		{
			string procName = "stp_saveProfileCubesPermissions";
			SqlParameter[] param = new SqlParameter[4];
			param[0] = SQLDal.makeParam("@sessionKey", SqlDbType.UniqueIdentifier, sessionKey);
			param[1] = SQLDal.makeParam("@profileId", SqlDbType.Int, profileId);
			param[2] = SQLDal.makeParam("@dataSourceId", SqlDbType.Int, dataSourceId);
			param[3] = SQLDal.makeParam("@xml", SqlDbType.NText, xml);

			// Uses execSP rather than the stream variant, so nothing is read back from this call.
			SQLDal.execSP(procName, param);
		}

		/// <summary>
		/// level is the lowest Level a node must have to be placed under parent. Example with
		/// levels 0,1,0: the first 0 goes under the root, the 1 goes under it, and the second 0
		/// ends the inner call and becomes a second top-level node.
		/// </summary>
		private static void appendChild(XmlElement parent, XmlElement list, int level)
		{
			XmlElement node = (XmlElement)list.ChildNodes[0];
			while (node != null)
			{
				int ncurrlevel = Convert.ToInt32(node.GetAttribute("Level"));
				
				if (ncurrlevel >= level)
				{
					// Children must sit at least one level deeper than this node's own level, also
					// after a gap such as from 0 to 2. A node no deeper than this one ends the
					// recursion and is taken by the caller's loop.
					appendChild((XmlElement)parent.AppendChild(node), list, ncurrlevel+1);
					// AppendChild has moved node out of list, so the first remaining child is the
					// next node to place.
					node = (XmlElement)list.FirstChild;
				}
				else
					break;
			}
		}
	}
}
