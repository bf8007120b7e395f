-- DWH database: the procedures that the installer's DWH_Jobs\First.sql calls. On SQL Server they create the
-- SQL Server Agent jobs of the DWH; here each job is a row of dbo.admin_jobs with the settings it was given.
CREATE SCHEMA IF NOT EXISTS dbo;
CREATE TABLE IF NOT EXISTS dbo.admin_jobs (
    job_name     text PRIMARY KEY,
    etl_path     text,
    oltp_con     text,
    stg_con      text,
    dwh_con      text,
    olap_con     text,
    cyrefen_con  text
);

CREATE OR REPLACE FUNCTION dbo.admin_set_job(job text, path text, oltp_con text, stg_con text, dwh_con text, olap_con text, cyrefen_con text)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM dbo.admin_jobs WHERE job_name = job;
    INSERT INTO dbo.admin_jobs VALUES (job, path, oltp_con, stg_con, dwh_con, olap_con, cyrefen_con);
$$;

CREATE OR REPLACE FUNCTION sp_admin_create_timekeeperbi_dwh_job(path text, oltp_con text, stg_con text, dwh_con text, olap_con text, cyrefen_con text)
RETURNS void LANGUAGE sql AS $$ SELECT dbo.admin_set_job('TimeKeeperBI_Dwh', path, oltp_con, stg_con, dwh_con, olap_con, cyrefen_con) $$;

CREATE OR REPLACE FUNCTION sp_admin_create_timekeeperapp_job(path text, oltp_con text, stg_con text, dwh_con text, olap_con text, cyrefen_con text)
RETURNS void LANGUAGE sql AS $$ SELECT dbo.admin_set_job('TimeKeeperApp', path, oltp_con, stg_con, dwh_con, olap_con, cyrefen_con) $$;

CREATE OR REPLACE FUNCTION sp_admin_create_timekeeper_update_new_users(path text, oltp_con text, stg_con text, dwh_con text, olap_con text, cyrefen_con text)
RETURNS void LANGUAGE sql AS $$ SELECT dbo.admin_set_job('TimeKeeper_Update_New_Users', path, oltp_con, stg_con, dwh_con, olap_con, cyrefen_con) $$;

CREATE OR REPLACE FUNCTION sp_admin_create_timekeeper_dwh_clocks_job(path text, oltp_con text, stg_con text, dwh_con text, olap_con text, cyrefen_con text)
RETURNS void LANGUAGE sql AS $$ SELECT dbo.admin_set_job('TimeKeeper_Dwh_Clocks', path, oltp_con, stg_con, dwh_con, olap_con, cyrefen_con) $$;

-- The OLAP connection of the international (translation) settings.
CREATE OR REPLACE FUNCTION sp_admin_update_intl_connection_string(olap_con text)
RETURNS void LANGUAGE sql AS $$ SELECT dbo.admin_set_job('INTL', NULL, NULL, NULL, NULL, olap_con, NULL) $$;
