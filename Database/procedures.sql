-- Stored procedures of the main ("Cyrefen") database, PostgreSQL form.
-- Each stp_* function stands for the stored procedure of the same name that the C# code calls
-- through SQLDal; the SQL Server stand-in (stubs/SqlServer) runs `name @a=v` as `name(a => v)`.
-- Returns: a table = a reader; text/integer = a scalar (ExecuteScalar) or, for execSPRetStream, the
-- one XML document; SETOF text gives no row (so a C# null) when there is no value; void = nothing.
-- Helpers are named cyr_*. Values from callers are used as data only (parameters; names with format %I).

------------------------------------------------------------------------------------------------
-- Helpers
------------------------------------------------------------------------------------------------

-- The effective user of a session: the impersonated user while impersonating. NULL if unknown.
CREATE FUNCTION cyr_user(s uuid) RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT coalesce(impersonateduserid, userid) FROM sessions WHERE sessionkey = s
$$;

-- Administrator or DistrictManager (the code's "UserType < 2" test).
CREATE FUNCTION cyr_isadmin(s uuid) RETURNS boolean LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT usertype BETWEEN 0 AND 1 FROM users WHERE id = cyr_user(s)), false)
$$;

CREATE FUNCTION cyr_requireadmin(s uuid) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
    IF NOT cyr_isadmin(s) THEN
        RAISE EXCEPTION 'Not permitted';
    END IF;
END
$$;

