-- Schema of the billing database (default name evtanex_billing) as the code names it: the tables and
-- views that 002_CiscoSOAP, 003_InnovaphoneSOAP, 004_SAMnetSrv and 005_Fenvora read and write, with
-- only the columns they use. T-SQL as SQL Server takes it; batches are separated by GO lines.
--
-- Tables that a recordset (002/003) or a SqlCommandBuilder (004 CPND_SetExtension, 005
-- EvtaNexFormSettings) updates are plain tables with a primary key: org00, cfg, cpnd, stt,
-- tbl_ams_formsettings. tbl_cfg and tbl_org00 are views giving the fld_ names of cfg and org00.
-- Flags that the code compares with 0 and 1 are bit columns.

-- Version: 4.05.00, the version Mod_glob starts from. It is above "4.05", so the service loads and
-- checks the 4.5 licence data (nothing is loaded at "4.05" or below, and the start stops there);
-- below "5.01", so new extensions get acshide; at or above "4.01.00", so they get fld_customerid;
-- above "4.01", so 003 filters by customer; above "4.00.40", so 003 reads its check-in/check-out
-- filter names from the stt row.
CREATE TABLE ver (
    vernum nvarchar(10) NOT NULL PRIMARY KEY
)
GO
INSERT INTO ver (vernum) VALUES ('4.05.00')
GO

-- Customers ("Mandanten"). The lowest id is the default customer.
CREATE TABLE tbl_customer (
    id int IDENTITY(1,1) PRIMARY KEY,
    fld_name nvarchar(100) NULL
)
GO
INSERT INTO tbl_customer (fld_name) VALUES ('Standard')
GO

-- Configuration. 002/003 read and write section/keyword/cfgvalue only; EvtaNexDB reads and writes
-- through tbl_cfg per user and customer, where -1 means none.
CREATE TABLE cfg (
    id int IDENTITY(1,1) PRIMARY KEY,
    section nvarchar(100) NOT NULL,
    keyword nvarchar(100) NOT NULL,
    cfgvalue nvarchar(1000) NULL,
    usrid int NOT NULL DEFAULT -1,
    customerid int NOT NULL DEFAULT -1
)
GO
CREATE VIEW tbl_cfg AS SELECT id AS fld_id, section AS fld_section, keyword AS fld_keyword, cfgvalue AS fld_value, usrid AS fld_usrid, customerid AS fld_customerid FROM cfg
GO
-- The site table that the service and its sync objects use: extensions point to their site
-- through org00.ORG<SiteTableId> (without it they would name a column ORG00).
INSERT INTO cfg (section, keyword, cfgvalue) VALUES ('System', 'SiteTableId', '1')
GO

-- Organisation levels org01..org10; stt.orgid and org00.orgNN hold their ids.
CREATE TABLE org01 (id int IDENTITY(1,1) PRIMARY KEY, orgnum nvarchar(20) NULL, orgnam nvarchar(50) NULL)
GO
CREATE TABLE org02 (id int IDENTITY(1,1) PRIMARY KEY, orgnum nvarchar(20) NULL, orgnam nvarchar(50) NULL)
GO
CREATE TABLE org03 (id int IDENTITY(1,1) PRIMARY KEY, orgnum nvarchar(20) NULL, orgnam nvarchar(50) NULL)
GO
CREATE TABLE org04 (id int IDENTITY(1,1) PRIMARY KEY, orgnum nvarchar(20) NULL, orgnam nvarchar(50) NULL)
GO
CREATE TABLE org05 (id int IDENTITY(1,1) PRIMARY KEY, orgnum nvarchar(20) NULL, orgnam nvarchar(50) NULL)
GO
CREATE TABLE org06 (id int IDENTITY(1,1) PRIMARY KEY, orgnum nvarchar(20) NULL, orgnam nvarchar(50) NULL)
GO
CREATE TABLE org07 (id int IDENTITY(1,1) PRIMARY KEY, orgnum nvarchar(20) NULL, orgnam nvarchar(50) NULL)
GO
CREATE TABLE org08 (id int IDENTITY(1,1) PRIMARY KEY, orgnum nvarchar(20) NULL, orgnam nvarchar(50) NULL)
GO
CREATE TABLE org09 (id int IDENTITY(1,1) PRIMARY KEY, orgnum nvarchar(20) NULL, orgnam nvarchar(50) NULL)
GO
CREATE TABLE org10 (id int IDENTITY(1,1) PRIMARY KEY, orgnum nvarchar(20) NULL, orgnam nvarchar(50) NULL)
GO

