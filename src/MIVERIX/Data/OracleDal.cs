/*
 * Runs SQL text through System.Data.OracleClient and returns a scalar, an XmlDocument, an XML
 * string describing columns and rows, or a single table cell. Each method builds and disposes its
 * own OracleConnection, reads forward with an OracleDataReader, and closes the reader before the
 * connection. The single-argument overloads hand m_sConnectionString to the two-argument forms.
 */
using System;
using System.Data;
using System.Data.OracleClient;
using System.Xml;
using System.IO;

namespace MIVERIX.Data
{
	/// <summary>
	/// Summary description for OracleDal.
	/// </summary>
	public class OracleDal
	{
		private static string m_sConnectionString;
		
		static OracleDal()
		{
		}
		
		public static object execSQLRetScalar(string sql)
		{
			return execSQLRetScalar(m_sConnectionString,sql);
		}
		
		public static object execSQLRetScalar(string connectionString, string sql)
		{
			object result=null;
			using (OracleConnection conn = new OracleConnection(connectionString))
			{
				OracleCommand cmd = new OracleCommand(sql,conn);
				conn.Open();
				OracleDataReader dr = cmd.ExecuteReader();
				// With no rows the result stays null; otherwise it is the first column of the
				// first row.
				if (dr.Read())
				{
					result = dr[0];
				}
				dr.Close();
				conn.Close();
			}
			return result;
		}

		public static XmlDocument execSQLRetXML(string sql)
		{
			return execSQLRetXML(m_sConnectionString, sql);
		}
		
		public static XmlDocument execSQLRetXML(string connectionString,string sql)
		{
			XmlDocument xd = null;
			using (OracleConnection conn = new OracleConnection(connectionString))
			{
				OracleCommand cmd = new OracleCommand(sql,conn);
				conn.Open();
				OracleDataReader dr = cmd.ExecuteReader();
				xd = new XmlDocument();
				XmlElement rootElm = (XmlElement)xd.AppendChild(xd.CreateElement("root"));
				int numOfFields = dr.FieldCount;
				while (dr.Read())
				{
					XmlElement memberElm = (XmlElement)rootElm.AppendChild(xd.CreateElement("Member"));
					for (int i=0; i < numOfFields;i++)
					{
						// Attribute names are the raw column names, so each must already be a
						// valid XML name; DBNull values become empty text.
						memberElm.SetAttribute(dr.GetName(i),Convert.ToString(dr[i]));
					}
				}
				dr.Close();
				conn.Close();
			}
			return xd;
		}
		
		public static string execSQLRetRecsAsXml(string connectionString,string sql)
		{
			XmlTextWriter xw = null;	

			StringWriter sw = new StringWriter();
			xw = new XmlTextWriter(sw);
			xw.WriteStartElement("Table");
			using (OracleConnection conn = new OracleConnection(connectionString))
			{
				OracleCommand cmd = new OracleCommand(sql,conn);
				conn.Open();
				OracleDataReader dr = cmd.ExecuteReader();
				
				int numOfFields = dr.FieldCount;
				if (numOfFields > 0)
				{
					xw.WriteStartElement("Columns");
					for (int i=0; i < numOfFields;i++)
					{
						xw.WriteStartElement("Column");
						// Spaces become underscores and a leading digit gets a '_' prefix, so "9
						// col" yields "_9_col"; the same rule names the row attributes below.
						xw.WriteAttributeString("Id",dr.GetName(i)[0] >= '0' && dr.GetName(i)[0] <='9' ? '_' + dr.GetName(i).Replace(' ','_'):dr.GetName(i).Replace(' ','_'));
						xw.WriteAttributeString("Name",dr.GetName(i));
						xw.WriteAttributeString("DataType",dr.GetDataTypeName(i));
						xw.WriteEndElement();
					}
					xw.WriteEndElement();
				}
				

				xw.WriteStartElement("Rows");				
				while (dr.Read())
				{
					xw.WriteStartElement("Row");
					for (int i=0; i < numOfFields;i++)
					{
						xw.WriteAttributeString(dr.GetName(i)[0] >= '0' && dr.GetName(i)[0] <='9' ? '_' + dr.GetName(i).Replace(' ','_'):dr.GetName(i).Replace(' ','_'),Convert.ToString(dr[i]));
					}
					xw.WriteEndElement();
				}
				dr.Close();				
				xw.WriteEndElement();

				conn.Close();
			}
			// Table is ended only after the connection is disposed; Close then flushes all output
			// into sw.
			xw.WriteEndElement();
			xw.Close();
			return sw.ToString();
		}

		public static object getCell(string connectionString, string tableName,int row, int col)
		{
			object result=null;
			string sql = "select * from " + tableName;
			using (OracleConnection conn = new OracleConnection(connectionString))
			{
				OracleCommand cmd = new OracleCommand(sql,conn);
				conn.Open();
				OracleDataReader dr = cmd.ExecuteReader();
				// Stops after row+1 reads or when records run out; row 1 leaves the reader on the
				// second record.
				for(;row >= 0 && dr.Read();row--){}				
				result = dr[col];
				dr.Close();
				conn.Close();
			}
			return result;
		}
	}
}
