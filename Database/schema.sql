-- Tables of the main ("Cyrefen") database, PostgreSQL form.
-- The web application reaches them only through the functions of procedures.sql
-- (each one standing for a stored procedure of the same name), through the SQL Server stand-in.

CREATE EXTENSION IF NOT EXISTS pgcrypto;   -- crypt()/gen_salt() for passwords, gen_random_bytes()

-- Profiles: groups of users. WindowsGroup=true marks a profile whose Name is a Windows group
-- (Windows authentication creates its users in it). Roles is appended to the ADOMD connection
-- string by _stp_getUserConnectionString (appSettings UseRolesSec). UITag: XML the UI reads.
CREATE TABLE profiles (
    id            serial PRIMARY KEY,
    name          text NOT NULL UNIQUE,
    description   text NOT NULL DEFAULT '',
    windowsgroup  boolean NOT NULL DEFAULT false,
    roles         text NOT NULL DEFAULT '',
    uitag         text NOT NULL DEFAULT ''
);

-- Users. UserType: 0 Administrator, 1 DistrictManager, 2 LocationManager, 4 Worker (Account.cs).
-- password holds a crypt() hash. A Windows-authentication account (windowsaccount=true) has the
-- Windows name ("DOMAIN\user") as username and a generated password kept in windowspassword,
-- which stp_getWindowsAuthenticationPassword hands to the login.
CREATE TABLE users (
    id                serial PRIMARY KEY,
    username          text NOT NULL,
    password          text NOT NULL,
    usertype          integer NOT NULL DEFAULT 4,
    usercaption       text NOT NULL DEFAULT '',
    profileid         integer REFERENCES profiles(id) ON DELETE SET NULL,
    language          varchar(10) NOT NULL DEFAULT 'eng',
    uidirection       text NOT NULL DEFAULT 'ltr',
    uitheme           text NOT NULL DEFAULT 'blue',
    defaultreportid   integer NOT NULL DEFAULT 0,
    reporttype        integer NOT NULL DEFAULT 0,
    uitag             text NOT NULL DEFAULT '',
    userolapsecurity  text NOT NULL DEFAULT '',
    windowsaccount    boolean NOT NULL DEFAULT false,
    windowspassword   text
);
CREATE UNIQUE INDEX users_username ON users (lower(username));

-- Sessions: one row per login; impersonateduserid is set by stp_accountImpersonate.
CREATE TABLE sessions (
    sessionkey          uuid PRIMARY KEY DEFAULT gen_random_uuid(),
    userid              integer NOT NULL REFERENCES users(id) ON DELETE CASCADE,
    impersonateduserid  integer REFERENCES users(id) ON DELETE SET NULL,
    logintime           timestamp NOT NULL DEFAULT now(),
    lastcommtime        timestamp NOT NULL DEFAULT now()
);

CREATE TABLE sessiondata (
    sessionkey  uuid NOT NULL REFERENCES sessions(sessionkey) ON DELETE CASCADE,
    key         text NOT NULL,
    value       text,
    PRIMARY KEY (sessionkey, key)
);

-- Per-user values (e.g. the cached grid layout "User_Multi").
CREATE TABLE userdata (
    userid     integer NOT NULL REFERENCES users(id) ON DELETE CASCADE,
    groupid    integer NOT NULL DEFAULT 0,
    key        text NOT NULL,
    isdefault  boolean NOT NULL DEFAULT false,
    value      text,
    PRIMARY KEY (userid, key)
);

-- Licence registration per computer (Account.GetComputerName). Nothing in this project inserts
-- a row here; see procedures.sql (stp_SetRegistrationKey) and the comment at the top of seed.sql.
CREATE TABLE registration (
    computername  text PRIMARY KEY,
    regkey        text NOT NULL,
    licenses      integer NOT NULL DEFAULT 0
);

-- Localisation dictionary (Stp_getUserDictionary). section: Interface, Presentations,
-- PresentationsData or Data; id may contain spaces.
CREATE TABLE dictionary (
    langid   varchar(10) NOT NULL,
    section  text NOT NULL CHECK (section IN ('Interface', 'Presentations', 'PresentationsData', 'Data')),
    id       text NOT NULL,
    name     text NOT NULL,
    PRIMARY KEY (langid, section, id)
);

-- Data sources. provider: 101 SQL Server, 102 Analysis Services (ADOMD), 103 Oracle, 104 ODBC,
-- 203 OLE DB.
CREATE TABLE datasources (
    id                serial PRIMARY KEY,
    name              text NOT NULL UNIQUE,
    provider          integer NOT NULL DEFAULT 102,
    connectionstring  text NOT NULL DEFAULT '',
    description       text NOT NULL DEFAULT ''
);

-- Report groups and reports: userid NULL = public, otherwise the private owner.
CREATE TABLE reportgroups (
    id           serial PRIMARY KEY,
    name         text NOT NULL,
    description  text NOT NULL DEFAULT '',
    userid       integer REFERENCES users(id) ON DELETE CASCADE
);

-- definition: the report XML as text (root Criteria, Dashboard or Presentation); kind: the
-- name of that root element.
CREATE TABLE reports (
    id           serial PRIMARY KEY,
    name         text NOT NULL,
    description  text NOT NULL DEFAULT '',
    groupid      integer REFERENCES reportgroups(id) ON DELETE SET NULL,
    userid       integer REFERENCES users(id) ON DELETE CASCADE,
    definition   text NOT NULL DEFAULT '',
    kind         text NOT NULL DEFAULT ''
);

-- MDX log (stp_logMDX, appSettings LogMdx).
CREATE TABLE mdxlog (
    id       serial PRIMARY KEY,
    logtime  timestamp NOT NULL DEFAULT now(),
    mdx      text
);
