/*
 * Reads OLAP connection rows from a SQL Server repository and, for each one, applies attribute
 * visibility, caption translations and rebuilt hierarchies to the named Analysis Services
 * database, taking all settings from stored procedures. Main opens one SqlConnection and passes it
 * down through A_Connect_To_Olap_Databases to the B_ and C2_ methods, which run their queries and
 * log inserts over that same open connection. It must therefore stay open until the last
 * repository row is processed. Dimensions are handled first (visibility and translations, then
 * saved), then hierarchies. Progress and handled problems are written as numbered rows to
 * dbo.Admin_TimeKeeperApp_log.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using Microsoft.AnalysisServices;

namespace TimeKeeperApp
{
    internal static class Module1
    {
        static string m_Olap_Server_Key;
        /// <summary>
        /// Read once, when the type is initialized, from the Rep_ConnectionString application
        /// setting; every SQL call in the run goes through the one connection built from it.
        /// </summary>
        static string m_ConnectionString = TimeKeeperApp.My.MySettingsProperty.Settings.Rep_ConnectionString.ToString();

        [STAThread]
        public static void Main()
        {
            // Opened once and shared by every later query and insert; SqlDataAdapter.Fill leaves
            // an already open connection open, so it stays usable through the loop until Close.
            SqlConnection Con = new SqlConnection(m_ConnectionString);
            try
            {
                Con.Open();
            }
            catch (Exception)
            {
                // The log table is in the database that cannot be reached, so entry 1 goes to the
                // console and the run ends as failed.
                Console.Error.WriteLine("Can't connect to SQL database! Check the Olap_Roles.exe.Config File to edit the connection string...");
                // Exit code 1 marks the run as failed to whatever launched the process, and the
                // return skips all OLAP work.
                Environment.ExitCode = 1;
                return;
            }
            DataSet Olap_Connection_DS = new DataSet();
            // The procedure name alone is sent as a text command, which SQL Server runs as an EXEC
            // because it is the batch's first statement; each result row supplies Olap_Server_Key,
            // Olap_Connection_String and Olap_DB_Name.
            string Spr = "Sp_Get_Olap_Connection";
            SqlDataAdapter Adapter = new SqlDataAdapter(Spr, Con);
            Adapter.Fill(Olap_Connection_DS);
            foreach (DataRow Item in Olap_Connection_DS.Tables[0].Rows)
            {
                Server oSvr = new Server();
                // Overwritten on every row, so after the loop it holds the key of the last row.
                m_Olap_Server_Key = Convert.ToString(Item["Olap_Server_Key"]);
                try
                {
                    oSvr.Connect(Item["Olap_Connection_String"].ToString());
                }
                catch (Exception)
                {
                    // A failed connect is logged with ID 2 and processing continues with the next
                    // statement.
                    SqlCommand Command = Con.CreateCommand();
                    Command.CommandText = "Insert Into dbo.Admin_TimeKeeperApp_log (ID,Message)Values (2,'Cann''''t connect to OLAP Server! Check the Sp_Get_Olap_Connection Procedure to edit the connection string...')";
                    Command.ExecuteNonQuery();
                }
                A_Connect_To_Olap_Databases(oSvr, Convert.ToString(Item["Olap_DB_Name"]), Con);
            }
            Con.Close();
        }

        private static void A_Connect_To_Olap_Databases(Server oSvr, string OlapDB_Name, SqlConnection Con)
        {

            // FindByName returns null when no database has that name, which selects the ID 5
            // branch instead of throwing.
            Database OlapDB = oSvr.Databases.FindByName(OlapDB_Name);

            if (OlapDB != null)
            {
                // Dimensions are saved and logged (ID 3) before hierarchies are rebuilt (ID 4); ID
                // 6 is written after either branch, so each repository row ends with an ID 6 entry
                // unless an exception escapes.
                B_Manage_Dimensions(oSvr, OlapDB, Con);
                SqlCommand Command = Con.CreateCommand();
                Command.CommandText = "Insert Into dbo.Admin_TimeKeeperApp_log (ID,Message)Values (3,'Translations And Visibility Completed...')";
                Command.ExecuteNonQuery();
                B_Manage_Hierarchies(oSvr, OlapDB, Con);
                SqlCommand Command2 = Con.CreateCommand();
                Command2.CommandText = "Insert Into dbo.Admin_TimeKeeperApp_log (ID,Message)Values (4,'Hierarchies Creation Completed...')";
                Command2.ExecuteNonQuery();
            }
            else
            {
                SqlCommand Command = Con.CreateCommand();
                Command.CommandText = "Insert Into dbo.Admin_TimeKeeperApp_log (ID,Message)Values (5,'Olap DB could not be found')";
                Command.ExecuteNonQuery();
            }
            SqlCommand Command3 = Con.CreateCommand();
            Command3.CommandText = "Insert Into dbo.Admin_TimeKeeperApp_log (ID,Message)Values (6,'All OLAP Processes Completed...')";
            Command3.ExecuteNonQuery();

        }

        private static void B_Manage_Dimensions(Server oSvr, Database OlapDB, SqlConnection Con)
        {
            // Changes to attributes are held in memory and reach the server only through the
            // Update calls below.
            foreach (Dimension oDim in OlapDB.Dimensions)
            {
                foreach (DimensionAttribute oDimAtt in oDim.Attributes)
                {
                    string sSQL = "Exec Sp_Get_Attribute_visible @DimensionName, @AttributeName";

                    DataSet Attribute_Item = new DataSet();
                    SqlDataAdapter Adapter = new SqlDataAdapter(sSQL, Con);
                    Adapter.SelectCommand.Parameters.AddWithValue("@DimensionName", oDim.Name.ToString());
                    Adapter.SelectCommand.Parameters.AddWithValue("@AttributeName", oDimAtt.Name.ToString());
                    Adapter.Fill(Attribute_Item);
                    // Only the first returned row counts; with no row, AttributeHierarchyVisible
                    // keeps its current value. IsVisible 0 hides the attribute, and any other
                    // value, such as 1, shows it.
                    if (Attribute_Item.Tables[0].Rows.Count > 0)
                    {
                        DataRow Row = Attribute_Item.Tables[0].Rows[0];
                        if (Convert.ToInt32(Row["IsVisible"]) == 0)
                        {
                            oDimAtt.AttributeHierarchyVisible = false;
                        }
                        else
                        {
                            oDimAtt.AttributeHierarchyVisible = true;
                        }
                    }
                    // Translations are applied before the dimension is saved, so they go out in
                    // the same Update.
                    C2_Add_Attribute_Translation(OlapDB, oDim, oDimAtt, Con);
                }
                // ExpandFull sends the dimension together with its contained objects, once per
                // dimension after all its attributes are changed.
                oDim.Update(UpdateOptions.ExpandFull);

            }
            // Saves the database definition after every dimension has been updated.
            OlapDB.Update();
        }

        private static void B_Manage_Hierarchies(Server oSvr, Database OlapDB, SqlConnection Con)
        {
            foreach (Dimension oDim in OlapDB.Dimensions)
            {
                Hierarchy oHierarchy = new Hierarchy();
                string sSQL = "Exec Sp_Get_Dimension_Hierarchies @DimensionName";

                DataSet Hierarchy_Item = new DataSet();
                SqlDataAdapter Adapter = new SqlDataAdapter(sSQL, Con);
                Adapter.SelectCommand.Parameters.AddWithValue("@DimensionName", oDim.Name.ToString());
                Adapter.Fill(Hierarchy_Item);
                // Each row names one hierarchy of this dimension to build.
                foreach (DataRow Row in Hierarchy_Item.Tables[0].Rows)
                {

                    oHierarchy = oDim.Hierarchies.FindByName(Row["Hierarchy_Name"].ToString());
                    if (oHierarchy == null)
                    {
                        oHierarchy = oDim.Hierarchies.Add(Row["Hierarchy_Name"].ToString());
                        oHierarchy.AllowDuplicateNames = true;
                        oHierarchy.MemberNamesUnique = false;
                    }
                    else
                    {
                        // An existing hierarchy of the same name is removed and re-added empty, so
                        // its levels are rebuilt from Sp_Get_Hierarchy_Levels rather than
                        // appended; both branches set the same duplicate-name options.
                        oDim.Hierarchies.Remove(oHierarchy);
                        oHierarchy = oDim.Hierarchies.Add(Row["Hierarchy_Name"].ToString());
                        oHierarchy.AllowDuplicateNames = true;
                        oHierarchy.MemberNamesUnique = false;
                    }

                    string sSQL2 = "Exec Sp_Get_Hierarchy_Levels @DimensionName, @HierarchyName";
                    DataSet Level_Items = new DataSet();
                    SqlDataAdapter Adapter2 = new SqlDataAdapter(sSQL2, Con);
                    Adapter2.SelectCommand.Parameters.AddWithValue("@DimensionName", oDim.Name.ToString());
                    Adapter2.SelectCommand.Parameters.AddWithValue("@HierarchyName", oHierarchy.Name.ToString());
                    Adapter2.Fill(Level_Items);
                    // Levels are added in the procedure's row order, and each level takes
                    // Source_Attribute as its SourceAttributeID.
                    foreach (DataRow Row2 in Level_Items.Tables[0].Rows)
                    {
                        oHierarchy.Levels.Add(Row2["Level_Name"].ToString()).SourceAttributeID = Row2["Source_Attribute"].ToString();
                    }
                }
                // Saves the dimension with its rebuilt hierarchies.
                oDim.Update();
            }
        }

        /// <summary>
        /// Uses Sp_Get_Attribute_Data to find the attribute's table and columns (Olap_Table,
        /// Main_Name, Sec_Name), then applies up to two translations from
        /// Sp_Get_Attribute_Translation with type 1 and type 2; with no data row nothing changes.
        /// </summary>
        public static void C2_Add_Attribute_Translation(Database OlapDB, Dimension oDim, DimensionAttribute oDimAtt, SqlConnection Con)
        {
            string Sr_Sql = "Exec Sp_Get_Attribute_Data @DimensionName, @AttributeName";

            DataSet Attribute_DS = new DataSet();
            SqlDataAdapter Adapter = new SqlDataAdapter(Sr_Sql, Con);
            Adapter.SelectCommand.Parameters.AddWithValue("@DimensionName", oDim.Name.ToString());
            Adapter.SelectCommand.Parameters.AddWithValue("@AttributeName", oDimAtt.Name.ToString());
            Adapter.Fill(Attribute_DS);
            DataRow Attribute_Row;
            if (Attribute_DS.Tables[0].Rows.Count > 0)
            {
                Attribute_Row = Attribute_DS.Tables[0].Rows[0];
                // Only the first data source view is searched. The string indexers return null for
                // missing names, and ?. carries a missing table into a null column. DataRow
                // lookups ignore case when unambiguous, so "Olap_table" and "Olap_Table" read the
                // same field.
                var oTable1 = OlapDB.DataSourceViews[0].Schema.Tables[Attribute_Row["Olap_Table"].ToString()];
                var oColumn1 = oTable1?.Columns[Attribute_Row["Main_Name"].ToString()];
                string Sql = "Exec Sp_Get_Attribute_Translation @DimensionName, @AttributeName, 1";

                DataSet Data = new DataSet();
                SqlDataAdapter Adapter1 = new SqlDataAdapter(Sql, Con);
                Adapter1.SelectCommand.Parameters.AddWithValue("@DimensionName", oDim.Name.ToString());
                Adapter1.SelectCommand.Parameters.AddWithValue("@AttributeName", oDimAtt.Name.ToString());
                Adapter1.Fill(Data);
                // Only the first row is used; FindByLanguage reuses an existing translation for
                // that LangID, otherwise Add creates one.
                if (Data.Tables[0].Rows.Count > 0)
                {
                    DataRow Row = Data.Tables[0].Rows[0];
                    AttributeTranslation Translate = oDimAtt.Translations.FindByLanguage(Convert.ToInt32(Row["LangID"]));

                    if (Translate == null)
                    {
                        Translate = oDimAtt.Translations.Add(Convert.ToInt32(Row["LangID"]));
                    }
                    DataItem oDataItem;
                    try
                    {
                        // If the table or column was not found, oColumn1 is null and reading
                        // DataType throws here, before Caption is set; the catch logs ID 7, and
                        // the translation found or added above remains without a new caption.
                        oDataItem = new DataItem(Attribute_Row["Olap_table"].ToString(), Attribute_Row["Main_name"].ToString(), OleDbTypeConverter.GetRestrictedOleDbType(oColumn1.DataType));
                        Translate.Caption = Row["trans"].ToString();
                        // CaptionColumn binds member captions to the Main_name column only when
                        // Main_name and Sec_name differ; equal names leave just the static
                        // Caption.
                        if (Attribute_Row["Main_name"].ToString() != Attribute_Row["Sec_name"].ToString()) Translate.CaptionColumn = oDataItem;
                    }
                    catch (Exception)
                    {
                        SqlCommand Command = Con.CreateCommand();
                        Command.CommandText = "Insert Into dbo.Admin_TimeKeeperApp_log (ID,Message)Values (7,@Message)";
                        Command.Parameters.AddWithValue("@Message", "Could not found Object In DSV. table:" + Attribute_Row["Olap_table"].ToString() + ", Column:" + Attribute_Row["Main_name"].ToString());
                        Command.ExecuteNonQuery();
                    }
                }

                Sql = "Exec Sp_Get_Attribute_Translation @DimensionName, @AttributeName, 2";

                DataSet Data2 = new DataSet();
                SqlDataAdapter Adapter2 = new SqlDataAdapter(Sql, Con);
                Adapter2.SelectCommand.Parameters.AddWithValue("@DimensionName", oDim.Name.ToString());
                Adapter2.SelectCommand.Parameters.AddWithValue("@AttributeName", oDimAtt.Name.ToString());
                Adapter2.Fill(Data2);
                if (Data2.Tables[0].Rows.Count > 0)
                {
                    // Holds the type-1 row, or null when type 1 returned nothing; it is used below
                    // to compare languages.
                    DataRow Row = Data.Tables[0].Rows.Count > 0 ? Data.Tables[0].Rows[0] : null;
                    DataRow Row2 = Data2.Tables[0].Rows[0];

                    AttributeTranslation Translate2 = oDimAtt.Translations.FindByLanguage(Convert.ToInt32(Row2["LangID"]));

                    if (Translate2 == null)
                    {
                        Translate2 = oDimAtt.Translations.Add(Convert.ToInt32(Row2["LangID"]));
                    }
                    DataItem oDataItem;
                    try
                    {
                        // The data type read from the Main_Name column is also used for the
                        // sec_name item; a failure here is logged with ID 8.
                        oDataItem = new DataItem(Attribute_Row["olap_table"].ToString(), Attribute_Row["sec_name"].ToString(), OleDbTypeConverter.GetRestrictedOleDbType(oColumn1.DataType));
                        Translate2.Caption = Row2["trans"].ToString();
                        // Example: type 1 and type 2 both with LangID 1036 share one translation,
                        // so Caption becomes the type-2 text while CaptionColumn stays the
                        // Main_name column from type 1. With 1033 and 1036, each translation gets
                        // its own column.
                        if (Attribute_Row["Main_name"].ToString() != Attribute_Row["Sec_name"].ToString() && (Row == null || Row["LangID"].ToString() != Row2["LangID"].ToString())) Translate2.CaptionColumn = oDataItem;
                    }
                    catch (Exception)
                    {
                        SqlCommand Command = Con.CreateCommand();
                        Command.CommandText = "Insert Into dbo.Admin_TimeKeeperApp_log (ID,Message)Values (8,@Message)";
                        Command.Parameters.AddWithValue("@Message", "Could not found Object In DSV. table:" + Attribute_Row["Olap_table"].ToString() + ", Column:" + Attribute_Row["sec_name"].ToString());
                        Command.ExecuteNonQuery();
                    }
                }
            }


        }

    }
}