-- Extensions (and, with autcod = 1, codes bound to an extension through autnst).
-- cpndnup is read as a Boolean without a null check, so it is NOT NULL.
CREATE TABLE org00 (
    id int IDENTITY(1,1) PRIMARY KEY,
    orgnum nvarchar(20) NULL,
    orgnam nvarchar(50) NULL,
    altnst nvarchar(20) NULL,
    nstbem nvarchar(100) NULL,
    nstmemo nvarchar(1000) NULL,
    noncdr bit NULL,
    prtcdr bit NULL,
    numsp bit NULL,
    detail bit NULL,
    acshide bit NULL,
    hotel bit NULL,
    charge decimal(18,5) NULL,
    autcod bit NULL,
    autnst int NULL,
    statakt bit NULL,
    statreq bit NULL,
    statmsg nvarchar(50) NULL,
    nstlimit decimal(18,2) NULL,
    orgcreate datetime NULL,
    orgupdate datetime NULL,
    usrnam nvarchar(50) NULL,
    appid int NULL,
    cpndstatus nvarchar(100) NULL,
    cpndnup bit NOT NULL DEFAULT 0,
    cpndupdate nvarchar(200) NULL,
    cpndname nvarchar(50) NULL,
    userstate nvarchar(50) NULL,
    ccmlanguage nvarchar(50) NULL,
    ccmcsscheckin nvarchar(50) NULL,
    ccmcsscheckout nvarchar(50) NULL,
    fld_hotorigname nvarchar(50) NULL,
    fld_customerid int NULL,
    org01 int NULL,
    org02 int NULL,
    org03 int NULL,
    org04 int NULL,
    org05 int NULL,
    org06 int NULL,
    org07 int NULL,
    org08 int NULL,
    org09 int NULL,
    org10 int NULL,
    orgfeld00 nvarchar(50) NULL,
    orgfeld01 nvarchar(50) NULL,
    orgfeld02 nvarchar(50) NULL,
    orgfeld03 nvarchar(50) NULL,
    orgfeld04 nvarchar(50) NULL,
    orgfeld05 nvarchar(50) NULL,
    orgfeld06 nvarchar(50) NULL,
    orgfeld07 nvarchar(50) NULL,
    orgfeld08 nvarchar(50) NULL,
    orgfeld09 nvarchar(50) NULL
)
GO
-- The columns that the code reads under their fld_ names (003 joins it to org00 as a code row).
CREATE VIEW tbl_org00 AS SELECT id AS fld_id, orgnum AS fld_orgnum, orgnam AS fld_orgnam, autnst AS fld_autnst, fld_customerid AS fld_customerid FROM org00
GO

-- Telephone sites. rectel names the system ('CISCO', 'INNOVAPHONE...'); orgid is the id of the
-- site's row in the site table. CPNDTcpipPwd holds the scrambled password.
CREATE TABLE stt (
    sttid int IDENTITY(1,1) PRIMARY KEY,
    orgid int NULL,
    rectel nvarchar(50) NULL,
    CPNDComTcpip bit NULL,
    CPNDTcpipAdr nvarchar(100) NULL,
    CPNDTcpipUsr nvarchar(50) NULL,
    CPNDTcpipPwd nvarchar(100) NULL,
    fld_innocheckin nvarchar(50) NULL,
    fld_innocheckout nvarchar(50) NULL
)
GO

-- Calling search spaces of a Cisco site, with the default check-in and check-out ones flagged.
CREATE TABLE css (
    id int IDENTITY(1,1) PRIMARY KEY,
    sttid int NULL,
    cssname nvarchar(50) NULL,
    isdefaultcheckin bit NULL,
    isdefaultcheckout bit NULL
)
GO

-- Extensions of a manual CPND group (cfg keyword DataExchangeCPNDTimer<group>).
CREATE TABLE cpnd (
    id int IDENTITY(1,1) PRIMARY KEY,
    cpndorgid int NULL,
    cpndgroup nvarchar(50) NULL,
    cpndtimestamp datetime NULL
)
GO

-- Form layouts per user (EvtaNexFormSettings): one XML blob per name and user.
CREATE TABLE tbl_ams_formsettings (
    id int IDENTITY(1,1) PRIMARY KEY,
    fld_ams_name nvarchar(100) NOT NULL,
    fld_ams_usrid int NOT NULL,
    fld_ams_ver nvarchar(10) NULL,
    fld_blob varbinary(max) NULL
)
GO
