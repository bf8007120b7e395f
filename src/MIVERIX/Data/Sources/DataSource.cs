/*
 * Runs queries against a data source chosen by numeric id, picking the data access class from a
 * provider code stored alongside its connection string. Each query method first calls
 * getConnectionString with a ref provider, which runs a stored procedure through SQLDal to fetch
 * the connection string and provider code. The method then switches on that code to delegate to
 * SQLDal, OracleDal, ODBCDal or OleDbDal, returning null for any other code. execFSQL builds on
 * execSQLRetScalar to evaluate a '$'-separated chain of scalar queries and arithmetic operators.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using MIVERIX.Data;

namespace MIVERIX.Data.Sources {
    public class DataSource {

        public DataSource() {
        }
       

        /// <summary>
        /// Provider codes 101, 103, 104 and 203 map to the four data access classes; an
        /// unrecognised code returns null instead of throwing.
        /// </summary>
        public static object execSQLRetScalar(int dataSourceId, string sql) {
            
            int provider = 0;
            string connectionString = getConnectionString(dataSourceId, ref provider);

            switch (provider) {
                case 101:
                    return SQLDal.execSQLRetScalar(connectionString, sql);
                case 103:
                    return OracleDal.execSQLRetScalar(connectionString, sql);
                case 104:
					return ODBCDal.execSQLRetScalar(connectionString, sql);
				case 203:
					return OleDbDal.execSQLRetScalar(connectionString, sql);
                default:
                    return null;
            }
        }

        /// <summary>
        /// Uses the same provider dispatch as execSQLRetScalar but returns the records serialised
        /// as an XML string.
        /// </summary>
        public static string execSQLRetRecsAsXml(int dataSourceId, string sql) {
            
            int provider = 0;
            string connectionString = getConnectionString(dataSourceId, ref provider);

            switch (provider) {
                case 101:
                    return SQLDal.execSQLRetRecsAsXml(connectionString, sql);
                case 103:
                    return OracleDal.execSQLRetRecsAsXml(connectionString, sql);
                case 104:
					return ODBCDal.execSQLRetRecsAsXml(connectionString, sql);
				case 203:
					return OleDbDal.execSQLRetRecsAsXml(connectionString, sql);
                default:
                    return null;
            }
        }

        /// <summary>
        /// Tokens alternate query, operator, query, and are folded strictly left to right with no
        /// precedence, so "A$+$B$*$C" yields (A+B)*C. For example, "SELECT a$/$SELECT b" with a=10
        /// and b=4 returns 2.5, and returns 0 if b is 0.
        /// </summary>
        public static double execFSQL(int dataSourceId, string fsql, string filter) {

            // Parse Query
            string[] tokens = fsql.Split('$');
            bool isOperator = false;
            string op = "";
            double result = 0;
            int i = 0;
            foreach (string token in tokens) {
                double value = 0;
                if (!isOperator) {
                    string sql = token;
                    if (filter!=null)
                        sql = token.Replace("{1}",filter);
                    value = Convert.ToDouble(execSQLRetScalar(dataSourceId, sql));
                    // Only the first token has i equal to 0, because i counts operators as well as
                    // queries, so it seeds the result.
                    if (i == 0)
                        result = value;
                    else {
                        switch (op) {
                            case "/":
                                if (value != 0)
                                    result /= value;
                                else
                                    result = 0;
                                break;
                            case "+":
                                result += value;
                                break;
                            case "-":
                                result -= value;
                                break;
                            case "*":
                                result *= value;
                                break;
                            // An unrecognised operator leaves the running result unchanged and
                            // skips the value.
                            default:
                                break;
                        }
                    }
                } else
                    op = token;

                i++;
                // Toggling here makes every odd-indexed token an operator.
                isOperator = !isOperator;
            }
            return result;
        }


        /// <summary>
        /// Runs the same stored procedure but keeps only the first column of the first row, so the
        /// provider code is not returned.
        /// </summary>
        private static string  getConnectionString(int dataSourceId) {
            string spName = "[_stp_getConnectionString]";
            SqlParameter[] parameters = new SqlParameter[1];
            parameters[0] = SQLDal.makeParam("@id", SqlDbType.Int, dataSourceId);

            return (string)SQLDal.execSPRetScalar(spName, parameters);
        }

        

        private static string getConnectionString(int dataSourceId,ref int provider) {
            string cs = null;
            string spName = "[_stp_getConnectionString]";
            SqlParameter[] parameters = new SqlParameter[1];
            parameters[0] = SQLDal.makeParam("@id", SqlDbType.Int, dataSourceId);

            // Only the first row is read; column 0 holds the connection string and column 1 the
            // provider code.
            using (SqlDataReader dr = SQLDal.execSPRetDR(spName, parameters)) {
                dr.Read();
                cs = Convert.ToString(dr[0]);
                provider = Convert.ToInt32(dr[1]);
                dr.Close();
            }

            return cs;
        }

       
        /// <summary>
        /// Returns a Cell Values
        /// </summary>
        public static object getCell(int dataSourceId, string tableName, int row, int col) {

            int provider = 0;
            string connectionString = getConnectionString(dataSourceId, ref provider);

            switch (provider) {
                case 101:
                    return SQLDal.getCell(connectionString, tableName, row, col);
                case 103:
                    return OracleDal.getCell(connectionString, tableName, row, col);
                case 104:
					return ODBCDal.getCell(connectionString, tableName, row, col);
				case 203:
					return OleDbDal.getCell(connectionString, tableName, row, col);
                default:
                    return null;
            }
        }
      

    }
}
