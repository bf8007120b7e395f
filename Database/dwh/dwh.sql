-- DWH ("REP") database, PostgreSQL form: the tables and procedures TimeKeeperApp (017 Module1.cs) uses.
-- Each function stands for the stored procedure of the same name, reached through the SQL Server
-- stand-in (names lower-cased, "dbo." dropped); its result columns are the names Module1 reads.
-- Tables are in schema dbo because Module1 writes its log as raw text "Insert Into dbo.Admin_TimeKeeperApp_log".
-- Safe to run again: tables are created if missing, functions replaced.

CREATE SCHEMA IF NOT EXISTS dbo;

-- Steps of a run: 1 no SQL connection, 2 no OLAP connection, 3 translations and visibility done,
-- 4 hierarchies done, 5 OLAP database not found, 6 run done, 7/8 translation column not in the DSV.
CREATE TABLE IF NOT EXISTS dbo.admin_timekeeperapp_log (
    id        integer NOT NULL,
    message   text,
    log_date  timestamp NOT NULL DEFAULT now()
);

-- One row per OLAP server and database to manage.
CREATE TABLE IF NOT EXISTS dbo.admin_olap_connection (
    olap_server_key         serial PRIMARY KEY,
    olap_connection_string  text NOT NULL,
    olap_db_name            text NOT NULL
);

-- Per dimension attribute: visibility (isvisible 0 hides its attribute hierarchy, NULL leaves it)
-- and where its names are in the data source view (olap_table, main_name; sec_name: the column of
-- the translated names). A row without olap_table gets no translations.
CREATE TABLE IF NOT EXISTS dbo.admin_olap_attributes (
    dimension_name  text NOT NULL,
    attribute_name  text NOT NULL,
    isvisible       integer,
    olap_table      text,
    main_name       text,
    sec_name        text,
    PRIMARY KEY (dimension_name, attribute_name)
);

-- Attribute captions per language slot (1 or 2) and language (LCID, e.g. 1037).
CREATE TABLE IF NOT EXISTS dbo.admin_olap_attribute_translations (
    dimension_name  text NOT NULL,
    attribute_name  text NOT NULL,
    lang_slot       integer NOT NULL,
    langid          integer NOT NULL,
    trans           text NOT NULL,
    PRIMARY KEY (dimension_name, attribute_name, lang_slot)
);

-- User hierarchies to (re)build, and their levels top to bottom (source_attribute: the attribute ID).
CREATE TABLE IF NOT EXISTS dbo.admin_olap_hierarchies (
    dimension_name  text NOT NULL,
    hierarchy_name  text NOT NULL,
    PRIMARY KEY (dimension_name, hierarchy_name)
);

CREATE TABLE IF NOT EXISTS dbo.admin_olap_hierarchy_levels (
    dimension_name    text NOT NULL,
    hierarchy_name    text NOT NULL,
    level_order       integer NOT NULL,
    level_name        text NOT NULL,
    source_attribute  text NOT NULL,
    PRIMARY KEY (dimension_name, hierarchy_name, level_order)
);

CREATE OR REPLACE FUNCTION sp_get_olap_connection()
RETURNS TABLE ("Olap_Server_Key" integer, "Olap_Connection_String" text, "Olap_DB_Name" text)
LANGUAGE sql AS $$
    SELECT olap_server_key, olap_connection_string, olap_db_name
    FROM dbo.admin_olap_connection ORDER BY olap_server_key
$$;

-- The installer's call (First.sql): points the DWH at the installed OLAP server and database.
CREATE OR REPLACE FUNCTION sp_alter_olap_connection_proc(olap_con text, olapdbname text)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM dbo.admin_olap_connection;
    INSERT INTO dbo.admin_olap_connection (olap_connection_string, olap_db_name) VALUES (olap_con, olapdbname);
$$;

CREATE OR REPLACE FUNCTION sp_get_attribute_visible(dimensionname text, attributename text)
RETURNS TABLE ("IsVisible" integer)
LANGUAGE sql AS $$
    SELECT isvisible FROM dbo.admin_olap_attributes
    WHERE lower(dimension_name) = lower(dimensionname) AND lower(attribute_name) = lower(attributename)
      AND isvisible IS NOT NULL
$$;

CREATE OR REPLACE FUNCTION sp_get_attribute_data(dimensionname text, attributename text)
RETURNS TABLE ("Olap_Table" text, "Main_Name" text, "Sec_name" text)
LANGUAGE sql AS $$
    SELECT olap_table, main_name, coalesce(sec_name, main_name) FROM dbo.admin_olap_attributes
    WHERE lower(dimension_name) = lower(dimensionname) AND lower(attribute_name) = lower(attributename)
      AND olap_table IS NOT NULL
$$;

CREATE OR REPLACE FUNCTION sp_get_attribute_translation(dimensionname text, attributename text, langslot integer)
RETURNS TABLE ("LangID" integer, "trans" text)
LANGUAGE sql AS $$
    SELECT langid, trans FROM dbo.admin_olap_attribute_translations
    WHERE lower(dimension_name) = lower(dimensionname) AND lower(attribute_name) = lower(attributename)
      AND lang_slot = langslot
$$;

CREATE OR REPLACE FUNCTION sp_get_dimension_hierarchies(dimensionname text)
RETURNS TABLE ("Hierarchy_Name" text)
LANGUAGE sql AS $$
    SELECT hierarchy_name FROM dbo.admin_olap_hierarchies
    WHERE lower(dimension_name) = lower(dimensionname) ORDER BY hierarchy_name
$$;

CREATE OR REPLACE FUNCTION sp_get_hierarchy_levels(dimensionname text, hierarchyname text)
RETURNS TABLE ("Level_Name" text, "Source_Attribute" text)
LANGUAGE sql AS $$
    SELECT level_name, source_attribute FROM dbo.admin_olap_hierarchy_levels
    WHERE lower(dimension_name) = lower(dimensionname) AND lower(hierarchy_name) = lower(hierarchyname)
    ORDER BY level_order
$$;
