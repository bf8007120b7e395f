/*
 * Runs SQL Server stored procedures on the connection string read once from appSettings, and runs
 * SQL text on a connection string the caller gives. Results come back as nothing, a scalar, an
 * open reader, an XML stream, or XML built from the rows. Each call opens its own connection
 * through makeCommand, which applies the shared timeout and attaches the parameters that makeParam
 * builds. Every method except execSPRetDR closes its connection before returning; execSPRetDR
 * passes the open connection to the caller inside its reader.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Configuration;
using System.Text;
using System.Xml;
using System.IO;

namespace MIVERIX.Data
{
	/// <summary>
	/// SQL Server access: the stored procedures of the main database (web.config appSettings
	/// ConnectionString) and SQL text on a given connection string.
	/// </summary>
	public class SQLDal
	{
		/// <summary>
		/// Set once by the static constructor. It stays null when the ConnectionString key is
		/// missing, and the procedure methods then fail when they open the connection.
		/// </summary>
		private static string	m_sConnectionString;
		/// <summary>
		/// -1 means no CommandTimeout key was found. makeCommand applies only values above zero, so
		/// -1 and 0 both leave SqlCommand's default of 30 seconds in place.
		/// </summary>
		private static int		_commandTimeOut = -1;

		static SQLDal()
		{
			m_sConnectionString = ConfigurationSettings.AppSettings["ConnectionString"];
			string commandTimeOut;
			commandTimeOut = ConfigurationSettings.AppSettings["CommandTimeout"];
			if(commandTimeOut != null)
			{
				// Example: "120" gives 120-second commands. A value that is not an integer makes
				// Convert.ToInt32 throw here; the static constructor then fails, and every later
				// use of SQLDal throws TypeInitializationException.
				_commandTimeOut = Convert.ToInt32(commandTimeOut);
			}
		}

		public static SqlParameter makeParam(string name, SqlDbType type, object value)
		{
			SqlParameter param = new SqlParameter(name, type);
			// A null value becomes DBNull.Value because ADO.NET sends no parameter at all when
			// Value is null. The procedure would then use its default or fail for a missing
			// argument.
			param.Value = value == null ? DBNull.Value : value;
			return param;
		}

		public static SqlParameter makeParam(string name, SqlDbType type, int size, object value)
		{
			SqlParameter param = makeParam(name, type, value);
			// Size bounds variable-length types such as NVarChar. It is set after the overload
			// above, so null handling is shared.
			param.Size = size;
			return param;
		}

		/// <summary>
		/// Builds the command on a connection that is not yet open; callers open it afterwards.
		/// sqlParams may be null (the SQL-text methods pass null) or empty.
		/// </summary>
		private static SqlCommand makeCommand(SqlConnection conn, string text, CommandType type, SqlParameter[] sqlParams)
		{
			SqlCommand cmd = new SqlCommand(text, conn);
			cmd.CommandType = type;
			if (_commandTimeOut > 0)
			{
				cmd.CommandTimeout = _commandTimeOut;
			}
			if (sqlParams != null)
			{
				foreach (SqlParameter param in sqlParams)
				{
					cmd.Parameters.Add(param);
				}
			}
			return cmd;
		}

		public static void execSP(string spName, params SqlParameter[] sqlParams)
		{
			using (SqlConnection conn = new SqlConnection(m_sConnectionString))
			{
				SqlCommand cmd = makeCommand(conn, spName, CommandType.StoredProcedure, sqlParams);
				conn.Open();
				cmd.ExecuteNonQuery();
				// Detaches the parameters before disposal. A SqlParameter can sit in only one
				// command's collection at a time, and the caller may pass the same objects to
				// another call.
				cmd.Parameters.Clear();
			}
		}

		public static object execSPRetScalar(string spName, params SqlParameter[] sqlParams)
		{
			using (SqlConnection conn = new SqlConnection(m_sConnectionString))
			{
				SqlCommand cmd = makeCommand(conn, spName, CommandType.StoredProcedure, sqlParams);
				conn.Open();
				// ExecuteScalar gives the first column of the first row. It returns null when
				// there are no rows and DBNull.Value for a SQL NULL.
				object result = cmd.ExecuteScalar();
				cmd.Parameters.Clear();
				return result;
			}
		}

		/// <summary>
		/// The reader is returned open; closing it closes its connection.
		/// </summary>
		public static SqlDataReader execSPRetDR(string spName, params SqlParameter[] sqlParams)
		{
			// No using block here: the connection must outlive this method.
			// CommandBehavior.CloseConnection ties its closing to the reader's Close or Dispose.
			SqlConnection conn = new SqlConnection(m_sConnectionString);
			try
			{
				SqlCommand cmd = makeCommand(conn, spName, CommandType.StoredProcedure, sqlParams);
				conn.Open();
				return cmd.ExecuteReader(CommandBehavior.CloseConnection);
			}
			catch
			{
				// If building, opening or executing fails, no reader exists to close the
				// connection. It is closed here before the exception is rethrown.
				conn.Close();
				throw;
			}
		}

		/// <summary>
		/// The procedure returns its XML as text in the first column, split over rows as FOR XML
		/// does; the rows are joined into one document in a stream at position 0. No rows give an
		/// empty stream, which XmlDocument.Load refuses as a missing root element.
		/// </summary>
		public static Stream execSPRetStream(string spName, params SqlParameter[] sqlParams)
		{
			StringBuilder xml = new StringBuilder();
			using (SqlConnection conn = new SqlConnection(m_sConnectionString))
			{
				SqlCommand cmd = makeCommand(conn, spName, CommandType.StoredProcedure, sqlParams);
				conn.Open();
				using (SqlDataReader dr = cmd.ExecuteReader())
				{
					while (dr.Read())
					{
						// NULL rows are skipped rather than appended as empty text.
						if (!dr.IsDBNull(0))
						{
							xml.Append(Convert.ToString(dr[0]));
						}
					}
				}
				cmd.Parameters.Clear();
			}
			// Encoding.UTF8.GetBytes writes no byte-order mark, so the stream starts directly with
			// the XML text.
			return new MemoryStream(Encoding.UTF8.GetBytes(xml.ToString()));
		}

		public static object execSQLRetScalar(string sql)
		{
			return execSQLRetScalar(m_sConnectionString, sql);
		}

		public static object execSQLRetScalar(string connectionString, string sql)
		{
			object result=null;
			using (SqlConnection conn = new SqlConnection(connectionString))
			{
				SqlCommand cmd = makeCommand(conn, sql, CommandType.Text, null);
				conn.Open();
				SqlDataReader dr = cmd.ExecuteReader();
				// Only the first column of the first row is read. No rows give null, and a SQL
				// NULL gives DBNull.Value.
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
			using (SqlConnection conn = new SqlConnection(connectionString))
			{
				SqlCommand cmd = makeCommand(conn, sql, CommandType.Text, null);
				conn.Open();
				SqlDataReader dr = cmd.ExecuteReader();
				// Calls Read row+1 times so the reader rests on the zero-based row numbered row.
				// For example, row 2 reads three times and stops on the third row. With fewer
				// rows, or a negative row, no row is current and dr[col] throws; col is a
				// zero-based ordinal.
				for(;row >= 0 && dr.Read();row--){}
				result = dr[col];
				dr.Close();
				conn.Close();
			}
			return result;
		}

		/// <summary>
		/// Each row becomes a Member element under a root element, with one attribute per column.
		/// </summary>
		public static XmlDocument execSQLRetXML2(string connectionString,string sql)
		{
			XmlDocument xd = null;
			using (SqlConnection conn = new SqlConnection(connectionString))
			{
				SqlCommand cmd = makeCommand(conn, sql, CommandType.Text, null);
				conn.Open();
				SqlDataReader dr = cmd.ExecuteReader();
				xd = new XmlDocument();
				XmlElement rootElm = (XmlElement)xd.AppendChild(xd.CreateElement("root"));
				int numOfFields = dr.FieldCount;
				while (dr.Read())
				{
					XmlElement memberElm = (XmlElement)rootElm.AppendChild(xd.CreateElement("Member"));
					for (int i=0; i < numOfFields;i++)
					{
						// Column names become attribute names. A name that is not a valid XML name
						// makes SetAttribute throw, and two columns with the same name keep only
						// the later value. NULL becomes an empty string through Convert.ToString.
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
			using (SqlConnection conn = new SqlConnection(connectionString))
			{
				SqlCommand cmd = makeCommand(conn, sql, CommandType.Text, null);
				conn.Open();
				SqlDataReader dr = cmd.ExecuteReader();

				int numOfFields = dr.FieldCount;
				// The Columns element is written only when the result has fields. Rows is always
				// written, even when empty.
				if (numOfFields > 0)
				{
					xw.WriteStartElement("Columns");
					for (int i=0; i < numOfFields;i++)
					{
						xw.WriteStartElement("Column");
						// Id is the name each Row uses for its attribute of this column, so Row
						// attributes match Column/@Id. Name keeps the column's own name.
						xw.WriteAttributeString("Id",OleDbDal.getFieldXMLFieldName(dr.GetName(i)));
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
						xw.WriteAttributeString(OleDbDal.getFieldXMLFieldName(dr.GetName(i)),Convert.ToString(dr[i]));
					}
					xw.WriteEndElement();
				}
				dr.Close();
				xw.WriteEndElement();

				conn.Close();
			}
			// Closes the Table element opened before the connection. The writer writes into the
			// StringWriter whose text is returned.
			xw.WriteEndElement();
			xw.Close();
			return sw.ToString();
		}
	}
}
