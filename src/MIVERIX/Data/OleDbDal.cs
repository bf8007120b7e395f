/*
 * Runs SQL text through OLE DB and returns a scalar, an XmlDocument, an XML string of columns and
 * rows, one table cell, or an XML list of tables. A static constructor reads the CommandTimeout
 * application setting once, and each OleDbCommand built here applies it only when it is positive.
 * Each call opens and disposes its own OleDbConnection, and the record-set output names its XML
 * attributes through getFieldXMLFieldName.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Configuration;
using System.Xml;
using System.IO;

namespace MIVERIX.Data
{
	/// <summary>
	/// Summary description for OleDbDal.
	/// </summary>
	public class OleDbDal
	{
		private static string	m_sConnectionString;
		/// <summary>
		/// -1 means no configured timeout, so commands keep the provider's default.
		/// </summary>
		private static int		_commandTimeOut = -1;	

		static OleDbDal()
		{
			string commandTimeOut;
			commandTimeOut = ConfigurationSettings.AppSettings["CommandTimeout"];
			if(commandTimeOut != null)
			{	
				// A value such as "30" becomes 30 seconds; a non-numeric value makes
				// Convert.ToInt32 throw from the type initializer.
				_commandTimeOut = Convert.ToInt32(commandTimeOut);
			}
		}
		
		public static object execSQLRetScalar(string sql)
		{
			return execSQLRetScalar(m_sConnectionString,sql);
		}
		
		public static object execSQLRetScalar(string connectionString, string sql)
		{
			object result=null;
			using (OleDbConnection conn = new OleDbConnection(connectionString))
			{
				OleDbCommand cmd = new OleDbCommand(sql,conn);
				if (_commandTimeOut > 0)
				{
					cmd.CommandTimeout = _commandTimeOut;
				}

				conn.Open();
				OleDbDataReader dr = cmd.ExecuteReader();
				if (dr.Read())
				{
					result = dr[0];
				}
				dr.Close();
				conn.Close();
			}
			return result;
		}

		public static object getCell(string connectionString, string tableName,int row, int col)
		{
			object result=null;
			string sql = "select * from " + tableName;
			using (OleDbConnection conn = new OleDbConnection(connectionString))
			{
				OleDbCommand cmd = new OleDbCommand(sql,conn);
				if (_commandTimeOut > 0)
				{
					cmd.CommandTimeout = _commandTimeOut;
				}
				
				conn.Open();
				OleDbDataReader dr = cmd.ExecuteReader();
				// Reads row+1 records, so row 0 leaves the reader on the first record and row 2 on
				// the third.
				for(;row >= 0 && dr.Read();row--){}				
				result = dr[col];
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
			using (OleDbConnection conn = new OleDbConnection(connectionString))
			{
				OleDbCommand cmd = new OleDbCommand(sql,conn);				
				if (_commandTimeOut > 0)
				{
					cmd.CommandTimeout = _commandTimeOut;
				}

				conn.Open();
				OleDbDataReader dr = cmd.ExecuteReader();
				xd = new XmlDocument();
				XmlElement rootElm = (XmlElement)xd.AppendChild(xd.CreateElement("root"));
				int numOfFields = dr.FieldCount;
				while (dr.Read())
				{
					XmlElement memberElm = (XmlElement)rootElm.AppendChild(xd.CreateElement("Member"));
					for (int i=0; i < numOfFields;i++)
					{
						// Spaces in column names become underscores here, but a leading digit gets
						// no prefix, unlike getFieldXMLFieldName.
						memberElm.SetAttribute(dr.GetName(i).Replace(" ","_"),Convert.ToString(dr[i]));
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
			// A string shorter than 40 characters is taken as a numeric data source id and
			// replaced by the connection string SourcesMgr looks up, so "7" resolves to source 7;
			// a short non-numeric string makes Convert.ToInt32 throw.
			if(connectionString.Length < 40)
			{
				connectionString = SourcesMgr.getConnectionString(Convert.ToInt32(connectionString));
			}
			using (OleDbConnection conn = new OleDbConnection(connectionString))
			{
				OleDbCommand cmd = new OleDbCommand(sql,conn);
				
				if (_commandTimeOut > 0)
				{
					cmd.CommandTimeout = _commandTimeOut;
				}

				conn.Open();
				OleDbDataReader dr = cmd.ExecuteReader();				
				
				int numOfFields = dr.FieldCount;
				// With no fields the Columns element is left out, while an empty Rows element is
				// still written.
				if (numOfFields > 0)
				{
					xw.WriteStartElement("Columns");
					for (int i=0; i < numOfFields;i++)
					{
						xw.WriteStartElement("Column");
						xw.WriteAttributeString("Id",getFieldXMLFieldName(dr.GetName(i)));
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
						xw.WriteAttributeString(getFieldXMLFieldName(dr.GetName(i)),Convert.ToString(dr[i]));
					}
					xw.WriteEndElement();
				}
				dr.Close();				
				xw.WriteEndElement();

				conn.Close();
			}
			xw.WriteEndElement();
			xw.Close();
			return sw.ToString();
		}
		/// <summary>
		/// Replaces space, '[', ']' and '$' with '_' and prefixes '_' when the result starts with a
		/// digit: "1 [a]" becomes "_1__a_" and "Sheet1$" becomes "Sheet1_". An empty name throws
		/// because its first character is read.
		/// </summary>
		public static string getFieldXMLFieldName(string strColName)
		{
			string strResult = strColName.Replace(' ','_');
			strResult=strResult.Replace('[','_');
			strResult=strResult.Replace(']','_');
			strResult=strResult.Replace('$','_');
			return (strResult[0] <='9' && strResult[0] >='0') ?  '_' + strResult : strResult;
		}

		public static string getTables(string connectionString)
		{
			XmlTextWriter xw = null;	
			StringWriter sw = new StringWriter();
			xw = new XmlTextWriter(sw);
			xw.WriteStartElement("Tables");
			using (OleDbConnection conn = new OleDbConnection(connectionString))
			{			
				conn.Open();
				// A null restriction array asks for every table entry the provider reports, and
				// each row's TABLE_NAME becomes one Table element inside Tables.
				DataTable tablesTbl = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, null); 
				foreach (DataRow row in tablesTbl.Rows) 
				{
					xw.WriteStartElement("Table");
					xw.WriteAttributeString("Name",row["TABLE_NAME"].ToString());
					xw.WriteEndElement();
				}
			}
			xw.WriteEndElement();
			xw.Close();

			return sw.ToString();
		}
	}
}