-- Attribute a of the root element of x: NULL when absent, '' when empty.
CREATE FUNCTION cyr_attr(x xml, a text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT v FROM xmltable('/*' PASSING x COLUMNS v text PATH '@' || a)
$$;

-- Text content of the root element of x.
CREATE FUNCTION cyr_text(x xml) RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT v FROM xmltable('/*' PASSING x COLUMNS v text PATH 'string(.)')
$$;

-- Name of the root element of x.
CREATE FUNCTION cyr_root(x xml) RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT v FROM xmltable('/*' PASSING x COLUMNS v text PATH 'name()')
$$;

CREATE FUNCTION cyr_int(t text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
    SELECT nullif(trim(t), '')::integer
$$;

CREATE FUNCTION cyr_bool(t text) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$
    SELECT lower(trim(t)) IN ('1', 'true')
$$;

-- What a record's Status asks for (Entity.enStatus): 8 delete, 4 insert, 2 update, 0 nothing.
CREATE FUNCTION cyr_status(x xml) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN s & 8 <> 0 THEN 8 WHEN s & 4 <> 0 THEN 4 WHEN s & 2 <> 0 THEN 2 ELSE 0 END
    FROM (SELECT coalesce(cyr_int(cyr_attr(x, 'Status')), 0) AS s) t
$$;

-- The column of list view v named f (case-insensitive); NULL if there is none.
CREATE FUNCTION cyr_column(v regclass, f text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT attname::text FROM pg_attribute
    WHERE attrelid = v AND attnum > 0 AND NOT attisdropped AND attname <> 'xrec'
      AND lower(attname) = lower(f)
    ORDER BY attname = f DESC LIMIT 1
$$;

-- One page of list view v (columns named as the record attributes, plus xrec = the record
-- element) as <root totalRecords firstRecord lastRecord pageSize>records</root>.
--   cond: the caller's visibility condition, in which $1 is val.
--   Paging: pagedirection 0 = first page; > 0 = the page after row lastrecord; < 0 = the page
--   before row lastrecord (send the firstRecord you got). Rows are numbered from 1.
--   Sorting: sortby = an attribute name (default Name), direction 'desc'/'descending' or ascending.
--   Filter: <Filter><Attribute FieldName Value DataType ValueOp/>...</Filter> (Attribute elements
--   at any depth); each is ANDed, compared as text without case: ValueOp 3 contains,
--   4 starts with, anything else (the code sends 2) equals. DataType is not needed for that.
CREATE FUNCTION cyr_list(v regclass, root text, cond text, val anyelement, pagedirection integer, lastrecord integer,
                         sortby text, direction text, xmlfilter text)
RETURNS text LANGUAGE plpgsql STABLE AS $$
DECLARE
    pagesize CONSTANT integer := 1000;
    w text := cond;
    vals text[] := '{}';
    f record;
    col text;
    ord text;
    total integer;
    skip integer;
    body text;
BEGIN
    IF coalesce(xmlfilter, '') <> '' THEN
        FOR f IN SELECT * FROM xmltable('//Attribute' PASSING xmlparse(DOCUMENT xmlfilter)
                     COLUMNS fieldname text PATH '@FieldName', val text PATH '@Value', valueop text PATH '@ValueOp')
        LOOP
            CONTINUE WHEN coalesce(f.fieldname, '') = '';
            col := cyr_column(v, f.fieldname);
            IF col IS NULL THEN
                RAISE EXCEPTION 'Unknown filter field %', f.fieldname;
            END IF;
            vals := vals || coalesce(f.val, '');
            w := w || format(CASE trim(f.valueop)
                                 WHEN '3' THEN ' AND strpos(lower(%I::text), lower($2[%s])) > 0'
                                 WHEN '4' THEN ' AND starts_with(lower(%I::text), lower($2[%s]))'
                                 ELSE ' AND lower(%I::text) = lower($2[%s])' END,
                             col, cardinality(vals));
        END LOOP;
    END IF;

    col := coalesce(cyr_column(v, sortby), cyr_column(v, 'Name'), 'Id');
    ord := format('%I %s, "Id"', col,
                  CASE WHEN lower(trim(direction)) IN ('desc', 'descending') THEN 'DESC' ELSE 'ASC' END);

    EXECUTE format('SELECT count(*) FROM %s WHERE %s', v, w) INTO total USING val, vals;
    lastrecord := greatest(coalesce(lastrecord, 0), 0);
    skip := CASE WHEN pagedirection > 0 THEN lastrecord
                 WHEN pagedirection < 0 THEN greatest(lastrecord - 1 - pagesize, 0)
                 ELSE 0 END;
    EXECUTE format('SELECT string_agg(xrec::text, '''' ORDER BY n) FROM '
                   '(SELECT xrec, row_number() OVER (ORDER BY %s) AS n FROM %s WHERE %s) t '
                   'WHERE n > $3 AND n <= $3 + $4', ord, v, w) INTO body USING val, vals, skip, pagesize;
    RETURN format('<%s totalRecords="%s" firstRecord="%s" lastRecord="%s" pageSize="%s">%s</%s>',
                  root, total, least(skip + 1, total), least(skip + pagesize, total), pagesize,
                  coalesce(body, ''), root);
END
$$;

------------------------------------------------------------------------------------------------
-- Accounts and sessions (029 Account.cs)
------------------------------------------------------------------------------------------------

-- Login: checks the credentials, opens a session; no row = login failed.
CREATE FUNCTION stp_accountlogin(username text, password text)
RETURNS TABLE ("SessionKey" uuid, "UserId" integer, "UserType" integer, "UserCaption" text,
               "Username" text, "Language" text, "UIDirection" text, "UITheme" text,
               "DefaultReportId" integer, "ReportType" integer, "UITag" text)
LANGUAGE sql AS $$
    WITH u AS (SELECT * FROM users
               WHERE lower(users.username) = lower(stp_accountlogin.username)
                 AND users.password = crypt(stp_accountlogin.password, users.password)),
         s AS (INSERT INTO sessions (userid) SELECT id FROM u RETURNING sessionkey, userid)
    SELECT s.sessionkey, u.id, u.usertype, u.usercaption, u.username, u.language::text,
           u.uidirection, u.uitheme, u.defaultreportid, u.reporttype, u.uitag
    FROM s JOIN u ON u.id = s.userid
$$;

CREATE FUNCTION stp_accountlogout(sessionkey uuid) RETURNS void LANGUAGE sql AS $$
    DELETE FROM sessions WHERE sessions.sessionkey = stp_accountlogout.sessionkey
$$;

-- 1 when the session exists (and marks it as seen now), else 0.
CREATE FUNCTION stp_validatesession(sessionkey uuid) RETURNS integer LANGUAGE sql AS $$
    WITH s AS (UPDATE sessions SET lastcommtime = now()
               WHERE sessions.sessionkey = stp_validatesession.sessionkey RETURNING 1)
    SELECT count(*)::integer FROM s
$$;

-- The session's effective user and settings; no row for an unknown session.
-- A key of no session (none sent, or logged out) is an error: the caller would take its empty
-- answer for an administrator's.
CREATE FUNCTION stp_accountgetuserinfo(sessionkey uuid)
RETURNS TABLE ("SessionKey" uuid, "UserId" integer, "UserType" integer, "UserCaption" text,
               "Username" text, "Language" text, "UIDirection" text, "UITheme" text,
               "DefaultReportId" integer, "ReportType" integer, "UITag" text, "UserOlapSecurity" text)
LANGUAGE plpgsql STABLE AS $$
BEGIN
    RETURN QUERY
    SELECT s.sessionkey, u.id, u.usertype, u.usercaption, u.username, u.language::text,
           u.uidirection, u.uitheme, u.defaultreportid, u.reporttype, u.uitag, u.userolapsecurity
    FROM sessions s JOIN users u ON u.id = coalesce(s.impersonateduserid, s.userid)
    WHERE s.sessionkey = stp_accountgetuserinfo.sessionkey;
    IF NOT FOUND THEN
        RAISE EXCEPTION 'Invalid session';
    END IF;
END
$$;

-- Only an Administrator/DistrictManager (the session's own user) may impersonate, and only a
-- user of the same or a lower rank (equal or higher UserType).
CREATE FUNCTION stp_accountimpersonate(sessionkey uuid, userid integer) RETURNS void LANGUAGE sql AS $$
    UPDATE sessions s SET impersonateduserid = t.id
    FROM users r, users t
    WHERE s.sessionkey = stp_accountimpersonate.sessionkey AND r.id = s.userid
      AND r.usertype BETWEEN 0 AND 1 AND t.id = stp_accountimpersonate.userid AND t.usertype >= r.usertype
$$;

CREATE FUNCTION stp_accountunimpersonate(sessionkey uuid) RETURNS void LANGUAGE sql AS $$
    UPDATE sessions SET impersonateduserid = NULL WHERE sessions.sessionkey = stp_accountunimpersonate.sessionkey
$$;

-- xml: <Save UITheme=".." Language=".." UIDirection=".."/>, each attribute optional.
CREATE FUNCTION stp_updateuserinfo(sessionkey uuid, xml text) RETURNS void LANGUAGE plpgsql AS $$
DECLARE
    x xml := xmlparse(DOCUMENT stp_updateuserinfo.xml);
BEGIN
    UPDATE users SET uitheme = coalesce(nullif(cyr_attr(x, 'UITheme'), ''), uitheme),
                     language = coalesce(nullif(cyr_attr(x, 'Language'), ''), language),
                     uidirection = coalesce(nullif(cyr_attr(x, 'UIDirection'), ''), uidirection)
    WHERE id = cyr_user(stp_updateuserinfo.sessionkey);
END
$$;

------------------------------------------------------------------------------------------------
-- Windows authentication (Account.integratedWindowsLogin)
------------------------------------------------------------------------------------------------

-- The password of the account linked to a Windows name ("DOMAIN\user"); no row if none.
CREATE FUNCTION stp_getwindowsauthenticationpassword(username text) RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT windowspassword FROM users
    WHERE windowsaccount AND lower(users.username) = lower(stp_getwindowsauthenticationpassword.username)
$$;

-- <Profiles><Profile Id Name/>...</Profiles>: the profiles whose Name is a Windows group, in order.
CREATE FUNCTION stp_getwindowsauthenticationprofiles() RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "Profiles",
               (SELECT xmlagg(xmlelement(name "Profile", xmlattributes(id AS "Id", name AS "Name")) ORDER BY id)
                FROM profiles WHERE windowsgroup))::text
$$;

-- Creates the account of a Windows user in the profile of its group; returns its password
-- (the existing one if the account is already there, NULL if there is no such profile).
CREATE FUNCTION stp_createwindowsauthenticationaccount(username text, groupname text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    pw text;
BEGIN
    SELECT windowspassword INTO pw FROM users
    WHERE windowsaccount AND lower(users.username) = lower(stp_createwindowsauthenticationaccount.username);
    IF FOUND THEN
        RETURN pw;
    END IF;
    pw := encode(gen_random_bytes(18), 'base64');
    INSERT INTO users (username, password, usercaption, usertype, profileid, windowsaccount, windowspassword)
    SELECT stp_createwindowsauthenticationaccount.username, crypt(pw, gen_salt('bf')),
           stp_createwindowsauthenticationaccount.username, 4, p.id, true, pw
    FROM profiles p
    WHERE p.windowsgroup AND lower(p.name) = lower(stp_createwindowsauthenticationaccount.groupname)
    ORDER BY p.id LIMIT 1;
    IF NOT FOUND THEN
        RETURN NULL;
    END IF;
    RETURN pw;
END
$$;

------------------------------------------------------------------------------------------------
-- Registration / licensing (Account.cs). No key exists for this project and none is made here:
-- a registration row is inserted only by hand (psql) or by a test's own setup.
------------------------------------------------------------------------------------------------

-- 1 when a registration row exists for the computer, else 0.
CREATE FUNCTION stp_isapplicationregistered(computername text) RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM registration r
                             WHERE lower(r.computername) = lower(stp_isapplicationregistered.computername))
                THEN 1 ELSE 0 END
$$;

-- The stored key of the computer; no row when it has none.
CREATE FUNCTION stp_getregistrationkey(computername text) RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT regkey FROM registration r WHERE lower(r.computername) = lower(stp_getregistrationkey.computername)
$$;

-- Saving a key needs the vendor's key validation, which this project does not have: every key
-- is refused (0) and nothing is stored.
CREATE FUNCTION stp_setregistrationkey(computername text, regkey text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
    SELECT 0
$$;

CREATE FUNCTION stp_getnumberoflicenses(computername text) RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT licenses FROM registration r
                     WHERE lower(r.computername) = lower(stp_getnumberoflicenses.computername)), 0)
$$;

------------------------------------------------------------------------------------------------
-- Dictionary (Account.getUserDictionary). Unknown languages fall back to 'eng'.
-- <Dictionary LangId><Interface><Item Id Name/>...</Interface><Presentations/>
--   <PresentationsData/><Data/></Dictionary>
------------------------------------------------------------------------------------------------

CREATE FUNCTION cyr_dictsection(lang text, sect text) RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlagg(xmlelement(name "Item", xmlattributes(id AS "Id", name AS "Name")) ORDER BY id)
    FROM dictionary WHERE langid = lang AND section = sect
$$;

CREATE FUNCTION stp_getuserdictionary(sessionkey uuid, langid text) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "Dictionary", xmlattributes(l AS "LangId"),
               xmlelement(name "Interface", cyr_dictsection(l, 'Interface')),
               xmlelement(name "Presentations", cyr_dictsection(l, 'Presentations')),
               xmlelement(name "PresentationsData", cyr_dictsection(l, 'PresentationsData')),
               xmlelement(name "Data", cyr_dictsection(l, 'Data')))::text
    FROM (SELECT CASE WHEN EXISTS (SELECT 1 FROM dictionary d WHERE d.langid = stp_getuserdictionary.langid)
                      THEN stp_getuserdictionary.langid ELSE 'eng' END AS l) t
$$;

------------------------------------------------------------------------------------------------
-- Session data and user data (031 SessionData.cs, UserData.cs); user = the session's user.
------------------------------------------------------------------------------------------------

CREATE FUNCTION stp_getsessiondata(sessionkey uuid, key text) RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT value FROM sessiondata d
    WHERE d.sessionkey = stp_getsessiondata.sessionkey AND d.key = stp_getsessiondata.key AND value IS NOT NULL
$$;

CREATE FUNCTION stp_setsessiondata(sessionkey uuid, key text, value text) RETURNS void LANGUAGE sql AS $$
    INSERT INTO sessiondata (sessionkey, key, value)
    VALUES (stp_setsessiondata.sessionkey, stp_setsessiondata.key, stp_setsessiondata.value)
    ON CONFLICT (sessionkey, key) DO UPDATE SET value = excluded.value
$$;

-- With a key: that value (no row if none, so UserData.getData2 gets null). With key NULL: the group as
-- <UserData GroupId><Data Key Default>value</Data>...</UserData>.
CREATE FUNCTION stp_getuserdata(sessionkey uuid, key text DEFAULT NULL, groupid integer DEFAULT NULL)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT value FROM userdata d
    WHERE stp_getuserdata.key IS NOT NULL
      AND d.userid = cyr_user(stp_getuserdata.sessionkey) AND d.key = stp_getuserdata.key AND d.value IS NOT NULL
    UNION ALL
    SELECT xmlelement(name "UserData", xmlattributes(stp_getuserdata.groupid AS "GroupId"),
               (SELECT xmlagg(xmlelement(name "Data", xmlattributes(d.key AS "Key", d.isdefault::int AS "Default"), d.value)
                              ORDER BY d.key)
                FROM userdata d
                WHERE d.userid = cyr_user(stp_getuserdata.sessionkey)
                  AND d.groupid = coalesce(stp_getuserdata.groupid, 0)))::text
    WHERE stp_getuserdata.key IS NULL
$$;

CREATE FUNCTION stp_setuserdata(sessionkey uuid, groupid integer DEFAULT 0, key text DEFAULT NULL,
                                "default" boolean DEFAULT false, value text DEFAULT NULL)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO userdata (userid, groupid, key, isdefault, value)
    SELECT u, coalesce(stp_setuserdata.groupid, 0), stp_setuserdata.key,
           coalesce(stp_setuserdata."default", false), stp_setuserdata.value
    FROM cyr_user(stp_setuserdata.sessionkey) u
    WHERE u IS NOT NULL AND stp_setuserdata.key IS NOT NULL
    ON CONFLICT (userid, key) DO UPDATE
        SET groupid = excluded.groupid, isdefault = excluded.isdefault, value = excluded.value
$$;

-- <UserData GroupId><Header Key Default/>...</UserData>
CREATE FUNCTION stp_getuserdatagroupheaders(sessionkey uuid, groupid integer DEFAULT 0) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "UserData", xmlattributes(stp_getuserdatagroupheaders.groupid AS "GroupId"),
               (SELECT xmlagg(xmlelement(name "Header", xmlattributes(d.key AS "Key", d.isdefault::int AS "Default"))
                              ORDER BY d.key)
                FROM userdata d
                WHERE d.userid = cyr_user(stp_getuserdatagroupheaders.sessionkey)
                  AND d.groupid = coalesce(stp_getuserdatagroupheaders.groupid, 0)))::text
$$;

CREATE FUNCTION stp_deleteuserdata(sessionkey uuid, key text) RETURNS void LANGUAGE sql AS $$
    DELETE FROM userdata d
    WHERE d.userid = cyr_user(stp_deleteuserdata.sessionkey) AND d.key = stp_deleteuserdata.key
$$;

------------------------------------------------------------------------------------------------
-- Entities (024): list views. Column names are the record attributes (usable in SortField and
-- in filters); xrec is the record element.
------------------------------------------------------------------------------------------------

CREATE VIEW cyr_users AS
SELECT u.id AS "Id", u.username AS "Name", u.usercaption AS "UserCaption", u.usertype AS "UserType",
       u.profileid AS "ProfileId", p.name AS "ProfileName", u.language AS "Language",
       u.uidirection AS "UIDirection", u.uitheme AS "UITheme", u.defaultreportid AS "DefaultReportId",
       u.reporttype AS "ReportType", u.userolapsecurity AS "UserOlapSecurity",
       u.windowsaccount::int AS "WindowsAccount",
       xmlelement(name "User", xmlattributes(u.id AS "Id", u.username AS "Name", u.usercaption AS "UserCaption",
           u.usertype AS "UserType", u.profileid AS "ProfileId", p.name AS "ProfileName",
           u.language AS "Language", u.uidirection AS "UIDirection", u.uitheme AS "UITheme",
           u.defaultreportid AS "DefaultReportId", u.reporttype AS "ReportType",
           u.userolapsecurity AS "UserOlapSecurity", u.windowsaccount::int AS "WindowsAccount",
           u.uitag AS "UITag")) AS xrec
FROM users u LEFT JOIN profiles p ON p.id = u.profileid;

CREATE VIEW cyr_profiles AS
SELECT id AS "Id", name AS "Name", description AS "Description", windowsgroup::int AS "WindowsGroup",
       roles AS "Roles",
       xmlelement(name "Profile", xmlattributes(id AS "Id", name AS "Name", description AS "Description",
           windowsgroup::int AS "WindowsGroup", roles AS "Roles", uitag AS "UITAG")) AS xrec
FROM profiles;

-- The list leaves out the connection string; the ext record shows it to administrators.
CREATE VIEW cyr_datasources AS
SELECT id AS "Id", name AS "Name", provider AS "Provider", description AS "Description",
       xmlelement(name "DataSource", xmlattributes(id AS "Id", name AS "Name", provider AS "Provider",
           description AS "Description")) AS xrec
FROM datasources;

-- Public records are named PublicReport / PublicReportGroup, private ones PrivateReport /
-- PrivateReportGroup (OlapWebServer.GetReport tells them apart by that name). Type is the root
-- element name of the report definition (Criteria, Dashboard or Presentation).
CREATE FUNCTION cyr_reportxml(r reports, withdefinition boolean) RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN r.userid IS NULL
        THEN xmlelement(name "PublicReport", xmlattributes(r.id AS "Id", r.name AS "Name", r.description AS "Description",
                 r.groupid AS "GroupId", g.name AS "GroupName", r.kind AS "Type"), CASE WHEN withdefinition THEN r.definition END)
        ELSE xmlelement(name "PrivateReport", xmlattributes(r.id AS "Id", r.name AS "Name", r.description AS "Description",
                 r.groupid AS "GroupId", g.name AS "GroupName", r.kind AS "Type"), CASE WHEN withdefinition THEN r.definition END)
        END
    FROM (SELECT 1) one LEFT JOIN reportgroups g ON g.id = r.groupid
$$;

CREATE VIEW cyr_reports AS
SELECT r.id AS "Id", r.name AS "Name", r.description AS "Description", r.groupid AS "GroupId",
       g.name AS "GroupName", r.kind AS "Type", r.userid AS "OwnerId", cyr_reportxml(r, false) AS xrec
FROM reports r LEFT JOIN reportgroups g ON g.id = r.groupid;

CREATE FUNCTION cyr_reportgroupxml(g reportgroups) RETURNS xml LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN g.userid IS NULL
        THEN xmlelement(name "PublicReportGroup", xmlattributes(g.id AS "Id", g.name AS "Name", g.description AS "Description"))
        ELSE xmlelement(name "PrivateReportGroup", xmlattributes(g.id AS "Id", g.name AS "Name", g.description AS "Description"))
        END
$$;

CREATE VIEW cyr_reportgroups AS
SELECT g.id AS "Id", g.name AS "Name", g.description AS "Description", g.userid AS "OwnerId",
       cyr_reportgroupxml(g) AS xrec
FROM reportgroups g;

------------------------------------------------------------------------------------------------
-- Entities: list procedures (Entity.getEntity). Params 4-6 are optional.
------------------------------------------------------------------------------------------------

-- Users and profiles: administrators only (others get an empty list).
CREATE FUNCTION stp_getusers(sessionkey uuid, pagedirection integer DEFAULT 0, lastrecord integer DEFAULT 0,
                             sortby text DEFAULT NULL, direction text DEFAULT NULL, xmlfilter text DEFAULT NULL)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT cyr_list('cyr_users', 'Users', '$1', cyr_isadmin(sessionkey),
                    pagedirection, lastrecord, sortby, direction, xmlfilter)
$$;

CREATE FUNCTION stp_getprofiles(sessionkey uuid, pagedirection integer DEFAULT 0, lastrecord integer DEFAULT 0,
                                sortby text DEFAULT NULL, direction text DEFAULT NULL, xmlfilter text DEFAULT NULL)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT cyr_list('cyr_profiles', 'Profiles', '$1', cyr_isadmin(sessionkey),
                    pagedirection, lastrecord, sortby, direction, xmlfilter)
$$;

-- Data sources and public reports / groups: every valid session.
CREATE FUNCTION stp_getdatasources(sessionkey uuid, pagedirection integer DEFAULT 0, lastrecord integer DEFAULT 0,
                                   sortby text DEFAULT NULL, direction text DEFAULT NULL, xmlfilter text DEFAULT NULL)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT cyr_list('cyr_datasources', 'DataSources', '$1', cyr_user(sessionkey) IS NOT NULL,
                    pagedirection, lastrecord, sortby, direction, xmlfilter)
$$;

CREATE FUNCTION stp_getreports(sessionkey uuid, pagedirection integer DEFAULT 0, lastrecord integer DEFAULT 0,
                               sortby text DEFAULT NULL, direction text DEFAULT NULL, xmlfilter text DEFAULT NULL)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT cyr_list('cyr_reports', 'PublicReports', '"OwnerId" IS NULL AND $1', cyr_user(sessionkey) IS NOT NULL,
                    pagedirection, lastrecord, sortby, direction, xmlfilter)
$$;

CREATE FUNCTION stp_getreportgroups(sessionkey uuid, pagedirection integer DEFAULT 0, lastrecord integer DEFAULT 0,
                                    sortby text DEFAULT NULL, direction text DEFAULT NULL, xmlfilter text DEFAULT NULL)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT cyr_list('cyr_reportgroups', 'PublicReportGroups', '"OwnerId" IS NULL AND $1', cyr_user(sessionkey) IS NOT NULL,
                    pagedirection, lastrecord, sortby, direction, xmlfilter)
$$;

-- Private reports / groups: the session user's own.
CREATE FUNCTION stp_getprivatereports(sessionkey uuid, pagedirection integer DEFAULT 0, lastrecord integer DEFAULT 0,
                                      sortby text DEFAULT NULL, direction text DEFAULT NULL, xmlfilter text DEFAULT NULL)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT cyr_list('cyr_reports', 'PrivateReports', '"OwnerId" = $1', coalesce(cyr_user(sessionkey), 0),
                    pagedirection, lastrecord, sortby, direction, xmlfilter)
$$;

CREATE FUNCTION stp_getprivatereportgroups(sessionkey uuid, pagedirection integer DEFAULT 0, lastrecord integer DEFAULT 0,
                                           sortby text DEFAULT NULL, direction text DEFAULT NULL, xmlfilter text DEFAULT NULL)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT cyr_list('cyr_reportgroups', 'PrivateReportGroups', '"OwnerId" = $1', coalesce(cyr_user(sessionkey), 0),
                    pagedirection, lastrecord, sortby, direction, xmlfilter)
$$;

-- UserSettings: the session user's own settings record (the same as stp_getUserSettingsExt); About's
-- validate calls this list too.
CREATE VIEW cyr_usersettings AS
SELECT id AS "Id", username AS "Name", usercaption AS "UserCaption", language AS "Language",
       uidirection AS "UIDirection", uitheme AS "UITheme", defaultreportid AS "DefaultReportId",
       reporttype AS "ReportType",
       xmlelement(name "UserSettings", xmlattributes(id AS "Id", username AS "Name", usercaption AS "UserCaption",
           language AS "Language", uidirection AS "UIDirection", uitheme AS "UITheme",
           defaultreportid AS "DefaultReportId", reporttype AS "ReportType")) AS xrec
FROM users;

-- The list procedure of UserSettings (and About), named just "stp_" by the code.
CREATE FUNCTION stp_(sessionkey uuid, pagedirection integer DEFAULT 0, lastrecord integer DEFAULT 0,
                     sortby text DEFAULT NULL, direction text DEFAULT NULL, xmlfilter text DEFAULT NULL)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT cyr_list('cyr_usersettings', 'UserSettingsList', '"Id" = $1', coalesce(cyr_user(sessionkey), 0),
                    pagedirection, lastrecord, sortby, direction, xmlfilter)
$$;

------------------------------------------------------------------------------------------------
-- Entities: ext procedures (one record element; an empty element when there is none to show).
------------------------------------------------------------------------------------------------

-- Administrators see every user, others only themselves.
CREATE FUNCTION stp_getuserext(sessionkey uuid, id integer) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT xrec::text FROM cyr_users
                     WHERE "Id" = stp_getuserext.id
                       AND (cyr_isadmin(stp_getuserext.sessionkey) OR "Id" = cyr_user(stp_getuserext.sessionkey))),
                    '<User/>')
$$;

-- id -1: the profile of the session's user (Account.getUserProfile).
CREATE FUNCTION stp_getprofileext(sessionkey uuid, id integer) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT p.xrec::text FROM cyr_profiles p
                     WHERE (stp_getprofileext.id = -1
                            AND p."Id" = (SELECT profileid FROM users WHERE users.id = cyr_user(stp_getprofileext.sessionkey)))
                        OR (p."Id" = stp_getprofileext.id AND cyr_isadmin(stp_getprofileext.sessionkey))),
                    '<Profile/>')
$$;

CREATE FUNCTION stp_getdatasourceext(sessionkey uuid, id integer) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT xmlelement(name "DataSource", xmlattributes(d.id AS "Id", d.name AS "Name",
                                d.provider AS "Provider",
                                CASE WHEN cyr_isadmin(stp_getdatasourceext.sessionkey) THEN d.connectionstring END AS "ConnectionString",
                                d.description AS "Description"))::text
                     FROM datasources d
                     WHERE d.id = stp_getdatasourceext.id AND cyr_user(stp_getdatasourceext.sessionkey) IS NOT NULL),
                    '<DataSource/>')
$$;

-- A public report, or a private report of the session's user; the definition is the record's
-- text. Both report ext procedures return either kind (OlapWebServer.GetReport reads private
-- reports through stp_getReportExt too).
CREATE FUNCTION stp_getreportext(sessionkey uuid, id integer) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT cyr_reportxml(r, true)::text FROM reports r
                     WHERE r.id = stp_getreportext.id AND cyr_user(stp_getreportext.sessionkey) IS NOT NULL
                       AND (r.userid IS NULL OR r.userid = cyr_user(stp_getreportext.sessionkey))),
                    '<PublicReport/>')
$$;

CREATE FUNCTION stp_getprivatereportext(sessionkey uuid, id integer) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT replace(stp_getreportext(sessionkey, id), '<PublicReport/>', '<PrivateReport/>')
$$;

CREATE FUNCTION stp_getreportgroupext(sessionkey uuid, id integer) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT cyr_reportgroupxml(g)::text FROM reportgroups g
                     WHERE g.id = stp_getreportgroupext.id AND cyr_user(stp_getreportgroupext.sessionkey) IS NOT NULL
                       AND (g.userid IS NULL OR g.userid = cyr_user(stp_getreportgroupext.sessionkey))),
                    '<PublicReportGroup/>')
$$;

CREATE FUNCTION stp_getprivatereportgroupext(sessionkey uuid, id integer) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT replace(stp_getreportgroupext(sessionkey, id), '<PublicReportGroup/>', '<PrivateReportGroup/>')
$$;

-- The session user's own settings (id is not needed).
CREATE FUNCTION stp_getusersettingsext(sessionkey uuid, id integer DEFAULT NULL) RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT xmlelement(name "UserSettings", xmlattributes(u.id AS "Id", u.username AS "Name",
                                u.usercaption AS "UserCaption", u.language AS "Language", u.uidirection AS "UIDirection",
                                u.uitheme AS "UITheme", u.defaultreportid AS "DefaultReportId", u.reporttype AS "ReportType"))::text
                     FROM users u WHERE u.id = cyr_user(stp_getusersettingsext.sessionkey)),
                    '<UserSettings/>')
$$;

------------------------------------------------------------------------------------------------
-- Entities: save procedures. xml = the record element; its Status says insert (4), update (2)
-- or delete (8); attributes absent on an update keep their value. Returns the record id.
------------------------------------------------------------------------------------------------

-- Administrators only. Name = login name; Password (the code copies LoginPassword into it) is
-- changed only when not empty.
CREATE FUNCTION stp_saveuser(sessionkey uuid, xml text) RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    x xml := xmlparse(DOCUMENT stp_saveuser.xml);
    st integer := cyr_status(x);
    rid integer := cyr_int(cyr_attr(x, 'Id'));
    pw text := nullif(cyr_attr(x, 'Password'), '');
    nm text := coalesce(nullif(cyr_attr(x, 'Name'), ''), nullif(cyr_attr(x, 'LoginName'), ''));
BEGIN
    PERFORM cyr_requireadmin(stp_saveuser.sessionkey);
    IF st = 8 THEN
        DELETE FROM users WHERE users.id = rid;
    ELSIF st = 4 THEN
        IF nm IS NULL OR pw IS NULL THEN
            RAISE EXCEPTION 'A new user needs a name and a password';
        END IF;
        INSERT INTO users (username, password, usercaption, usertype, profileid, language, uidirection, uitheme,
                           defaultreportid, reporttype, userolapsecurity, uitag)
        VALUES (nm, crypt(pw, gen_salt('bf')), coalesce(cyr_attr(x, 'UserCaption'), ''),
                coalesce(cyr_int(cyr_attr(x, 'UserType')), 4), cyr_int(cyr_attr(x, 'ProfileId')),
                coalesce(nullif(cyr_attr(x, 'Language'), ''), 'eng'), coalesce(nullif(cyr_attr(x, 'UIDirection'), ''), 'ltr'),
                coalesce(nullif(cyr_attr(x, 'UITheme'), ''), 'blue'), coalesce(cyr_int(cyr_attr(x, 'DefaultReportId')), 0),
                coalesce(cyr_int(cyr_attr(x, 'ReportType')), 0), coalesce(cyr_attr(x, 'UserOlapSecurity'), ''),
                coalesce(cyr_attr(x, 'UITag'), ''))
        RETURNING users.id INTO rid;
    ELSIF st = 2 THEN
        UPDATE users SET
            username = coalesce(nm, username),
            password = CASE WHEN pw IS NULL THEN password ELSE crypt(pw, gen_salt('bf')) END,
            usercaption = coalesce(cyr_attr(x, 'UserCaption'), usercaption),
            usertype = coalesce(cyr_int(cyr_attr(x, 'UserType')), usertype),
            profileid = CASE WHEN cyr_attr(x, 'ProfileId') IS NULL THEN profileid ELSE cyr_int(cyr_attr(x, 'ProfileId')) END,
            language = coalesce(nullif(cyr_attr(x, 'Language'), ''), language),
            uidirection = coalesce(nullif(cyr_attr(x, 'UIDirection'), ''), uidirection),
            uitheme = coalesce(nullif(cyr_attr(x, 'UITheme'), ''), uitheme),
            defaultreportid = CASE WHEN cyr_attr(x, 'DefaultReportId') IS NULL THEN defaultreportid
                                   ELSE coalesce(cyr_int(cyr_attr(x, 'DefaultReportId')), 0) END,
            reporttype = CASE WHEN cyr_attr(x, 'ReportType') IS NULL THEN reporttype
                              ELSE coalesce(cyr_int(cyr_attr(x, 'ReportType')), 0) END,
            userolapsecurity = coalesce(cyr_attr(x, 'UserOlapSecurity'), userolapsecurity),
            uitag = coalesce(cyr_attr(x, 'UITag'), uitag)
        WHERE users.id = rid;
    END IF;
    RETURN rid;
END
$$;

-- Administrators only.
CREATE FUNCTION stp_saveprofile(sessionkey uuid, xml text) RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    x xml := xmlparse(DOCUMENT stp_saveprofile.xml);
    st integer := cyr_status(x);
    rid integer := cyr_int(cyr_attr(x, 'Id'));
BEGIN
    PERFORM cyr_requireadmin(stp_saveprofile.sessionkey);
    IF st = 8 THEN
        DELETE FROM profiles WHERE profiles.id = rid;
    ELSIF st = 4 THEN
        INSERT INTO profiles (name, description, windowsgroup, roles, uitag)
        VALUES (cyr_attr(x, 'Name'), coalesce(cyr_attr(x, 'Description'), ''),
                coalesce(cyr_bool(cyr_attr(x, 'WindowsGroup')), false), coalesce(cyr_attr(x, 'Roles'), ''),
                coalesce(cyr_attr(x, 'UITAG'), ''))
        RETURNING profiles.id INTO rid;
    ELSIF st = 2 THEN
        UPDATE profiles SET
            name = coalesce(nullif(cyr_attr(x, 'Name'), ''), name),
            description = coalesce(cyr_attr(x, 'Description'), description),
            windowsgroup = coalesce(cyr_bool(cyr_attr(x, 'WindowsGroup')), windowsgroup),
            roles = coalesce(cyr_attr(x, 'Roles'), roles),
            uitag = coalesce(cyr_attr(x, 'UITAG'), uitag)
        WHERE profiles.id = rid;
    END IF;
    RETURN rid;
END
$$;

-- Administrators only.
CREATE FUNCTION stp_savedatasource(sessionkey uuid, xml text) RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    x xml := xmlparse(DOCUMENT stp_savedatasource.xml);
    st integer := cyr_status(x);
    rid integer := cyr_int(cyr_attr(x, 'Id'));
BEGIN
    PERFORM cyr_requireadmin(stp_savedatasource.sessionkey);
    IF st = 8 THEN
        DELETE FROM datasources WHERE datasources.id = rid;
    ELSIF st = 4 THEN
        INSERT INTO datasources (name, provider, connectionstring, description)
        VALUES (cyr_attr(x, 'Name'), coalesce(cyr_int(cyr_attr(x, 'Provider')), 102),
                coalesce(cyr_attr(x, 'ConnectionString'), ''), coalesce(cyr_attr(x, 'Description'), ''))
        RETURNING datasources.id INTO rid;
    ELSIF st = 2 THEN
        UPDATE datasources SET
            name = coalesce(nullif(cyr_attr(x, 'Name'), ''), name),
            provider = coalesce(cyr_int(cyr_attr(x, 'Provider')), provider),
            connectionstring = coalesce(cyr_attr(x, 'ConnectionString'), connectionstring),
            description = coalesce(cyr_attr(x, 'Description'), description)
        WHERE datasources.id = rid;
    END IF;
    RETURN rid;
END
$$;

-- Whether a new record is public: by the record's element name, else by @userId (-1 public).
CREATE FUNCTION cyr_newispublic(x xml, userid integer, publicname text, privatename text) RETURNS boolean
LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE cyr_root(x) WHEN publicname THEN true WHEN privatename THEN false
                ELSE coalesce(userid, 0) = -1 END
$$;

-- Who may change a report or group: public ones administrators, private ones their owner.
-- A change that is not permitted saves nothing and returns NULL (ScreenEntityHTTP then reports
-- read-only mode to restricted users).
CREATE FUNCTION cyr_maychange(s uuid, ispublic boolean, owner integer) RETURNS boolean LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN ispublic THEN cyr_isadmin(s) ELSE owner IS NOT NULL AND owner = cyr_user(s) END
$$;

CREATE FUNCTION stp_savereportgroup(sessionkey uuid, userid integer DEFAULT NULL, xml text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    x xml := xmlparse(DOCUMENT stp_savereportgroup.xml);
    st integer := cyr_status(x);
    rid integer := cyr_int(cyr_attr(x, 'Id'));
    me integer := cyr_user(stp_savereportgroup.sessionkey);
    g reportgroups;
BEGIN
    IF st = 4 THEN
        IF cyr_newispublic(x, stp_savereportgroup.userid, 'PublicReportGroup', 'PrivateReportGroup') THEN
            IF NOT cyr_isadmin(stp_savereportgroup.sessionkey) THEN
                RETURN NULL;
            END IF;
            me := NULL;
        ELSIF me IS NULL THEN
            RETURN NULL;
        END IF;
        INSERT INTO reportgroups (name, description, userid)
        VALUES (coalesce(cyr_attr(x, 'Name'), ''), coalesce(cyr_attr(x, 'Description'), ''), me)
        RETURNING reportgroups.id INTO rid;
        RETURN rid;
    END IF;
    SELECT * INTO g FROM reportgroups WHERE reportgroups.id = rid;
    IF NOT FOUND OR NOT cyr_maychange(stp_savereportgroup.sessionkey, g.userid IS NULL, g.userid) THEN
        RETURN NULL;
    END IF;
    IF st = 8 THEN
        DELETE FROM reportgroups WHERE reportgroups.id = rid;
    ELSIF st = 2 THEN
        UPDATE reportgroups SET
            name = coalesce(nullif(cyr_attr(x, 'Name'), ''), name),
            description = coalesce(cyr_attr(x, 'Description'), description)
        WHERE reportgroups.id = rid;
    END IF;
    RETURN rid;
END
$$;

-- The definition is the record's text; an update with no text keeps the stored definition.
CREATE FUNCTION stp_savereport(sessionkey uuid, userid integer DEFAULT NULL, xml text DEFAULT NULL)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    x xml := xmlparse(DOCUMENT stp_savereport.xml);
    st integer := cyr_status(x);
    rid integer := cyr_int(cyr_attr(x, 'Id'));
    me integer := cyr_user(stp_savereport.sessionkey);
    def text := nullif(cyr_text(x), '');
    knd text;
    r reports;
BEGIN
    IF def IS NOT NULL AND xml_is_well_formed_document(def) THEN
        knd := cyr_root(xmlparse(DOCUMENT def));
    END IF;
    IF st = 4 THEN
        IF cyr_newispublic(x, stp_savereport.userid, 'PublicReport', 'PrivateReport') THEN
            IF NOT cyr_isadmin(stp_savereport.sessionkey) THEN
                RETURN NULL;
            END IF;
            me := NULL;
        ELSIF me IS NULL THEN
            RETURN NULL;
        END IF;
        INSERT INTO reports (name, description, groupid, userid, definition, kind)
        VALUES (coalesce(cyr_attr(x, 'Name'), ''), coalesce(cyr_attr(x, 'Description'), ''),
                cyr_int(cyr_attr(x, 'GroupId')), me, coalesce(def, ''), coalesce(knd, ''))
        RETURNING reports.id INTO rid;
        RETURN rid;
    END IF;
    SELECT * INTO r FROM reports WHERE reports.id = rid;
    IF NOT FOUND OR NOT cyr_maychange(stp_savereport.sessionkey, r.userid IS NULL, r.userid) THEN
        RETURN NULL;
    END IF;
    IF st = 8 THEN
        DELETE FROM reports WHERE reports.id = rid;
    ELSIF st = 2 THEN
        UPDATE reports SET
            name = coalesce(nullif(cyr_attr(x, 'Name'), ''), name),
            description = coalesce(cyr_attr(x, 'Description'), description),
            groupid = CASE WHEN cyr_attr(x, 'GroupId') IS NULL THEN groupid ELSE cyr_int(cyr_attr(x, 'GroupId')) END,
            definition = coalesce(def, definition),
            kind = CASE WHEN def IS NULL THEN kind ELSE coalesce(knd, '') END
        WHERE reports.id = rid;
    END IF;
    RETURN rid;
END
$$;

-- The session user's own settings, whatever the Status.
CREATE FUNCTION stp_saveusersettings(sessionkey uuid, xml text) RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    x xml := xmlparse(DOCUMENT stp_saveusersettings.xml);
    me integer := cyr_user(stp_saveusersettings.sessionkey);
BEGIN
    UPDATE users SET
        usercaption = coalesce(cyr_attr(x, 'UserCaption'), usercaption),
        language = coalesce(nullif(cyr_attr(x, 'Language'), ''), language),
        uidirection = coalesce(nullif(cyr_attr(x, 'UIDirection'), ''), uidirection),
        uitheme = coalesce(nullif(cyr_attr(x, 'UITheme'), ''), uitheme),
        defaultreportid = CASE WHEN cyr_attr(x, 'DefaultReportId') IS NULL THEN defaultreportid
                               ELSE coalesce(cyr_int(cyr_attr(x, 'DefaultReportId')), 0) END,
        reporttype = CASE WHEN cyr_attr(x, 'ReportType') IS NULL THEN reporttype
                          ELSE coalesce(cyr_int(cyr_attr(x, 'ReportType')), 0) END
    WHERE users.id = me;
    RETURN me;
END
$$;

-- 1 when another user already has the name (Users.userNameExists).
CREATE FUNCTION stp_usernameexists(username text, userid integer DEFAULT NULL) RETURNS boolean LANGUAGE sql STABLE AS $$
    SELECT EXISTS (SELECT 1 FROM users u WHERE lower(u.username) = lower(stp_usernameexists.username)
                                           AND u.id IS DISTINCT FROM stp_usernameexists.userid)
$$;

------------------------------------------------------------------------------------------------
-- Data sources (026 SourcesMgr.cs, 028 DataSource.cs, 027 MDal.cs)
------------------------------------------------------------------------------------------------

-- Column 0 the connection string, column 1 the provider. With a session key, only for a
-- known session.
CREATE FUNCTION _stp_getconnectionstring(id integer, sessionkey uuid DEFAULT NULL)
RETURNS TABLE ("ConnectionString" text, "Provider" integer) LANGUAGE sql STABLE AS $$
    SELECT d.connectionstring, d.provider FROM datasources d
    WHERE d.id = _stp_getconnectionstring.id
      AND (_stp_getconnectionstring.sessionkey IS NULL OR cyr_user(_stp_getconnectionstring.sessionkey) IS NOT NULL)
$$;

-- The ADOMD connection string for the session's user: the data source's, plus the Roles of
-- the user's profile when it has any (appSettings UseRolesSec).
CREATE FUNCTION _stp_getuserconnectionstring(sessionkey uuid, id integer, provider integer DEFAULT NULL)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT rtrim(d.connectionstring, ';') || CASE WHEN coalesce(p.roles, '') <> '' THEN ';Roles=' || p.roles ELSE '' END
    FROM datasources d
    CROSS JOIN users u LEFT JOIN profiles p ON p.id = u.profileid
    WHERE d.id = _stp_getuserconnectionstring.id AND u.id = cyr_user(_stp_getuserconnectionstring.sessionkey)
$$;

CREATE FUNCTION stp_getdatasourceprovider(id integer) RETURNS integer LANGUAGE sql STABLE AS $$
    SELECT provider FROM datasources d WHERE d.id = stp_getdatasourceprovider.id
$$;

CREATE FUNCTION stp_logmdx(mdx text) RETURNS void LANGUAGE sql AS $$
    INSERT INTO mdxlog (mdx) VALUES (stp_logmdx.mdx)
$$;
